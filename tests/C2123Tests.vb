''' <summary>The init procedure and the period view of its document.</summary>
Public Class C2123Tests
    Inherits Fixture

    Public Sub New()
        Sql("insert into OFPR values (1,'2026-01-01','2026-01-31','N')")
        Sql("insert into OACT (AcctCode,AcctName,LocManTran) values ('1901','期初','N'),('1403','库存商品','N'),('1122','应收账款','Y'),('6001','收入','N')")
        Sql("insert into `@C2060` (Code,U_IntPrd,U_bginAcct) values ('C2',1,'1901')")
    End Sub

    ''' <summary>The opening document with adjustments: a receipt of 100 and a negated issue of 30 on the same accounts.</summary>
    Private Sub OpeningDocument(ByVal psStatus As String)
        ' The header status comes in as parameter @p0. This lets one helper build either an open
        ' ('O') or a posted ('C') opening document.
        Sql("insert into `@C2120` (DocEntry,DocNum,Status,U_IntPrd,U_DocDate) values (1,1,@p0,1,'2026-01-31')", psStatus)
        Sql("insert into `@C2123` (DocEntry,LineId,U_BsType,U_BsEntry,U_BsNum,U_InvAcct,U_AcctCode,U_LineTtl,U_DocDate) values " &
            "(1,1,'59',5,5,'1403','1901',100,'2026-01-07'),(1,2,'60',6,6,'1403','1901',-30,'2026-01-08')")
    End Sub

    <Fact>
    Public Sub InitBuildsThePeriodDocumentFromTheOpeningLinesAndKeepsOtherLines()
        OpeningDocument("O")
        ' A line already stored under another object code in the opening document. The init must
        ' keep it; its card code V1 is looked for in the view at the end.
        Sql("insert into `@C2121` (DocEntry,LineId,U_BsType,U_BsEntry,U_InvAcct,U_AcctCode,U_LineTtl,U_CardCode) values (1,1,'20',3,'1901','2202',10,'V1')")
        Host.Menu("C2120")
        ' An answer of 1 is queued before each press of 24, so the init has a reply ready to read.
        App.Answers.Enqueue(1)
        Host.Press("C2120", "24")
        Assert.Equal("初始化数据成功！", App.StatusBar.Last())
        Assert.False(App.Forms.Exists(Function(f) f.UniqueID = "C2051"))
        Assert.Equal({"1|1|1|O"}, Rows("select DocEntry,DocNum,Period,Status from `@B2060`"))
        ' Each object gets a type-1 title row with no status or date, followed by a type-2 row
        ' dated from the @C2120 header (2026-01-31), not from the line dates of the 7th and 8th.
        Assert.Equal({"1|1|@C2121||", "2|1|@C2121|O|2026-01-31", "1|3|@C2123||", "2|3|@C2123|O|2026-01-31"},
                     Rows("select U_LineType,U_VisOrd,U_Object,ifnull(U_LineSts,''),ifnull(date_format(U_DocDate,'%Y-%m-%d'),'') from `@B2061` order by LineId"))
        ' Both opening lines post to the same pair of accounts, so they sum into one pair. For
        ' example, 100 + (-30) = 70 is the debit on 1403 and the credit on 1901.
        Assert.Equal({"1403|库存商品|70|0", "1901|期初|0|70"}, Rows("select U_AcctCode,U_AcctName,cast(U_Debit as int),cast(U_Credit as int) from `@B2062` where U_Code='@C2123' order by LineId"))
        ' Each source line gets its own link row, keeping type 59 with entry 5 and type 60 with
        ' entry 6.
        Assert.Equal({"59|5", "60|6"}, Rows("select U_TrsType,U_BsEntry from `@B2065` where U_Code='@C2123' order by LineId"))
        Sql("update `@B2060` set Status='C'")
        Sql("insert into `@B2061` (DocEntry,LineId,U_LineType,U_VisOrd,U_Object,U_Code,U_LineSts) values (1,5,'2',9,'13','13','C')")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "24")
        ' The header is neither recreated nor reopened: there is still one row, DocEntry 1, with
        ' status C.
        Assert.Equal({"1|1|1|C"}, Rows("select DocEntry,DocNum,Period,Status from `@B2060`"))
        Assert.Equal({"5|13", "6|@C2121", "7|@C2121", "8|@C2123", "9|@C2123"}, Rows("select LineId,U_Code from `@B2061` order by LineId"))
        Host.Press("C2120", "28")
        ' V1 comes from the @C2121 line inserted at the start, which shows that init left it in
        ' place.
        Assert.Equal({"V1"}, Cells("C2123", "Mtx_70", "U_CardCode"))
    End Sub

    <Fact>
    Public Sub InitOnAPostedDocumentIsRefusedAndChangesNothing()
        Sql("insert into `@B2060` values (9,9,1,'O')")
        OpeningDocument("C")
        Host.Menu("C2120")
        App.Answers.Enqueue(1)
        Host.Press("C2120", "24")
        Assert.Equal("期初单据已过账有错误！", App.MessageBoxes.Last())
        Assert.Equal({"9"}, Rows("select DocEntry from `@B2060`"))
        Assert.Empty(Rows("select * from `@B2061`"))
    End Sub

    ''' <summary>The period document: group 1 with types @C2121 and @C2123, group 2 with the invoices (13).</summary>
    Private Sub PeriodDocument()
        ' Type-1 rows are group titles carrying a name. The type-2 rows under them are the
        ' selectable lines, linked to their title by U_VisOrd.
        Sql("insert into `@B2060` values (4,4,1,'O')")
        Sql("insert into `@B2061` (DocEntry,LineId,U_LineType,U_VisOrd,U_Name,U_Object,U_Code,U_Memo,U_LineSts,U_DocDate) values " &
            "(4,1,'1',1,'期初','X1','X1',null,null,null),(4,2,'2',1,null,'X1','@C2121','收货','O','2026-01-30'),(4,3,'2',1,null,'X1','@C2123','调整','C','2026-01-31')," &
            "(4,4,'1',2,'发票','13','13',null,null,null),(4,5,'2',2,null,'13','13','发票','O','2026-01-31')")
        Sql("insert into `@B2062` (DocEntry,LineId,U_Code,U_AcctCode,U_Debit,U_Credit) values (4,1,'@C2121','1403',100,0),(4,2,'@C2121','1901',0,100),(4,3,'@C2123','1403',5,0)")
        Sql("insert into `@B2065` (DocEntry,LineId,U_Code,U_TrsType,U_BsEntry) values (4,1,'@C2121','20',3),(4,2,'@C2123','59',5)")
        Sql("insert into OINV (DocEntry,DocNum,CardCode,DocDate,TransId) values (1,1,'C1','2026-01-15',10),(2,2,'C1','2026-02-15',11)")
        Sql("insert into JDT1 values (10,'1122','C1',113,0,'D'),(10,'6001','C1',0,100,'C'),(10,'6001','C1',0,13,'C'),(11,'1122','C1',50,0,'D')")
        Sql("insert into OPDN (DocEntry,DocNum,DocDate) values (1,1,'2026-01-05')")
        Sql("insert into PDN1 (DocEntry,LineNum,ItemCode) values (1,0,'B1'),(1,1,'A1')")
        Sql("insert into OIGE (DocEntry,DocNum,DocDate) values (1,1,'2026-02-05')")
        Sql("insert into IGE1 (DocEntry,LineNum,ItemCode) values (1,0,'C1')")
        Sql("insert into OITM (ItemCode,ItemName) values ('A1','物料A'),('B1','物料B'),('C1','物料C')")
    End Sub

    Private Sub OpenView()
        Host.Menu("C2120")
        Host.Press("C2120", "28")
    End Sub

    <Fact>
    Public Sub OpenGroupsTypesAndLoadsTheFirstTypeAndThePeriodsItems()
        PeriodDocument()
        OpenView()
        Dim loGrid As boUIExt.Grid = App.Forms.Item("C2123").Items("SMtx_10").Specific
        ' Grid rows 0 to 4 read title, leaf, leaf, title, leaf, following the two U_VisOrd groups.
        Assert.Equal({False, True, True, False, True}, Enumerable.Range(0, 5).Select(Function(r) loGrid.Rows.IsLeaf(r)))
        Assert.Equal({"@C2121", "@C2123", "13"}, Enumerable.Range(0, 3).Select(Function(r) loGrid.DataTable.GetValue("U_Code", r).ToString()))
        ' U_Index holds each leaf's grid row. The leaves sit at rows 1, 2 and 4 because rows 0 and
        ' 3 are titles.
        Assert.Equal({"1", "2", "4"}, Enumerable.Range(0, 3).Select(Function(r) loGrid.DataTable.GetValue("U_Index", r).ToString()))
        ' Line status O is shown as 未过账 and C as 已过账.
        Assert.Equal({"未过账", "已过账"}, Enumerable.Range(0, 2).Select(Function(r) loGrid.DataTable.GetValue("U_LineSts", r).ToString()))
        ' Opening the view selects the first leaf, @C2121, and loads its @B2062 lines: 1403 debit
        ' 100 and 1901 debit 0.
        Assert.Equal({"1403", "1901"}, Cells("C2123", "Mtx_20", "AcctCode"))
        Assert.Equal({"100", "0"}, Amounts("C2123", "Mtx_20", "Debit"))
        Assert.Equal({"1"}, Cells("C2123", "Mtx_70", "U_JsLine"))
        Assert.Equal({"1|A1|物料A", "2|B1|物料B"}, Enumerable.Range(1, 2).Select(Function(r) String.Join("|", {"LineId", "ItemCode", "ItemName"}.Select(Function(c) Matrix("C2123", "Mtx_10").GetValue(c, r)))))
    End Sub

    <Fact>
    Public Sub RowHeaderLoadsInvoicesOfThePeriodAndTitleClearsLines()
        PeriodDocument()
        OpenView()
        ' Grid row 4 is the invoice leaf. Only invoice 1 is dated in January. Its journal lines
        ' for 6001 are summed, 100 + 13 = 113, to balance the 113 debit on 1122.
        Host.Click("C2123", "SMtx_10", "RowsHeader", 4)
        Assert.Equal({"1122|113|0", "6001|0|113"}, Enumerable.Range(1, 2).Select(Function(r) String.Join("|", Cells("C2123", "Mtx_20", "AcctCode")(r - 1), Amounts("C2123", "Mtx_20", "Debit")(r - 1), Amounts("C2123", "Mtx_20", "Credit")(r - 1))))
        Assert.Equal({"C1", ""}, Cells("C2123", "Mtx_20", "CardCode"))
        Assert.Equal({"13|1"}, {Cells("C2123", "Mtx_70", "U_TrsType")(0) & "|" & Cells("C2123", "Mtx_70", "U_BsEntry")(0)})
        Assert.Equal(1, Matrix("C2123", "Mtx_70").VisualRowCount)
        Host.Click("C2123", "SMtx_10", "RowsHeader", 2)
        Assert.Equal({"1403"}, Cells("C2123", "Mtx_20", "AcctCode"))
        ' Row 3 is a title, so both matrices are cleared rather than loaded.
        Host.Click("C2123", "SMtx_10", "RowsHeader", 3)
        Assert.Empty(Cells("C2123", "Mtx_20", "AcctCode"))
        Assert.Empty(Cells("C2123", "Mtx_70", "U_TrsType"))
        ' A click on a negative row returns False.
        Assert.False(Host.Click("C2123", "SMtx_10", "RowsHeader", -1))
    End Sub

    <Fact>
    Public Sub DoubleClicksOpenItemAndDocumentFormsAndCloseButtonCloses()
        PeriodDocument()
        OpenView()
        Host.Press("C2123", "Fld_20")
        Host.DoubleClick("C2123", "Mtx_10", "LineId", 2)
        ' Row 2 of the item matrix is B1. Its code, name and the document's period are passed to
        ' C2052.
        Assert.Equal({"B1", "物料B", "1"}, {"ItemCode", "ItemName", "Period"}.Select(Function(p) App.Forms.Item("C2052").Params.Item(p).Value))
        Host.Close("C2052")
        Host.Press("C2123", "Fld_10")
        Host.Press("C2123", "SFld_20")
        Host.DoubleClick("C2123", "Mtx_70", "LineId", 1)
        ' The link row passes JeLine 1, the view's DocEntry 4, and the @B2065 entry 3 and type 20
        ' of the @C2121 link.
        Assert.Equal({"1", "4", "3", "20"}, {"JeLine", "DocEntry", "Doc", "DocType"}.Select(Function(p) CStr(App.Forms.Item("B2063").Params.Item(p).Value)))
        Host.Close("B2063")
        Host.Press("C2123", "120000003")
        Assert.False(App.Forms.Exists(Function(f) f.UniqueID = "C2123"))
    End Sub
End Class
