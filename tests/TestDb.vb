<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's commands through Main and reads and writes the stand-in database on the
''' connection that the app config names. The tests run one at a time: the modules share state.
''' </summary>
Module TestDb
    ReadOnly conn As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("MODPOCNTUPDT.My.MySettings.MyConnStr")

    ' Runs Main with args and returns what it printed.
    Function Run(ParamArray args() As String) As String
        Dim output As New IO.StringWriter
        Dim saved As IO.TextWriter = Console.Out
        Console.SetOut(output)
        Try
            MainModule.Main(args)
        Finally
            Console.SetOut(saved)
        End Try
        Return output.ToString().Replace(vbCrLf, vbLf)
    End Function

    ' Runs fixed SQL text.
    Sub Exec(ByVal sql As String)
        Assert.Equal("", DBFunctions.exec_sql(conn.ProviderName, conn.ConnectionString, sql))
    End Sub

    ' The rows of a fixed query, a line a row, its values separated by "|".
    Function Rows(ByVal sql As String) As String
        Dim lines As New List(Of String)
        For Each row As DataRow In DBFunctions.getdata(conn.ProviderName, conn.ConnectionString, sql).Rows
            lines.Add(String.Join("|", row.ItemArray))
        Next
        Return String.Join(vbLf, lines)
    End Function
End Module
