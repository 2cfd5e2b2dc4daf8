''' <summary>
''' The start: reads the company connection from the app config, then runs the command named by
''' args(0) with the rest of args.
''' </summary>
Module MainModule
    Sub Main(ByVal args() As String)
        ' Mono's settings provider does not read connectionStrings, so My.Settings is not used.
        Dim conn As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("MODPOCNTUPDT.My.MySettings.MyConnStr")
        dsnCompType = conn.ProviderName
        dsnCompStr = conn.ConnectionString
        Dim command As String = If(args.Length > 0, args(0), "")
        Select Case command
            Case "GenrGLLink" : GenrGLLink(args(1), args(2), args(3))
            Case "RemoveGLLink" : RemoveGLLink(args(1), args(2), args(3))
            Case "ChckGLVno"
                Console.WriteLine(ChckGLVno(Date.ParseExact(args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), args(2), args(3)))
            Case "GetGLBalance" : Console.WriteLine(GetGLBalance(args(1)))
            Case "GetCtrlAccounts" : PrintTable(GetCtrlAccounts(If(args.Length > 1, args(1), "")))
            Case "GetCustomers"
                sBranCode = args(1)
                PrintTable(GetCustomers())
            Case "GetBranches" : PrintTable(GetBranches())
            Case "GetAcctGroup" : PrintTable(GetAcctGroup())
            Case "GetAcctType" : PrintTable(GetAcctType())
            Case "GLModule.getprojects" : PrintTable(GLModule.getprojects())
            Case "ICModule.GetProjects" : PrintTable(ICModule.GetProjects())
            Case "GetItemCode" : PrintTable(GetItemCode())
            Case "GetItemGroup" : PrintTable(GetItemGroup())
            Case "GetItemType" : PrintTable(GetItemType())
            Case "GetCtrlItems" : PrintTable(GetCtrlItems())
            Case Else
                Console.Error.WriteLine("Unknown command: " & command)
                Environment.ExitCode = 1
        End Select
    End Sub

    ' A line a row, its values separated by tabs.
    Sub PrintTable(ByVal dTab As DataTable)
        For Each row As DataRow In dTab.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub
End Module
