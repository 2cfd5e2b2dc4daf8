' Rebuilds and withdraws the general-ledger link rows for one voucher, which is identified by
' branch code, voucher type and voucher number. Each step runs a SQL string through exec_sql
' against tables whose names end in sYearTag. GenrGLLink first flags the voucher's existing gltran
' and gltranlink rows with iscancel=1. It then inserts fresh gltranlink rows with iscancel=0,
' taken by voucher type from ictran, ictranaccts, glmast or HRTran, stamps summary remarks on
' them, and finally deletes the flagged rows. RemoveGLLink performs only the flagging step. Each
' statement's result is checked at once: any message is shown with the failing SQL and the sub
' stops, so no later step runs, including the deletes.
Imports MODPOCNTUPDT.FIMRDLL

Module ADGLLink

    ''' <summary>
    ''' mQuery holds the SQL statement being assembled. Both subs share it, and each statement
    ''' overwrites it. Its text is what the user sees next to an error message, so it always matches
    ''' the statement that failed.
    ''' </summary>
    Dim mQuery, mstrPass As String
    ''' <summary>
    ''' mvochtype is the voucher type GenrGLLink uses in its cancel statements, with INT_ADD and
    ''' INT_LESS folded to INT. m_vochtype keeps the caller's value until the branches below, where
    ''' it picks the posting rules.
    ''' </summary>
    Dim mvochtype, mvochno As String
    ''' <summary>
    ''' mtranno numbers the header-level rows in the purchase, sales and return branches. Those
    ''' branches set it to 100 and add 1 before each header insert, giving 101, 102 and so on,
    ''' separate from the per-line tranno values taken from ictran.
    ''' </summary>
    Dim mtranno As Integer = 0
    Dim mcliniccode As String
    Dim mConsShare As Double = 0
    Dim mincmamnt As Double = 0
    Dim mshareamnt As Double = 0
    Dim msharecode As String = ""
    ''' <summary>
    ''' mErrMessage holds the result of the latest exec_sql call. A blank or empty string means the
    ''' statement succeeded. Any other text is shown with mQuery, and the current sub ends.
    ''' </summary>
    Dim mErrMessage As String
    Dim tservchgs As Double = 0.0#
    Dim mincmcode As String = ""

    ''' <summary>
    ''' Flags every gltran and gltranlink row of one voucher as cancelled, and deletes or writes
    ''' nothing else. The rows stay in the tables with iscancel=1. In this module, only the closing
    ''' deletes of GenrGLLink remove such rows, and only for the same voucher. If the gltran update
    ''' fails, the gltranlink rows are left unflagged.
    ''' </summary>
    Public Sub RemoveGLLink(ByVal m_brancode, ByVal m_vochtype, ByVal m_vochno)
        ' The branch code goes into the SQL as a bare number, not inside quotes. A non-numeric
        ' value is therefore turned away with a message before any statement runs.
        If Not IsNumeric(m_brancode) Then
            MsgBox("Invalid branch code")
            Exit Sub
        End If
        ' Normalises the branch to an invariant-culture decimal. For example, "007" becomes 7 and
        ' is written as 7, so the decimal separator in the SQL does not depend on the user's
        ' locale settings.
        m_brancode = CDec(m_brancode).ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' Doubling single quotes keeps the value inside its SQL string literal, so AB'C is sent as
        ' AB''C. Concatenating with an empty string first turns Nothing into an empty string, so
        ' Replace always receives text.
        m_vochtype = Replace(m_vochtype & "", "'", "''")
        m_vochno = Replace(m_vochno & "", "'", "''")
        ' GenrGLLink writes INT_ADD and INT_LESS rows under "INT", so they are cancelled there.
        m_vochtype = If(m_vochtype = "INT_ADD" Or m_vochtype = "INT_LESS", "INT", m_vochtype)
        ' Matches on all three voucher keys. Rows that are already flagged are simply set to 1
        ' again.
        mQuery = "update gltran" & sYearTag & " set iscancel=1 "
        mQuery = mQuery + "Where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
        mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
        ' Len of a non-blank message is non-zero, which VB treats as True. Any text from exec_sql
        ' therefore shows the message with the SQL and stops before the second table is touched.
        If Len(Trim(mErrMessage)) Then
            MsgBox(mErrMessage & " - " & mQuery)
            Exit Sub
        End If

        ' Runs only after the gltran update has succeeded. It uses the same three keys, so both
        ' tables are flagged for exactly the same voucher.
        mQuery = "update gltranlink" & sYearTag & " set iscancel=1 "
        mQuery = mQuery + "Where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
        mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
        If Len(Trim(mErrMessage)) Then
            MsgBox(mErrMessage & " - " & mQuery)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Replaces the gltranlink rows of one voucher with rows derived from its current source data,
    ''' in three phases: flag the old rows, insert new rows for the voucher type, then delete the
    ''' flagged rows. gltran rows are flagged and deleted, but none are inserted here. Every insert
    ''' writes iscancel=0 and the deletes match only iscancel=1, so the new rows survive the
    ''' cleanup. If any step fails, the sub stops: the old rows stay flagged, and any rows already
    ''' inserted stay in place.
    ''' </summary>
    Public Sub GenrGLLink(ByVal m_brancode, ByVal m_vochtype, ByVal m_vochno)
        ' Uses the same branch-code check, number normalising and quote doubling as RemoveGLLink,
        ' so for a given voucher both subs address the same rows.
        If Not IsNumeric(m_brancode) Then
            MsgBox("Invalid branch code")
            Exit Sub
        End If
        m_brancode = CDec(m_brancode).ToString(System.Globalization.CultureInfo.InvariantCulture)
        m_vochtype = Replace(m_vochtype & "", "'", "''")
        m_vochno = Replace(m_vochno & "", "'", "''")
        ' INT_ADD and INT_LESS write their rows under "INT", so their old rows are cancelled there.
        mvochtype = If(m_vochtype = "INT_ADD" Or m_vochtype = "INT_LESS", "INT", m_vochtype)
        mErrMessage = ""
        ' The old rows are flagged before any new ones are written. This lets the closing deletes
        ' tell old rows from new by iscancel=1 alone, even though both share the same voucher
        ' keys.
        mQuery = "update gltran" & sYearTag & " set iscancel=1 "
        mQuery = mQuery + "Where brancode=" & m_brancode & " and vochtype='" & mvochtype & "' and vochno='" & m_vochno & "' "
        mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
        If Len(Trim(mErrMessage)) Then
            MsgBox(mErrMessage & " - " & mQuery)
            Exit Sub
        End If
        ' Flags the previous link rows. The inserts below add rows under the same keys with
        ' iscancel=0.
        mQuery = "update gltranlink" & sYearTag & " set iscancel=1 "
        mQuery = mQuery + "Where brancode=" & m_brancode & " and vochtype='" & mvochtype & "' and vochno='" & m_vochno & "' "
        mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
        If Len(Trim(mErrMessage)) Then
            MsgBox(mErrMessage & " - " & mQuery)
            Exit Sub
        End If

        ' First dispatch, covering inter-branch transfers and credit or debit notes. At most one
        ' of these four types can match. None of them can match a type in the second dispatch:
        ' INT_ADD and INT_LESS are renamed to INT there, and VCNT and VDNT are not listed in it.
        ' So these vouchers go straight from their insert to the closing deletes.
        If m_vochtype = "INT_ADD" Then
            Dim rmks As String = "TO RECORD PURCHASES "
            ' From here on m_vochtype is "INT". The ictran filter, the rows written and the
            ' closing deletes all use "INT", as the cancel statements above did.
            m_vochtype = "INT"
            ' Writes one row per live ictran line of the voucher. It debits the purchase account
            ' of the item's control record and credits the glmast corrcode, with netamnt (null
            ' read as 0) on both sides. Because all joins are left joins, a line with no matching
            ' item, control or glmast row still gets a row, with null account codes.
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
            mQuery = mQuery + "d.purccode,a.corrcode,isnull(b.netamnt,0),isnull(b.netamnt,0),"
            mQuery = mQuery + "'Purchased Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "'Purchased Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "a.refno,a.pctrcode,0 "
            mQuery = mQuery + "From ictran" & sYearTag & " b "
            ' glmast is matched where its tobrancode equals the line's branch, not its brancode.
            ' The INT_LESS insert uses fmbrancode in the same place.
            mQuery = mQuery + "left join glmast" & sYearTag & " a on a.tobrancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
            mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
            mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
            ' A source row counts as live when iscancel is null or not above 0. Rows flagged with
            ' 1 are never copied into the new links.
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If
        ElseIf m_vochtype = "VCNT" Then
            ' Writes one row per live glmast row of the credit note, each with tranno 1. It debits
            ' acctcode and credits corrcode for the amount, copies remarks to both sides, uses
            ' invno as refno and leaves pctrcode empty.
            Dim rmks As String = "TO RECORD CREDIT NOTE "
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
            mQuery = mQuery + "b.acctcode,b.corrcode,isnull(b.amount,0),isnull(b.amount,0),"
            mQuery = mQuery + "b.remarks,b.remarks,b.invno,'',0 "
            mQuery = mQuery + "From glmast" & sYearTag & " b "
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If
        ElseIf m_vochtype = "VDNT" Then
            ' Debit note: the same source and columns as VCNT, with the accounts swapped, so
            ' corrcode is debited and acctcode credited.
            Dim rmks As String = "TO RECORD DEBIT NOTE "
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
            mQuery = mQuery + "b.corrcode,b.acctcode,isnull(b.amount,0),isnull(b.amount,0),"
            mQuery = mQuery + "b.remarks,b.remarks,b.invno,'',0 "
            mQuery = mQuery + "From glmast" & sYearTag & " b "
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If
        ElseIf m_vochtype = "INT_LESS" Then
            ' The sales side of an INT voucher. It debits the glmast corrcode and credits the sale
            ' account of the item's control record for netamnt. Renaming m_vochtype to INT makes
            ' the ictran filter and the closing deletes use INT, and means no branch of the second
            ' dispatch matches.
            Dim rmks As String = "TO RECORD SALES "
            m_vochtype = "INT"
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
            mQuery = mQuery + "a.corrcode,d.salecode,isnull(b.netamnt,0),isnull(b.netamnt,0),"
            mQuery = mQuery + "'Sold Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Customer: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "'Sold Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Customer: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "a.refno,a.pctrcode,0 "
            mQuery = mQuery + "From ictran" & sYearTag & " b "
            mQuery = mQuery + "left join glmast" & sYearTag & " a on a.fmbrancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
            mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
            mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If
        End If

        ' Second dispatch, on the voucher type as it now stands. DSP and STO debit conscode and
        ' credit purccode. RET and STI take the Else path and post the reverse. Each writes one
        ' summed row per account group rather than one per line.
        If m_vochtype = "DSP" Or m_vochtype = "RET" Or m_vochtype = "STO" Or m_vochtype = "STI" Then
            Dim rmks As String = "TO RECORD CONSUMPTION "
            mtranno = 0
            ' Every earlier failure has already left the sub, so execution only reaches this guard
            ' with mErrMessage empty. The guards of the same form below hold for the same reason.
            If Len(Trim(mErrMessage)) <= 0 Then
                If m_vochtype = "DSP" Or m_vochtype = "STO" Then
                    mtranno = mtranno + 1
                    mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                    mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                    mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
                    ' abs is applied to each cost and then to the sum. Lines of -40 and 60 in one
                    ' group give 40 + 60 = 100, so the posted amount is positive whatever the sign
                    ' of the stored costs.
                    mQuery = mQuery + "d.conscode,d.purccode,abs(sum(abs(b.costamnt))),abs(sum(abs(b.costamnt))),'" & rmks & "','" & rmks & "',"
                    mQuery = mQuery + "a.refno,a.pctrcode,0 "
                    mQuery = mQuery + "From ictran" & sYearTag & " b "
                    mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                    mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                    mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                    mQuery = mQuery + "where (b.iscancel Is null Or b.iscancel<=0) "
                    mQuery = mQuery + "And b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                    ' One row per combination of voucher, consumption and purchase account, refno and
                    ' pctrcode. tranno is the literal 1 for each of them.
                    mQuery = mQuery + "group by b.brancode,b.vochtype,b.vochno,b.vochdate,d.conscode,d.purccode,a.refno,a.pctrcode "
                    mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                    If Len(Trim(mErrMessage)) Then
                        MsgBox(mErrMessage & " - " & mQuery)
                        Exit Sub
                    End If
                Else
                    mtranno = mtranno + 1
                    ' Same grouping and amount as the DSP/STO insert, with the accounts reversed:
                    ' purccode is debited and conscode credited.
                    mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                    mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                    mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
                    mQuery = mQuery + "d.purccode,d.conscode,abs(sum(abs(b.costamnt))),abs(sum(abs(b.costamnt))),'" & rmks & "','" & rmks & "',"
                    mQuery = mQuery + "a.refno,a.pctrcode,0 "
                    mQuery = mQuery + "From ictran" & sYearTag & " b "
                    mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                    mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                    mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                    mQuery = mQuery + "where (b.iscancel Is null Or b.iscancel<=0) "
                    mQuery = mQuery + "And b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                    mQuery = mQuery + "group by b.brancode,b.vochtype,b.vochno,b.vochdate,d.conscode,d.purccode,a.refno,a.pctrcode "
                    mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                    If Len(Trim(mErrMessage)) Then
                        MsgBox(mErrMessage & " - " & mQuery)
                        Exit Sub
                    End If
                End If
            End If

            ' Stamps the summary remark on every link row of the voucher. This includes the old
            ' rows still flagged with iscancel=1, because the filter does not test iscancel; those
            ' rows are removed by the closing delete anyway.
            mQuery = "update gltranlink" & sYearTag & " set drremarksm='" & rmks & "',crremarksm='" & rmks & "' "
            mQuery = mQuery + "where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

        ElseIf m_vochtype = "ADJ" Then
            ' Adjustments always post in one direction, debiting conscode and crediting purccode,
            ' whatever the sign of the lines. The amount is the sum of absolute costs, so lines of
            ' -40 and 60 again give 100. No outer abs is needed, because every term is already
            ' non-negative.
            Dim rmks As String = "TO RECORD ADJUSTMENT "
            mtranno = 0
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
                mQuery = mQuery + "d.conscode,d.purccode,sum(abs(b.costamnt)),sum(abs(b.costamnt)),'" & rmks & "','" & rmks & "',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From ictran" & sYearTag & " b "
                mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                mQuery = mQuery + "where (b.iscancel Is null Or b.iscancel<=0) "
                mQuery = mQuery + "And b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mQuery = mQuery + "group by b.brancode,b.vochtype,b.vochno,b.vochdate,d.conscode,d.purccode,a.refno,a.pctrcode "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            ' Adds the adjustment summary remark to each link row of the voucher, as the
            ' consumption branch does.
            mQuery = "update gltranlink" & sYearTag & " set drremarksm='" & rmks & "',crremarksm='" & rmks & "' "
            mQuery = mQuery + "where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

        ElseIf m_vochtype = "IMP" Then
            ' Import purchases are written as one-sided rows. First come item debits, then credits
            ' to the header account, then credits taken from ictranaccts. On the side a row does
            ' not post, the account code is empty and the amount is 0. The summary remark update
            ' is not run for this type.
            Dim rmks As String = "TO RECORD IMPORT PURCHASES "
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
            ' Debits the control purchase account for netamnt (null read as 0). The credit account
            ' is empty and the credit amount 0, and the item and vendor text goes in the debit
            ' remark only.
            mQuery = mQuery + "d.purccode,'',isnull(b.netamnt,0),0,"
            mQuery = mQuery + "'Purchased Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "'',"
            mQuery = mQuery + "a.refno,a.pctrcode,0 "
            mQuery = mQuery + "From ictran" & sYearTag & " b "
            mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
            mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
            mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
            ' ictran lines with trantype ACCOUNTS are left out here and in the next insert. The
            ' third insert reads ACCOUNTS rows from ictranaccts instead.
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) and (b.trantype is null or b.trantype<>'ACCOUNTS') "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

            ' Credits the glmast corrcode once per item line, using b.amount rather than netamnt.
            ' The purchase text goes in the credit remark only.
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
            mQuery = mQuery + "'',a.corrcode,0,b.amount,"
            mQuery = mQuery + "'',"
            mQuery = mQuery + "'Purchased Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "a.refno,a.pctrcode,0 "
            mQuery = mQuery + "From ictran" & sYearTag & " b "
            mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
            mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
            mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) and (b.trantype is null or b.trantype<>'ACCOUNTS') "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

            ' Credits each ACCOUNTS row of ictranaccts to that row's own acctcode, with the vendor
            ' name in the credit remark. No item tables are joined, because no item text is used.
            mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
            mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
            mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
            mQuery = mQuery + "'',b.acctcode,0,b.amount,"
            mQuery = mQuery + "'','Import Purchased Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
            mQuery = mQuery + "a.refno,a.pctrcode,0 "
            mQuery = mQuery + "From ictranaccts" & sYearTag & " b "
            mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
            mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) and b.trantype='ACCOUNTS' "
            mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

        ElseIf m_vochtype = "PUR" Or m_vochtype = "PRT" Then
            ' PUR takes the first path: it debits the purchase account of the item's control
            ' record and credits corrcode. PRT takes the Else path and posts the reverse, labelled
            ' as a returned item.
            Dim rmks As String = "TO RECORD PURCHASES "
            If m_vochtype = "IMP" Or m_vochtype = "PUR" Then
                If Len(Trim(mErrMessage)) <= 0 Then
                    mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                    mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                    mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
                    ' The amount is netamnt less invdisca, with nulls read as 0. A line with
                    ' netamnt 500 and invdisca 20 posts 480 on both sides.
                    mQuery = mQuery + "d.purccode,a.corrcode,isnull(b.netamnt,0)-isnull(b.invdisca,0),isnull(b.netamnt,0)-isnull(b.invdisca,0),"
                    mQuery = mQuery + "'Purchased Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                    mQuery = mQuery + "'Purchased Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                    mQuery = mQuery + "a.refno,a.pctrcode,0 "
                    mQuery = mQuery + "From ictran" & sYearTag & " b "
                    mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                    mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                    mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                    mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
                    mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                    mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                    If Len(Trim(mErrMessage)) Then
                        MsgBox(mErrMessage & " - " & mQuery)
                        Exit Sub
                    End If
                End If
            Else
                If Len(Trim(mErrMessage)) <= 0 Then
                    mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                    mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                    mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
                    ' Purchase return: the same amount rule as PUR, with corrcode debited and the
                    ' purchase account credited.
                    mQuery = mQuery + "a.corrcode,d.purccode,isnull(b.netamnt,0)-isnull(b.invdisca,0),isnull(b.netamnt,0)-isnull(b.invdisca,0),"
                    mQuery = mQuery + "'Purchased Returned Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                    mQuery = mQuery + "'Purchased Returned Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                    mQuery = mQuery + "a.refno,a.pctrcode,0 "
                    mQuery = mQuery + "From ictran" & sYearTag & " b "
                    mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                    mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                    mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                    mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
                    mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                    mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                    If Len(Trim(mErrMessage)) Then
                        MsgBox(mErrMessage & " - " & mQuery)
                        Exit Sub
                    End If
                End If
            End If

            ' Header rows are numbered from 101 upward, so the cartage row gets 101. It is written
            ' only when cartamnt is non-zero, and it debits cartcode and credits corrcode.
            mtranno = 100
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                mQuery = mQuery + "a.cartcode,a.corrcode,isnull(a.cartamnt,0),isnull(a.cartamnt,0),"
                mQuery = mQuery + "'To Record Cartage Expenses',"
                mQuery = mQuery + "'To Record Cartage Expenses',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.cartamnt,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            ' Adds the purchase summary remark to each link row of the voucher, the cartage row
            ' included.
            mQuery = "update gltranlink" & sYearTag & " set drremarksm='" & rmks & "',crremarksm='" & rmks & "' "
            mQuery = mQuery + "where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If
        ElseIf m_vochtype = "CSL" Or m_vochtype = "SLS" Then
            ' Sales writes rows in this order: one row per item line (debit corrcode, credit the
            ' sale account, netamnt less invdisca); header rows for cartage, cash, cheque and
            ' card; then one cost row per item line.
            Dim rmks As String = "TO RECORD SALES "
            If Len(Trim(mErrMessage)) <= 0 Then
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
                mQuery = mQuery + "a.corrcode,d.salecode,isnull(b.netamnt,0)-isnull(b.invdisca,0),isnull(b.netamnt,0)-isnull(b.invdisca,0),"
                mQuery = mQuery + "'Sold Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                mQuery = mQuery + "'Sold Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From ictran" & sYearTag & " b "
                mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
                mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            ' The counter advances even when an insert selects nothing. With no cartage, the cash
            ' row is still 102, cheque 103 and card 104. In sales, cartage debits corrcode and
            ' credits cartcode, the reverse of purchases.
            mtranno = 100
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                mQuery = mQuery + "a.corrcode,a.cartcode,isnull(a.cartamnt,0),isnull(a.cartamnt,0),"
                mQuery = mQuery + "'To Record Cartage Expenses',"
                mQuery = mQuery + "'To Record Cartage Expenses',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.cartamnt,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' Cash collected is debited to cashcode and credited to corrcode. No row is
                ' written when collcash is null or 0.
                mQuery = mQuery + "a.cashcode,a.corrcode,isnull(a.collcash,0),isnull(a.collcash,0),"
                mQuery = mQuery + "'To Record Cash Collection',"
                mQuery = mQuery + "'To Record Cash Collection',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.collcash,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' collcheq has no isnull, but a null value fails collcheq<>0, so it writes no row,
                ' just as a zero value does.
                mQuery = mQuery + "a.cheqcode,a.corrcode,a.collcheq,a.collcheq,"
                mQuery = mQuery + "'To Record Cheque Collection',"
                mQuery = mQuery + "'To Record Cheque Collection',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and a.collcheq<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' Card collections debit cardcd and credit corrcode. No row is written when
                ' collcard is null or 0.
                mQuery = mQuery + "a.cardcd,a.corrcode,isnull(a.collcard,0),isnull(a.collcard,0),"
                mQuery = mQuery + "'To Record Collection via Debit/Credit Card',"
                mQuery = mQuery + "'To Record Collection via Debit/Credit Card',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.collcard,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            ' Cost rows use each line's own tranno, so an item's cost row shares its tranno with
            ' its sale row. They debit conscode and credit purccode for abs(costamnt). A cost of
            ' -35 posts 35, and a line with zero cost is skipped.
            If Len(Trim(mErrMessage)) <= 0 Then
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
                mQuery = mQuery + "d.conscode,d.purccode,abs(b.costamnt),abs(b.costamnt),"
                mQuery = mQuery + "'To Record COGS Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
                mQuery = mQuery + "'To Record COGS Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From ictran" & sYearTag & " b "
                mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) and abs(b.costamnt)<>0 "
                mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            ' Adds the sales summary remark to each link row of the voucher, the cost and
            ' collection rows included.
            mQuery = "update gltranlink" & sYearTag & " set drremarksm='" & rmks & "',crremarksm='" & rmks & "' "
            mQuery = mQuery + "where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

        ElseIf m_vochtype = "SRT" Or m_vochtype = "CSR" Then
            ' Sales returns mirror sales. Item lines debit the sale account and credit corrcode.
            ' Header rows start again at 101. Cost rows reverse the sales direction.
            Dim rmks As String = "TO RECORD SALES RETURNS "
            If Len(Trim(mErrMessage)) <= 0 Then
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
                mQuery = mQuery + "d.salecode,a.corrcode,isnull(b.netamnt,0)-isnull(b.invdisca,0),isnull(b.netamnt,0)-isnull(b.invdisca,0),"
                mQuery = mQuery + "'Sold Returned Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                mQuery = mQuery + "'Sold Returned Item: '+ltrim(rtrim(isnull(c.itemdesc,''))),"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From ictran" & sYearTag & " b "
                mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) "
                mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            mtranno = 100
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' In returns, cartage debits cartcode and credits corrcode, the same direction as
                ' purchases and the reverse of sales.
                mQuery = mQuery + "a.cartcode,a.corrcode,isnull(a.cartamnt,0),isnull(a.cartamnt,0),"
                mQuery = mQuery + "'To Record Cartage Expenses',"
                mQuery = mQuery + "'To Record Cartage Expenses',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.cartamnt,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' Cash refunded is debited to corrcode and credited to cashcode, the reverse of
                ' the sales cash row.
                mQuery = mQuery + "a.corrcode,a.cashcode,isnull(a.collcash,0),isnull(a.collcash,0),"
                mQuery = mQuery + "'To Record Cash Collection',"
                mQuery = mQuery + "'To Record Cash Collection',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.collcash,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' Cheque refunds reverse the sales cheque row. A null collcheq is again excluded
                ' by collcheq<>0.
                mQuery = mQuery + "a.corrcode,a.cheqcode,a.collcheq,a.collcheq,"
                mQuery = mQuery + "'To Record Cheque Collection',"
                mQuery = mQuery + "'To Record Cheque Collection',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and a.collcheq<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select a.brancode,a.vochtype,a.vochno,a.vochdate," & mtranno & ","
                ' Card refunds debit corrcode and credit cardcd.
                mQuery = mQuery + "a.corrcode,a.cardcd,isnull(a.collcard,0),isnull(a.collcard,0),"
                mQuery = mQuery + "'To Record Collection via Debit/Credit Card',"
                mQuery = mQuery + "'To Record Collection via Debit/Credit Card',"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From glmast" & sYearTag & " a "
                mQuery = mQuery + "where (a.iscancel is null or a.iscancel<=0) and isnull(a.collcard,0)<>0 "
                mQuery = mQuery + "and a.brancode=" & m_brancode & " and a.vochtype='" & m_vochtype & "' and a.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            If Len(Trim(mErrMessage)) <= 0 Then
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,b.tranno,"
                ' Returned cost debits purccode and credits conscode for abs(costamnt), skipping
                ' lines with zero cost.
                mQuery = mQuery + "d.purccode,d.conscode,abs(b.costamnt),abs(b.costamnt),"
                mQuery = mQuery + "'To Record COGS Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
                mQuery = mQuery + "'To Record COGS Item: '+ltrim(rtrim(isnull(c.itemdesc,'')))+' Vendor: '+ltrim(rtrim(isnull(a.prtyname,''))),"
                mQuery = mQuery + "a.refno,a.pctrcode,0 "
                mQuery = mQuery + "From ictran" & sYearTag & " b "
                mQuery = mQuery + "left join glmast" & sYearTag & " a on a.brancode=b.brancode and a.vochtype=b.vochtype and a.vochno=b.vochno "
                mQuery = mQuery + "left join icitems" & sYearTag & " c on c.itemcode=b.itemcode "
                mQuery = mQuery + "left join icitemctrl" & sYearTag & " d on d.ctrlcode=c.ctrlcode "
                mQuery = mQuery + "where (b.iscancel is null or b.iscancel<=0) and abs(b.costamnt)<>0 "
                mQuery = mQuery + "and b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

            ' Adds the sales-return summary remark to each link row of the voucher.
            mQuery = "update gltranlink" & sYearTag & " set drremarksm='" & rmks & "',crremarksm='" & rmks & "' "
            mQuery = mQuery + "where brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
            mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
            If Len(Trim(mErrMessage)) Then
                MsgBox(mErrMessage & " - " & mQuery)
                Exit Sub
            End If

        ElseIf m_vochtype = "HRADV" Then
            ' Reads HRTran, whose name has no sYearTag suffix. It writes one summed row per group
            ' of employee, corrcode, remarks, bremarks and cheque number. Each row debits empcode
            ' and credits corrcode for the total advamnt, so 300 and 200 in one group give 500.
            ' drremarks comes from remarks, crremarks from bremarks, and refno from cheqno.
            Dim rmks As String = "TO RECORD ADVANCE PAYMENT TO EMPLOYEE "
            mtranno = 0
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
                mQuery = mQuery + "b.empcode,b.corrcode,sum(isnull(b.advamnt,0)),sum(isnull(b.advamnt,0)),b.remarks,b.bremarks,"
                mQuery = mQuery + "b.cheqno,'',0 "
                mQuery = mQuery + "From HRTran b "
                mQuery = mQuery + "where (b.iscancel Is null Or b.iscancel<=0) "
                mQuery = mQuery + "And b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mQuery = mQuery + "group by b.brancode,b.vochtype,b.vochno,b.vochdate,b.empcode,b.corrcode,b.remarks,b.bremarks,b.cheqno "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

        ElseIf m_vochtype = "HRLOAN" Then
            ' Same grouping and account direction as HRADV, summing loanamnt instead of advamnt.
            ' No summary remark update follows either HR branch.
            Dim rmks As String = "TO RECORD LOAN PAYMENT TO EMPLOYEE "
            mtranno = 0
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
                mQuery = mQuery + "b.empcode,b.corrcode,sum(isnull(b.loanamnt,0)),sum(isnull(b.loanamnt,0)),b.remarks,b.bremarks,"
                mQuery = mQuery + "b.cheqno,'',0 "
                mQuery = mQuery + "From HRTran b "
                mQuery = mQuery + "where (b.iscancel Is null Or b.iscancel<=0) "
                mQuery = mQuery + "And b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mQuery = mQuery + "group by b.brancode,b.vochtype,b.vochno,b.vochdate,b.empcode,b.corrcode,b.remarks,b.bremarks,b.cheqno "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

        ElseIf m_vochtype = "HRPRL" Then
            ' Writes one row per employee with non-zero netpay. Each row debits the fixed account
            ' code written in the SQL and credits empcode for the summed netpay, so lines of 1000
            ' and 500 for one employee give 1500. refno and pctrcode are empty.
            Dim rmks As String = "TO RECORD SALARY PAYABLE "
            mtranno = 0
            If Len(Trim(mErrMessage)) <= 0 Then
                mtranno = mtranno + 1
                mQuery = "Insert Into gltranlink" & sYearTag & "(brancode,vochtype,vochno,vochdate,tranno,"
                mQuery = mQuery + "dracctcode,cracctcode,dramount,cramount,drremarks,crremarks,refno,pctrcode,iscancel) "
                mQuery = mQuery + "select b.brancode,b.vochtype,b.vochno,b.vochdate,1,"
                mQuery = mQuery + "'410024',b.empcode,sum(isnull(b.netpay,0)),sum(isnull(b.netpay,0)),'" & rmks & "','" & rmks & "',"
                mQuery = mQuery + "'','',0 "
                mQuery = mQuery + "From HRTran b "
                mQuery = mQuery + "where (b.iscancel Is null Or b.iscancel<=0) and isnull(b.netpay,0)<>0 "
                mQuery = mQuery + "And b.brancode=" & m_brancode & " and b.vochtype='" & m_vochtype & "' and b.vochno='" & m_vochno & "' "
                mQuery = mQuery + "group by b.brancode,b.vochtype,b.vochno,b.vochdate,b.empcode "
                mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
                If Len(Trim(mErrMessage)) Then
                    MsgBox(mErrMessage & " - " & mQuery)
                    Exit Sub
                End If
            End If

        End If

        ' Closing cleanup removes only the flagged rows for the current type. For INT_ADD and
        ' INT_LESS that type is INT, the same value used when the rows were flagged. The voucher's
        ' gltran rows are always removed here, since none were inserted. A type that matched no
        ' branch ends with its old link rows deleted and nothing written in their place.
        mQuery = "delete from gltran" & sYearTag & " where iscancel=1 and brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
        mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
        If Len(Trim(mErrMessage)) Then
            MsgBox(mErrMessage & " - " & mQuery)
            Exit Sub
        End If

        ' Runs only if the gltran delete succeeded. If this delete fails, the flagged gltranlink
        ' rows remain alongside the new ones, told apart only by iscancel=1.
        mQuery = "delete from gltranlink" & sYearTag & " where iscancel=1 and brancode=" & m_brancode & " and vochtype='" & m_vochtype & "' and vochno='" & m_vochno & "' "
        mErrMessage = exec_sql(dsnCompType, dsnCompStr, mQuery)
        If Len(Trim(mErrMessage)) Then
            MsgBox(mErrMessage & " - " & mQuery)
            Exit Sub
        End If

    End Sub

End Module
