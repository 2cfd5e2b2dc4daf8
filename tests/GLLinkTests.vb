''' <summary>
''' GenrGLLink and RemoveGLLink through Main, on vouchers that each test writes, checked against the
''' gltranlink rows they leave.
''' </summary>
Public Class GLLinkTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so this reset runs before each one: it empties
    ''' every table the tests touch and seeds two control codes and three items. I1 and I3 share
    ''' control C1, and so share accounts P1, S1 and K1.
    ''' </summary>
    Public Sub New()
        Exec("delete from glmast; delete from gltran; delete from gltranlink; delete from ictran; " &
             "delete from ictranaccts; delete from icitems; delete from icitemctrl; delete from HRTran; " &
             "insert into icitemctrl (ctrlcode,purccode,salecode,conscode) values ('C1','P1','S1','K1'), ('C2','P2','S2','K2'); " &
             "insert into icitems values ('I1','Widget','C1'), ('I2','Gadget','C2'), ('I3','Bolt','C1')")
    End Sub

    ' Every gltranlink row: type, tranno, accounts, amounts, remarks (crremarks blank where it is
    ' drremarks), summary remarks, refno, iscancel.
    Private Function Links() As String
        ' nullif prints crremarks as an empty field when it matches drremarks, so only differing
        ' credit remarks show. Sorting down to dracctcode fixes the order of rows that share a
        ' tranno, as in a sale line and its COGS line (CU before K1).
        Return Rows("select vochtype,tranno,dracctcode,cracctcode,dramount,cramount,drremarks,nullif(crremarks,drremarks)," &
                    "drremarksm,refno,iscancel from gltranlink order by vochtype,vochno,tranno,dracctcode")
    End Function

    <Fact>
    Public Sub PurchaseIsNetOfDiscountWithCartageAndReturnIsReversed()
        Exec("insert into glmast (brancode,vochtype,vochno,corrcode,refno,cartcode,cartamnt) values " &
             "(1,'PUR','1','V1','R1','CT',5), (1,'PRT','2','V1','R2','CT',null); " &
             "insert into ictran (brancode,vochtype,vochno,tranno,itemcode,netamnt,invdisca) values " &
             "(1,'PUR','1',1,'I1',500,20), (1,'PUR','1',2,'I2',100,null), (1,'PRT','2',1,'I1',50,5)")
        Run("GenrGLLink", "1", "PUR", "1")
        Run("GenrGLLink", "1", "PRT", "2")
        Assert.Equal(
            "PRT|1|V1|P1|45.00|45.00|Purchased Returned Item: Widget||TO RECORD PURCHASES |R2|0" & vbLf &
            "PUR|1|P1|V1|480.00|480.00|Purchased Item: Widget||TO RECORD PURCHASES |R1|0" & vbLf &
            "PUR|2|P2|V1|100.00|100.00|Purchased Item: Gadget||TO RECORD PURCHASES |R1|0" & vbLf &
            "PUR|101|CT|V1|5.00|5.00|To Record Cartage Expenses||TO RECORD PURCHASES |R1|0",
            Links())
    End Sub

    <Fact>
    Public Sub SaleCollectionsAndCogsAndReturnIsReversed()
        Exec("insert into glmast (brancode,vochtype,vochno,corrcode,prtyname,cartcode,cartamnt,cashcode,collcash," &
             "cheqcode,collcheq,cardcd,collcard) values " &
             "(1,'CSL','1','CU','Bob','CT',5,'CA',10,'CQ',20,'CD',30), (1,'SRT','2','CU','Bob','CT',5,'CA',10,'CQ',null,'CD',30); " &
             "insert into ictran (brancode,vochtype,vochno,tranno,itemcode,netamnt,invdisca,costamnt) values " &
             "(1,'CSL','1',1,'I1',200,10,120), (1,'CSL','1',2,'I2',50,null,0), (1,'SRT','2',1,'I1',200,10,-120)")
        Run("GenrGLLink", "1", "CSL", "1")
        Run("GenrGLLink", "1", "SRT", "2")
        Assert.Equal(
            "CSL|1|CU|S1|190.00|190.00|Sold Item: Widget||TO RECORD SALES ||0" & vbLf &
            "CSL|1|K1|P1|120.00|120.00|To Record COGS Item: Widget Vendor: Bob||TO RECORD SALES ||0" & vbLf &
            "CSL|2|CU|S2|50.00|50.00|Sold Item: Gadget||TO RECORD SALES ||0" & vbLf &
            "CSL|101|CU|CT|5.00|5.00|To Record Cartage Expenses||TO RECORD SALES ||0" & vbLf &
            "CSL|102|CA|CU|10.00|10.00|To Record Cash Collection||TO RECORD SALES ||0" & vbLf &
            "CSL|103|CQ|CU|20.00|20.00|To Record Cheque Collection||TO RECORD SALES ||0" & vbLf &
            "CSL|104|CD|CU|30.00|30.00|To Record Collection via Debit/Credit Card||TO RECORD SALES ||0" & vbLf &
            "SRT|1|P1|K1|120.00|120.00|To Record COGS Item: Widget Vendor: Bob||TO RECORD SALES RETURNS ||0" & vbLf &
            "SRT|1|S1|CU|190.00|190.00|Sold Returned Item: Widget||TO RECORD SALES RETURNS ||0" & vbLf &
            "SRT|101|CT|CU|5.00|5.00|To Record Cartage Expenses||TO RECORD SALES RETURNS ||0" & vbLf &
            "SRT|102|CU|CA|10.00|10.00|To Record Cash Collection||TO RECORD SALES RETURNS ||0" & vbLf &
            "SRT|104|CU|CD|30.00|30.00|To Record Collection via Debit/Credit Card||TO RECORD SALES RETURNS ||0",
            Links())
    End Sub

    <Fact>
    Public Sub ConsumptionReturnAndAdjustmentSumAbsoluteCostsPerAccount()
        ' Expected trace: DSP lines for I1 (-40) and I3 (60) share C1, so their absolute costs add
        ' to 100 on one K1/P1 row, while I2's 25 goes to K2/P2. RET posts 30 the other way, and
        ' ADJ adds 25 and 15 to 40.
        Exec("insert into glmast (brancode,vochtype,vochno,refno) values (1,'DSP','1','R1'), (1,'RET','2','R2'), (1,'ADJ','3','R3'); " &
             "insert into ictran (brancode,vochtype,vochno,tranno,itemcode,costamnt) values " &
             "(1,'DSP','1',1,'I1',-40), (1,'DSP','1',2,'I3',60), (1,'DSP','1',3,'I2',25), " &
             "(1,'RET','2',1,'I1',30), (1,'ADJ','3',1,'I1',-25), (1,'ADJ','3',2,'I3',-15)")
        Run("GenrGLLink", "1", "DSP", "1")
        Run("GenrGLLink", "1", "RET", "2")
        Run("GenrGLLink", "1", "ADJ", "3")
        Assert.Equal(
            "ADJ|1|K1|P1|40.00|40.00|TO RECORD ADJUSTMENT ||TO RECORD ADJUSTMENT |R3|0" & vbLf &
            "DSP|1|K1|P1|100.00|100.00|TO RECORD CONSUMPTION ||TO RECORD CONSUMPTION |R1|0" & vbLf &
            "DSP|1|K2|P2|25.00|25.00|TO RECORD CONSUMPTION ||TO RECORD CONSUMPTION |R1|0" & vbLf &
            "RET|1|P1|K1|30.00|30.00|TO RECORD CONSUMPTION ||TO RECORD CONSUMPTION |R2|0",
            Links())
    End Sub

    <Fact>
    Public Sub ImportPostsOneSidedItemLinesAndAccountsCredits()
        ' Expected trace: the item line with null trantype gives two one-sided tranno 1 rows: a
        ' 280 credit to V1 taken from amount and a 300 debit to P1 taken from netamnt. The ictran
        ' line typed ACCOUNTS gives none. Of the ictranaccts rows only the ACCOUNTS one posts, a
        ' 20 credit to DU.
        Exec("insert into glmast (brancode,vochtype,vochno,corrcode,prtyname) values (1,'IMP','1','V1','Acme'); " &
             "insert into ictran (brancode,vochtype,vochno,tranno,itemcode,trantype,netamnt,amount) values " &
             "(1,'IMP','1',1,'I1',null,300,280), (1,'IMP','1',2,'I2','ACCOUNTS',99,99); " &
             "insert into ictranaccts (brancode,vochtype,vochno,tranno,acctcode,trantype,amount) values " &
             "(1,'IMP','1',3,'DU','ACCOUNTS',20), (1,'IMP','1',4,'XX','OTHER',7)")
        Run("GenrGLLink", "1", "IMP", "1")
        Assert.Equal(
            "IMP|1||V1|0.00|280.00||Purchased Item: Widget Vendor: Acme|||0" & vbLf &
            "IMP|1|P1||300.00|0.00|Purchased Item: Widget Vendor: Acme||||0" & vbLf &
            "IMP|3||DU|0.00|20.00||Import Purchased Vendor: Acme|||0",
            Links())
    End Sub

    <Fact>
    Public Sub NotesTransfersAndPayrollVouchers()
        ' Notes post acctcode against corrcode, reversed for VDNT, with invno as refno. Each INT
        ' branch holds its own ictran line. HRADV rows of 100 and 50 merge into 150, and E1's
        ' netpays of 1000 and 200 merge into 1200, while E2's zero netpay gives no row.
        Exec("insert into glmast (brancode,vochtype,vochno,fmbrancode,tobrancode,acctcode,corrcode,amount,remarks,invno,prtyname,refno) values " &
             "(1,'VCNT','1',null,null,'CU','SR',70,'Credit','INV1',null,null), (1,'VDNT','2',null,null,'CU','PR',15,'Debit','INV2',null,null), " &
             "(1,'INT','3',1,2,null,'TR',null,null,null,'Main','R3'); " &
             "insert into ictran (brancode,vochtype,vochno,tranno,itemcode,netamnt) values (2,'INT','3',1,'I1',100), (1,'INT','3',1,'I2',80); " &
             "insert into HRTran (brancode,vochtype,vochno,empcode,corrcode,advamnt,loanamnt,netpay,remarks,bremarks,cheqno) values " &
             "(1,'HRADV','4','E1','BK',100,null,null,'Adv','Bank','CH1'), (1,'HRADV','4','E1','BK',50,null,null,'Adv','Bank','CH1'), " &
             "(1,'HRLOAN','5','E2','BK',null,500,null,'Loan','Bank','CH2'), " &
             "(1,'HRPRL','6','E1',null,null,null,1000,null,null,null), (1,'HRPRL','6','E1',null,null,null,200,null,null,null), " &
             "(1,'HRPRL','6','E2',null,null,null,0,null,null,null)")
        ' Each entry is branch, type and number. INT is run as INT_ADD on branch 2 and INT_LESS on
        ' branch 1, and both are expected under type INT, first as a purchase, then as a sale.
        For Each voucher As String() In {({"1", "VCNT", "1"}), ({"1", "VDNT", "2"}), ({"2", "INT_ADD", "3"}), ({"1", "INT_LESS", "3"}),
                                          ({"1", "HRADV", "4"}), ({"1", "HRLOAN", "5"}), ({"1", "HRPRL", "6"})}
            Run("GenrGLLink", voucher(0), voucher(1), voucher(2))
        Next
        Assert.Equal(
            "HRADV|1|E1|BK|150.00|150.00|Adv|Bank||CH1|0" & vbLf &
            "HRLOAN|1|E2|BK|500.00|500.00|Loan|Bank||CH2|0" & vbLf &
            "HRPRL|1|410024|E1|1200.00|1200.00|TO RECORD SALARY PAYABLE ||||0" & vbLf &
            "INT|1|P1|TR|100.00|100.00|Purchased Item: Widget Vendor: Main|||R3|0" & vbLf &
            "INT|1|TR|S2|80.00|80.00|Sold Item: Gadget Customer: Main|||R3|0" & vbLf &
            "VCNT|1|CU|SR|70.00|70.00|Credit|||INV1|0" & vbLf &
            "VDNT|1|PR|CU|15.00|15.00|Debit|||INV2|0",
            Links())
    End Sub

    <Fact>
    Public Sub RebuildingLeavesOneSetAndRemoveFlagsTheVoucher()
        Exec("insert into glmast (brancode,vochtype,vochno,fmbrancode,tobrancode,corrcode) values " &
             "(1,'PUR','1',null,null,'V1'), (1,'INT','3',1,2,'TR'); " &
             "insert into ictran (brancode,vochtype,vochno,tranno,itemcode,netamnt) values (1,'PUR','1',1,'I1',10), (2,'INT','3',1,'I1',100); " &
             "insert into gltran (brancode,vochtype,vochno,acctcode,amount,drcrsign) values (1,'PUR','1','P1',10,1)")
        ' Running each voucher twice must still leave a single set of link rows. With no prtyname,
        ' the INT remark ends in "Vendor: " with nothing after it.
        For i As Integer = 1 To 2
            Run("GenrGLLink", "1", "PUR", "1")
            Run("GenrGLLink", "2", "INT_ADD", "3")
        Next
        Assert.Equal("INT|1|P1|TR|100.00|100.00|Purchased Item: Widget Vendor: ||||0" & vbLf &
                     "PUR|1|P1|V1|10.00|10.00|Purchased Item: Widget||TO RECORD PURCHASES ||0", Links())

        ' A gltran row for the voucher is written again before removal. The last check expects a
        ' single gltran row, flagged 1.
        Exec("insert into gltran (brancode,vochtype,vochno,acctcode,amount,drcrsign) values (1,'PUR','1','P1',10,1)")
        Run("RemoveGLLink", "1", "PUR", "1")
        ' Removal keeps the link rows and sets iscancel only on the named voucher, so INT stays 0
        ' until its own removal.
        Assert.Equal("INT|0" & vbLf & "PUR|1", Rows("select vochtype,iscancel from gltranlink order by vochtype"))
        Run("RemoveGLLink", "2", "INT_ADD", "3")
        Assert.Equal("INT|1" & vbLf & "PUR|1", Rows("select vochtype,iscancel from gltranlink order by vochtype"))
        Assert.Equal("1", Rows("select iscancel from gltran"))
    End Sub
End Class
