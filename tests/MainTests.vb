''' <summary>
''' The start, voucher numbers, balances and lookup lists, on rows that each test writes.
''' </summary>
Public Class MainTests
    <Fact>
    Public Sub GetBranchesPrintsTheBranches()
        ' The rows go in as North then East and come back sorted. Each printed row ends in a
        ' newline, which Run turns into vbLf.
        Exec("delete from adbranches; insert into adbranches values ('North'), ('East')")
        Assert.Equal("East" & vbLf & "North" & vbLf, Run("GetBranches"))
    End Sub

    <Fact>
    Public Sub AnUnknownCommandExitsWithOne()
        ' Console.Error and Environment.ExitCode are process-wide, so the Finally block restores
        ' both. Otherwise the captured stream and exit code 1 would leak into later tests.
        Dim errors As New IO.StringWriter
        Dim saved As IO.TextWriter = Console.Error
        Console.SetError(errors)
        Try
            Assert.Equal("", Run("GetNothing"))
            Assert.Equal(1, Environment.ExitCode)
            Assert.Contains("GetNothing", errors.ToString())
        Finally
            Environment.ExitCode = 0
            Console.SetError(saved)
        End Try
    End Sub

    <Fact>
    Public Sub ChckGLVnoStartsEachMonthAtOneAndCountsOnlyItsMonthTypeAndBranch()
        Exec("delete from glmast; insert into glmast (brancode,vochtype,vochno) values (1,'PUR','250300041'), " &
             "(1,'PUR','250300007'), (1,'PUR','250400099'), (1,'SLS','250300500'), (2,'PUR','250300800')")
        ' The highest March PUR number for branch 1 is 250300041, so 250300042 follows. The April,
        ' SLS and branch 2 rows are ignored despite higher numbers. May has none, so it starts at
        ' 250500001.
        Assert.Equal("250300042" & vbLf, Run("ChckGLVno", "2025-03-10", "PUR", "1"))
        Assert.Equal("250500001" & vbLf, Run("ChckGLVno", "2025-05-01", "PUR", "1"))
    End Sub

    <Fact>
    Public Sub GetGLBalanceNetsTheAccountsUncancelledRows()
        Exec("delete from gltran; delete from glaccts; insert into gltran (acctcode,amount,drcrsign,iscancel) values " &
             "('10001',100,1,null), ('10001',30,-1,0), ('10001',1000,1,1), ('10001',null,1,0), ('20002',5,1,0)")
        ' For 10001, 100 with null iscancel counts and 30 with sign -1 subtracts. The cancelled
        ' 1000 is skipped and the null amount adds nothing, giving 70. An unknown account prints
        ' 0.
        Assert.Equal("70" & vbLf, Run("GetGLBalance", "10001"))
        Assert.Equal("0" & vbLf, Run("GetGLBalance", "99999"))
    End Sub

    <Fact>
    Public Sub GetCtrlAccountsListsFiveCharacterControlAccountsOfAllTypesOrOne()
        Exec("delete from glaccts; insert into glaccts (acctcode,acctdesc,accttype,ctrldetl,iscancel) values " &
             "('10001','Cash','ASSETS',1,null), ('10002','Bank','ASSETS',1,1), ('20001','Debtors','CUSTOMERS',1,0), " &
             "('200010001','Bob','CUSTOMERS',2,0), ('1000','Short','ASSETS',1,0), ('10003','Detail','ASSETS',2,0)")
        ' Bank is cancelled, 200010001 and 10003 have ctrldetl 2, and 1000 is four characters
        ' long. Each line prints the description before the code.
        Assert.Equal("Cash" & vbTab & "10001" & vbLf & "Debtors" & vbTab & "20001" & vbLf, Run("GetCtrlAccounts"))
        Assert.Equal("Cash" & vbTab & "10001" & vbLf, Run("GetCtrlAccounts", "ASSETS"))
    End Sub

    <Fact>
    Public Sub GLListsLeaveOutCancelledProjectsAndOtherCustomers()
        Exec("delete from glprojects; delete from glaccts; delete from glacctgroup; delete from glAcctType; " &
             "insert into glprojects values ('Roof',0), ('Bridge',null), ('Old',1); " &
             "insert into glaccts (brancode,acctcode,acctdesc,accttype,ctrldetl,iscancel) values " &
             "(1,'200010002','Bob','CUSTOMERS',2,0), (1,'200010001','Ann','CUSTOMERS',2,0), (2,'200010003','Al','CUSTOMERS',2,0), " &
             "(1,'20001','Debtors','CUSTOMERS',1,0), (1,'300010001','Vic','VENDORS',2,0); " &
             "insert into glacctgroup values ('Liabilities'), ('Assets'); insert into glAcctType values ('EXPENSES'), ('ASSETS')")
        ' Old is dropped, and Bridge's null prints as an empty field. GetCustomers keeps branch 1
        ' detail CUSTOMERS accounts in acctcode order.
        Assert.Equal("Bridge" & vbTab & vbLf & "Roof" & vbTab & "0" & vbLf, Run("GLModule.getprojects"))
        Assert.Equal(String.Join(vbTab, {"1", "200010001", "Ann", "CUSTOMERS", "2", "0"}) & vbLf &
                     String.Join(vbTab, {"1", "200010002", "Bob", "CUSTOMERS", "2", "0"}) & vbLf, Run("GetCustomers", "1"))
        Assert.Equal("Assets" & vbLf & "Liabilities" & vbLf, Run("GetAcctGroup"))
        Assert.Equal("ASSETS" & vbLf & "EXPENSES" & vbLf, Run("GetAcctType"))
    End Sub

    <Fact>
    Public Sub ICListsComeBackInOrder()
        Exec("delete from glprojects; delete from icitems; delete from icitemgroup; delete from icitemType; delete from icitemctrl; " &
             "insert into glprojects values ('Roof',0), ('Old',1); " &
             "insert into icitems values ('I1','Widget','C1'), ('I2','Bolt','C2'); " &
             "insert into icitemgroup values ('Tools'), ('Parts'); insert into icitemType values ('STOCK'), ('SERVICE'); " &
             "insert into icitemctrl values ('C1','Raw','P1','S1','K1'), ('C2','Finished','P2','S2','K2')")
        ' Unlike the GL list, this one keeps Old. Items and control codes come back
        ' second-inserted first, not in insertion or ascending code order.
        Assert.Equal("Old" & vbTab & "1" & vbLf & "Roof" & vbTab & "0" & vbLf, Run("ICModule.GetProjects"))
        Assert.Equal("I2" & vbTab & "Bolt" & vbTab & "C2" & vbLf & "I1" & vbTab & "Widget" & vbTab & "C1" & vbLf, Run("GetItemCode"))
        Assert.Equal("Parts" & vbLf & "Tools" & vbLf, Run("GetItemGroup"))
        Assert.Equal("SERVICE" & vbLf & "STOCK" & vbLf, Run("GetItemType"))
        Assert.Equal(String.Join(vbTab, {"C2", "Finished", "P2", "S2", "K2"}) & vbLf &
                     String.Join(vbTab, {"C1", "Raw", "P1", "S1", "K1"}) & vbLf, Run("GetCtrlItems"))
    End Sub
End Class
