Imports Xunit
Imports MODPOCNTUPDT

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's commands through Main on rows that each test writes into the stand-in
''' database, and reads what they print or leave.
''' </summary>
Public Class MainTests
    ' Runs Main with args and returns what it printed.
    Private Function Run(ParamArray args() As String) As String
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

    ' Runs fixed SQL on the company connection; the first Run has set it from the app config.
    Private Sub Exec(ByVal sql As String)
        Run("GetAcctGroup")
        Assert.Equal("", DBFunctions.exec_sql(FIMRDLL.dsnCompType, FIMRDLL.dsnCompStr, sql))
    End Sub

    <Fact>
    Public Sub GetBranchesPrintsTheBranches()
        Exec("delete from adbranches; insert into adbranches values ('North'), ('East')")
        Assert.Equal("East" & vbLf & "North" & vbLf, Run("GetBranches"))
    End Sub
End Class
