''' <summary>
''' The start and its lookup commands, on rows that each test writes.
''' </summary>
Public Class MainTests
    <Fact>
    Public Sub GetBranchesPrintsTheBranches()
        Exec("delete from adbranches; insert into adbranches values ('North'), ('East')")
        Assert.Equal("East" & vbLf & "North" & vbLf, Run("GetBranches"))
    End Sub
End Class
