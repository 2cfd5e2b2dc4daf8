''' <summary>
''' Builds SQL text for the general-ledger tables, runs it through getdata with the company
''' connection settings, and returns either DataTables or a single derived value. Values passed in
''' by callers go through SqlQuote or SqlNumber before being placed in the text, while sYearTag and
''' sBranCode are appended as they stand. GetCtrlAccounts and GetGLBalance both write to the shared
''' module-level mQuery, so each call overwrites it.
''' </summary>
Module GLModule
    Dim mQuery, mstrPass As String
    Dim mvochtype, mvochno As String

    Private Function SqlQuote(ByVal value As Object) As String
        ' Concatenating with "" turns Nothing into an empty string, and doubling each single quote
        ' keeps the value inside a quoted SQL literal, so O'Brien becomes O''Brien.
        Return (value & "").Replace("'", "''")
    End Function

    Private Function SqlNumber(ByVal value As Object) As String
        ' Val reads only leading numeric text, so "12abc" gives 12 and non-numeric input gives 0.
        ' The invariant culture always writes a dot as the decimal separator, whatever the locale.
        Return Val(value & "").ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Function ChckGLVno(
                            ByVal mvochdate As Object, _
                            ByVal mvochtype As Object, _
                            ByVal mbrancode As Object) As String
        'Returns the next gl vochno for the month of mvochdate
        Dim dTab As DataTable
        Dim MyStr As String = "select max(vochno) as MaxVochno "
        MyStr += "from glmast" + sYearTag + " "
        MyStr += "where vochtype='" & SqlQuote(mvochtype) & "' and brancode=" & SqlNumber(mbrancode) & " "
        ' Voucher numbers begin with the two-digit year and month, so only vouchers from
        ' mvochdate's month are compared.
        MyStr += "and left(vochno,4)='" & Format(mvochdate, "yyMM") & "' "
        dTab = getdata(dsnCompType, dsnCompStr, MyStr)
        If dTab.Rows.Count >= 1 Then
            If IsDBNull(dTab.Rows(0).Item("MaxVochno")) Then
                ' This is the first voucher of the month, so a date in March 2025 gives 250300001.
                ChckGLVno = Format(mvochdate, "yyMM") & "00001"
            Else
                ' The current maximum is incremented and padded to nine digits, so 250300041
                ' becomes 250300042.
                ChckGLVno = Format(Val(dTab.Rows(0).Item("maxvochno")) + 1, "000000000")
            End If
        Else
            ChckGLVno = Format(mvochdate, "yyMM") & "00001"
        End If
    End Function

    Function getprojects() As DataTable
        Return getdata(dsnCompType, dsnCompStr, "select * from glprojects where (iscancel is null or iscancel<=0) order by projdesc")
    End Function

    Function GetCustomers() As DataTable
        Dim mstr As String = "select * from glaccts" & sYearTag
        mstr += " where brancode=" & sBranCode & " and accttype='CUSTOMERS' and ctrldetl=2 "
        mstr += "order by acctdesc"
        Return getdata(dsnCompType, dsnCompStr, mstr)
    End Function

    Function GetBranches() As DataTable
        Dim mstr As String = "select * from adbranches order by brandesc"
        Return getdata(dsnCompType, dsnCompStr, mstr)
    End Function

    Function GetAcctGroup() As DataTable
        Dim mstr As String = "select acctgroup from glacctgroup order by acctgroup"
        Return getdata(dsnCompType, dsnCompStr, mstr)
    End Function

    Function GetAcctType() As DataTable
        Dim mstr As String = "select AcctType from glAcctType order by accttype"
        Return getdata(dsnCompType, dsnCompStr, mstr)
    End Function

    Function GetCtrlAccounts(ByVal m_accttype As Object) As DataTable
        ' A blank type lists control accounts of every type. Both branches require ctrldetl=1 and
        ' a five-character code.
        If Len(Trim(m_accttype)) <= 0 Then
            mQuery = "select acctdesc as ctrldesc,acctcode as ctrlcode from glaccts" + sYearTag
            mQuery += " where (iscancel is null or iscancel<=0) and ctrldetl=1 and "
            mQuery += "len(ltrim(rtrim(acctcode)))=5 order by ctrldesc"
        Else
            mQuery = "select acctdesc as ctrldesc,acctcode as ctrlcode from glaccts" + sYearTag
            mQuery += " where (iscancel is null or iscancel<=0) and ctrldetl=1 and "
            mQuery += "len(ltrim(rtrim(acctcode)))=5 and accttype='" & SqlQuote(m_accttype) & "' order by ctrldesc"
        End If
        Return getdata(dsnCompType, dsnCompStr, mQuery)
    End Function


    Function GetGLBalance(ByVal m_glcode As Object) As Double
        Dim dTab As DataTable
        GetGLBalance = 0
        mQuery = "select sum(dt.closamnt) as closamnt "
        mQuery += "from ("
        mQuery += "select a.acctcode,b.acctdesc,"
        ' Each amount is multiplied by its drcrsign so that debits and credits offset each other,
        ' and null amounts count as zero.
        mQuery += "sum(isnull(a.amount,0)*a.drcrsign) as closamnt "
        mQuery += "from gltran a "
        mQuery += "left join glaccts b on b.acctcode=a.acctcode "
        mQuery += "where (a.iscancel is null or a.iscancel<=0) and a.acctcode='" & SqlQuote(m_glcode) & "' "
        mQuery += "group by a.acctcode,b.acctdesc "
        mQuery += ") dt "
        dTab = getdata(dsnCompType, dsnCompStr, mQuery)
        If dTab.Rows.Count < 1 Then Exit Function
        ' When no transactions match, the outer sum is NULL, so the balance stays 0.
        If IsDBNull(dTab.Rows(0).Item("closamnt")) Then
        Else
            GetGLBalance = Val(dTab.Rows(0).Item("closamnt"))
        End If
    End Function

End Module
