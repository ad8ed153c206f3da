''' <summary>The opening costs document, its refresh, expenses, posting, confirm, init and show.</summary>
Public Class C2120Tests
    Inherits Fixture

    ''' <summary>
    ''' Receipts 1 and 3 fall in OFPR period 1, but only receipt 1 is flagged, while receipt 2 is
    ''' dated outside the period; the delivery, goods receipt and goods issues are flagged with
    ''' types 2, 3, 3 and 4; order 7 has status R and order 8 status C; E03 has status 2.
    ''' </summary>
    Public Sub New()
        Sql("insert into OFPR values (1,'2026-01-01','2026-01-31','N')")
        Sql("insert into OACT (AcctCode,AcctName) values ('1901','期初'),('1403','库存商品'),('5001','生产成本')")
        Sql("insert into OITB (ItmsGrpCod,ItmsGrpNam,BalInvntAc) values (100,'原料','1403')")
        Sql("insert into OITM (ItemCode,ItemName,ItmsGrpCod,GLMethod) values ('A1','物料A',100,'C')")
        Sql("insert into OWHS (WhsCode,WhsName) values ('01','总仓')")
        Sql("insert into OITW (ItemCode,WhsCode) values ('A1','01')")
        Sql("insert into OPDN (DocEntry,DocNum,DocDate,U_C2_Init,U_C2_InitType) values (1,1,'2026-01-05','Y','1'),(2,2,'2026-02-05','Y','1'),(3,3,'2026-01-05','N','1')")
        Sql("insert into PDN1 (DocEntry,LineNum,ItemCode,WhsCode,Quantity,LineTotal,AcctCode) values (1,0,'A1','01',3,100,'2202'),(2,0,'A1','01',1,7,'2202'),(3,0,'A1','01',1,9,'2202')")
        Sql("insert into ODLN (DocEntry,DocNum,DocDate,U_C2_Init,U_C2_InitType) values (1,1,'2026-01-06','Y','2')")
        Sql("insert into DLN1 (DocEntry,LineNum,ItemCode,WhsCode,Quantity,LineTotal,U_B2_CostTtl,CogsAcct) values (1,0,'A1','01',1,99,30,'6401')")
        Sql("insert into OIGN (DocEntry,DocNum,DocDate,U_C2_Init,U_C2_InitType) values (1,1,'2026-01-07','Y','3')")
        Sql("insert into IGN1 (DocEntry,LineNum,ItemCode,WhsCode,Quantity,LineTotal) values (1,0,'A1','01',2,40)")
        Sql("insert into OIGE (DocEntry,DocNum,DocDate,U_C2_Init,U_C2_InitType) values (1,1,'2026-01-08','Y','3'),(2,2,'2026-01-09','Y','4')")
        Sql("insert into IGE1 (DocEntry,LineNum,ItemCode,WhsCode,Quantity,LineTotal,U_B2_CostTtl,BaseType,BaseEntry,BaseDocNum,AcctCode) values " &
            "(1,0,'A1','01',5,50,null,-1,null,null,'6602'),(2,0,'A1','01',4,0,80,202,7,7,'5001'),(2,1,'A1','01',1,0,20,202,7,7,'5001')")
        Sql("insert into OWOR (DocEntry,DocNum,ItemCode,PlannedQty,DueDate,Status,U_C2_Init) values (7,7,'A1',10,'2026-01-20','R','Y'),(8,8,'A1',1,'2026-01-20','C','Y')")
        Sql("insert into `@C2010` (Code,Name,U_Status,U_WipAcct) values ('E01','人工','1','5001'),('E02','制造费用','1','5001'),('E03','停用','2','5001')")
        Sql("insert into `@C2060` (Code,U_IntPrd,U_IntName,U_bginAcct,U_bginAcN) values ('C2',1,'2026-01','1901','期初')")
    End Sub

    ''' <summary>Opens C2120, refreshes (answered 是) and selects the order's expenses.</summary>
    Private Sub OpenAndRefresh()
        ' Refresh (27) asks for confirmation, so answer 1 is queued before the press; the order
        ' row is clicked before SFld_20 so that the expense lines shown belong to that order.
        Host.Menu("C2120")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "27")
        Host.Press("C2120", "Fld_40")
        Host.Click("C2120", "Mtx_40", "WoNum", 1)
        Host.Press("C2120", "SFld_20")
    End Sub

    <Fact>
    Public Sub OpenIsRefusedWithoutOpeningPeriod()
        Sql("update `@C2060` set U_IntPrd=null")
        ' Without U_IntPrd in `@C2060`, the menu returns no form and leaves only a status-bar
        ' message.
        Assert.Null(Host.Menu("C2120"))
        Assert.Equal("期初期间没有设置！", App.StatusBar.Last())
    End Sub

    <Fact>
    Public Sub FirstOpenAddsTheDocumentAndLaterOpensLoadIt()
        Host.Menu("C2120")
        ' The first open adds exactly one `@C2120` document with status O, period and name copied
        ' from `@C2060`, and U_DocDate set to the end date of OFPR period 1; PrdStat shows that
        ' period's 'N' flag.
        Assert.Equal({"1|1|O|1|2026-01|2026-01-31"}, Rows("select DocEntry,DocNum,Status,U_IntPrd,U_IntName,date_format(U_DocDate,'%Y-%m-%d') from `@C2120`"))
        Assert.Equal("N", Value("C2120", "PrdStat"))
        Host.Close("C2120")
        Sql("update `@C2120` set U_UpType='9'")
        ' Reopening must load the stored document, showing the U_UpType written directly to the
        ' table, without adding a second row.
        Host.Menu("C2120")
        Assert.Equal({"1"}, Rows("select count(*) from `@C2120`"))
        Assert.Equal("9", Value("C2120", "UpType"))
    End Sub

    <Fact>
    Public Sub RefreshLoadsEachKindOfOpeningLineAndSaves()
        OpenAndRefresh()
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, App.Forms.Item("C2120").Mode)
        ' Mtx_10 holds receipt 1 only: 100 on account 2202, against opening account 1901. Mtx_20
        ' takes U_B2_CostTtl 30 rather than LineTotal 99. Mtx_30 shows the type-3 receipt as +40
        ' and the type-3 issue as -50 with quantity -5, both on the item group's account 1403.
        Assert.Equal({"100"}, Amounts("C2120", "Mtx_10", "LineTtl"))
        Assert.Equal({"1901|2202"}, {Cells("C2120", "Mtx_10", "InvAcct")(0) & "|" & Cells("C2120", "Mtx_10", "AcctCode")(0)})
        Assert.Equal({"30"}, Amounts("C2120", "Mtx_20", "LineTtl"))
        Assert.Equal({"40", "-50"}, Amounts("C2120", "Mtx_30", "LineTtl"))
        Assert.Equal({"1403", "1403"}, Cells("C2120", "Mtx_30", "InvAcct"))
        Assert.Equal("-5", Amounts("C2120", "Mtx_30", "Qty")(1))
        ' Only order 7 appears, and its ClTotal 100 is the sum of the two type-4 issue lines based
        ' on it (80 + 20); Mtx_60 lists only E01 and E02, leaving out E03 with status 2.
        Assert.Equal({"7"}, Cells("C2120", "Mtx_40", "WoEntry"))
        Assert.Equal({"100"}, Amounts("C2120", "Mtx_40", "ClTotal"))
        Assert.Equal({"E01", "E02"}, Cells("C2120", "Mtx_60", "ItemCode"))
        Host.Press("C2120", "1")
        ' Saving writes the loaded lines into six child tables, and the expected counts follow the
        ' lines traced above.
        Assert.Equal({"1", "1", "2", "2", "1", "2"}, {"@C2121", "@C2122", "@C2123", "@C2124", "@C2125", "@C2126"}.Select(Function(t) Rows("select count(*) from `" & t & "`")(0)))
    End Sub

    <Fact>
    Public Sub RefreshWithNoFlaggedOrderLoadsTheOtherLines()
        ' With no flagged order, refresh still loads the other opening lines and leaves Mtx_40
        ' empty.
        Sql("update OWOR set U_C2_Init='N'")
        Host.Menu("C2120")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "27")
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, App.Forms.Item("C2120").Mode)
        Assert.Equal({"100"}, Amounts("C2120", "Mtx_10", "LineTtl"))
        Assert.Empty(Cells("C2120", "Mtx_40", "WoEntry"))
    End Sub

    <Fact>
    Public Sub OrderRowShowsItsIssuesAndExpenses()
        OpenAndRefresh()
        ' The two issue lines of order 7 have no fixed order in Mtx_50, so values are sorted
        ' before comparing; their Offset values are 0 and 1.
        Assert.Equal({"20", "80"}, Amounts("C2120", "Mtx_50", "LineTtl").OrderBy(Function(a) a))
        Assert.Equal({"0", "1"}, Cells("C2120", "Mtx_50", "Offset").OrderBy(Function(a) a))
        Assert.Equal({"人工", "制造费用"}, Cells("C2120", "Mtx_60", "ItemName"))
    End Sub

    <Fact>
    Public Sub ExpenseAmountsMoveTotalsAndSurviveRefresh()
        OpenAndRefresh()
        ' Entering 30 and 25 gives YSTotal 55 and Total 155, which is ClTotal 100 plus 55; E01's
        ' account, changed to 1403, is saved, while E02 keeps 1901 from U_bginAcct.
        Host.Cell("C2120", "Mtx_60", "LineTtl", 1, "30")
        Host.Cell("C2120", "Mtx_60", "LineTtl", 2, "25")
        Assert.Equal({"55"}, Amounts("C2120", "Mtx_40", "YSTotal"))
        Assert.Equal({"155"}, Amounts("C2120", "Mtx_40", "Total"))
        Host.Choose("C2120", "Mtx_60", "InvAcct", 1, "1403")
        Host.Press("C2120", "1")
        Assert.Equal({"E01|1403|30", "E02|1901|25"}, Rows("select U_ItemCode,U_InvAcct,cast(U_LineTtl as int) from `@C2126` order by LineId"))
        ' Once E02 has status 2, a new refresh keeps E01's saved amount and account but drops E02,
        ' so Total falls to 100 + 30 = 130.
        Sql("update `@C2010` set U_Status='2' where Code='E02'")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "27")
        Host.Click("C2120", "Mtx_40", "WoNum", 1)
        Assert.Equal({"30"}, Amounts("C2120", "Mtx_60", "LineTtl"))
        Assert.Equal({"1403"}, Cells("C2120", "Mtx_60", "InvAcct"))
        Assert.Equal({"130"}, Amounts("C2120", "Mtx_40", "Total"))
    End Sub

    <Fact>
    Public Sub PostAndReverseSetStatusAndUpType()
        ' Button 25 acts only on answer 1: the first press posts (C, UpType 2), answer 2 changes
        ' nothing, and a second answer 1 reverses (O, UpType 3).
        Host.Menu("C2120")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "25")
        Assert.Equal({"C|2"}, Rows("select Status,U_UpType from `@C2120`"))
        App.Answers.Enqueue(2)
        Host.Press("C2120", "25")
        Assert.Equal({"C|2"}, Rows("select Status,U_UpType from `@C2120`"))
        App.Answers.Enqueue(1)
        Host.Press("C2120", "25")
        Assert.Equal({"O|3"}, Rows("select Status,U_UpType from `@C2120`"))
        ' The check constraint makes the next posting fail in the database; the form must still
        ' show O, and the stored row must stay O|3.
        Sql("alter table `@C2120` add constraint NoPost check (Status<>'C')")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "25")
        Sql("alter table `@C2120` drop constraint NoPost")
        Assert.Equal("O", Value("C2120", "DocStatus"))
        Assert.Equal({"O|3"}, Rows("select Status,U_UpType from `@C2120`"))
    End Sub

    <Fact>
    Public Sub ConfirmSavesUpType4Or5()
        Host.Menu("C2120")
        ' Confirm asks nothing; each press flips U_Confirm and writes UpType 4 when it becomes Y
        ' and 5 when it becomes N.
        Host.Press("C2120", "Confirm")
        Assert.Equal({"Y|4"}, Rows("select U_Confirm,U_UpType from `@C2120`"))
        Host.Press("C2120", "Confirm")
        Assert.Equal({"N|5"}, Rows("select U_Confirm,U_UpType from `@C2120`"))
    End Sub

    <Fact>
    Public Sub ShowOpensThePeriodView()
        Host.Menu("C2120")
        ' Button 28 opens C2123 with its Period parameter equal to the document's U_IntPrd of 1.
        Host.Press("C2120", "28")
        Assert.Equal("1", App.Forms.Item("C2123").Params.Item("Period").Value)
    End Sub
End Class
