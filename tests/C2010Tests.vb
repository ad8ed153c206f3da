''' <summary>Expense items, by account and by cost center.</summary>
Public Class C2010Tests
    Inherits Fixture

    ''' <summary>
    ''' Seeds five ODIM rows with only dimension 1 flagged 'Y', three cost centers in dimension 1,
    ''' three accounts and settings record C2 with U_DimCode '1'; Host.Menu comes after the inserts,
    ''' and the caption, visibility and DimCode checks below depend on these rows.
    ''' </summary>
    Public Sub New()
        Sql("insert into ODIM values (1,'部门','Y'),(2,'项目','N'),(3,'维度3','N'),(4,'维度4','N'),(5,'维度5','N')")
        Sql("insert into OOCR values ('CC01','一车间',1),('CC02','二车间',1),('CC03','三车间',1)")
        Sql("insert into OACT (AcctCode,AcctName) values ('6601','销售费用'),('6602','管理费用'),('6603','财务费用')")
        Sql("insert into `@C2060` (Code,U_DistMtd,U_DimCode) values ('C2','1','1')")
        Host.Menu("C2010")
    End Sub

    ''' <summary>A new item by cost center with CC01 (accounts 6601, 6602; deduction K1) and CC02 (6603, from the list).</summary>
    Private Sub AddByCostCenter()
        ' The steps run in a fixed order: DstByCC before Fld3, and each Mtx_30 center chosen
        ' before its lines are entered, so CC01 ends with 6601, 6602 and deduction K1, and CC02
        ' with 6603 only.
        Host.SetItem("C2010", "Code", "E02")
        Host.Press("C2010", "DstByCC")
        Host.Press("C2010", "Fld3")
        Host.Choose("C2010", "Mtx_30", "OcrCode", 1, "CC01")
        Host.Cell("C2010", "Mtx_40", "AcctCode", 1, "6601")
        Host.Cell("C2010", "Mtx_40", "AcctCode", 2, "6602")
        Host.Press("C2010", "SFld_20")
        Host.Cell("C2010", "Mtx_50", "Code", 1, "K1")
        Host.Choose("C2010", "Mtx_30", "OcrCode", 2, "CC02")
        ' SFld_10 is pressed again before the CC02 account because SFld_20 was the last one
        ' pressed for the CC01 deduction.
        Host.Press("C2010", "SFld_10")
        Host.Choose("C2010", "Mtx_40", "AcctCode", 1, "6603")
        ' One save stores the lines of both centers; CostCenterDetailsAreStoredAndShownPerCenter
        ' reads them back from `@C2012` and `@C2011`.
        Host.Press("C2010", "1")
    End Sub

    <Fact>
    Public Sub OpenCaptionsAndShowsDimensionColumnsPerOdim()
        For Each lsMatrix In {"Mtx_20", "Mtx_40"}
            Dim loCols = Matrix("C2010", lsMatrix).Columns
            ' Both Mtx_20 and Mtx_40 must carry the same dimension-1 columns, whose captions are
            ' built from the ODIM name: 部门 gives 部门ID, 部门 and 启用部门.
            Assert.Equal({"部门ID", "部门", "启用部门"}, {loCols.Item("OcrCode1"), loCols.Item("OcrName1"), loCols.Item("TrOcr1")}.Select(Function(c) c.TitleObject.Caption))
            Assert.True(loCols.Item("OcrCode1").Visible And loCols.Item("TrOcr1").Visible)
            Assert.Equal("项目ID", loCols.Item("OcrCode2").TitleObject.Caption)
            ' Dimension 2, flagged 'N', still gets its caption 项目ID, but all three of its columns
            ' stay hidden; dimensions 3 to 5 are not checked.
            Assert.False(loCols.Item("OcrCode2").Visible Or loCols.Item("OcrName2").Visible Or loCols.Item("TrOcr2").Visible)
        Next
    End Sub

    <Fact>
    Public Sub AddedItemIsFoundWithItsLines()
        Host.SetItem("C2010", "Code", "E01")
        Host.SetItem("C2010", "Name", "直接人工")
        Host.SetItem("C2010", "Status", "1")
        Host.SetItem("C2010", "WipAcct", "5001")
        Host.Choose("C2010", "Mtx_20", "AcctCode", 1, "6601")
        Host.Cell("C2010", "Mtx_20", "AcctCode", 2, "6602")
        Host.Press("C2010", "Fld2")
        Host.Cell("C2010", "Mtx_10", "Code", 1, "D1")
        Host.Press("C2010", "1")
        ' After Add the form must be back in OK mode; menu 1282 and Find then reload E01, so the
        ' values checked below come from storage rather than from what was typed.
        Assert.Equal(boUIExt.BoFormMode.fm_OK_MODE, App.Forms.Item("C2010").Mode)
        Host.Menu("1282")
        Host.Find("C2010", "Code", "E01")
        Assert.Equal("5001", Value("C2010", "WipAcct"))
        ' Each matrix ends with one empty row, so two saved accounts read back as three cells and
        ' one deduction as two; AcctName is filled from OACT, so 6601 shows 销售费用.
        Assert.Equal({"6601", "6602", ""}, Cells("C2010", "Mtx_20", "AcctCode"))
        Assert.Equal("销售费用", Cells("C2010", "Mtx_20", "AcctName")(0))
        Assert.Equal({"D1", ""}, Cells("C2010", "Mtx_10", "Code"))
    End Sub

    <Fact>
    Public Sub DstByCCSwitchesTabsAndDimCodeDefault()
        ' Pressing DstByCC enables only Fld3 and sets DimCode to '1', matching U_DimCode in the
        ' seeded `@C2060` record; a second press restores Fld1 and Fld2 and clears DimCode.
        Dim lbEnabled = Function(psItem As String) App.Forms.Item("C2010").Items(psItem).Enabled
        Host.Press("C2010", "DstByCC")
        Assert.Equal({False, False, True}, {lbEnabled("Fld1"), lbEnabled("Fld2"), lbEnabled("Fld3")})
        Assert.Equal("1", Value("C2010", "DimCode"))
        Host.Press("C2010", "DstByCC")
        Assert.Equal({True, True, False}, {lbEnabled("Fld1"), lbEnabled("Fld2"), lbEnabled("Fld3")})
        Assert.Equal("", Value("C2010", "DimCode"))
        ' E09 is inserted straight into the table, so Find alone, without pressing the checkbox,
        ' must give the same tab state; menu 1282 must then restore the default tabs.
        Sql("insert into `@C2010` (Code,U_DstByCC,U_DimCode) values ('E09','Y','1')")
        Host.Find("C2010", "Code", "E09")
        Assert.Equal({False, False, True}, {lbEnabled("Fld1"), lbEnabled("Fld2"), lbEnabled("Fld3")})
        Host.Menu("1282")
        Assert.Equal({True, True, False}, {lbEnabled("Fld1"), lbEnabled("Fld2"), lbEnabled("Fld3")})
    End Sub

    <Fact>
    Public Sub CostCenterDetailsAreStoredAndShownPerCenter()
        AddByCostCenter()
        ' Lines of all centers are stored flat in `@C2012` with their U_OcrCode, in entry order by
        ' LineId; only CC01 got a deduction, so `@C2011` has a single row.
        Assert.Equal({"CC01|6601", "CC01|6602", "CC02|6603"}, Rows("select U_OcrCode,U_AcctCode from `@C2012` where Code='E02' order by LineId"))
        Assert.Equal({"CC01|K1"}, Rows("select U_OcrCode,U_Code from `@C2011` where Code='E02'"))
        Host.Menu("1282")
        Host.Find("C2010", "Code", "E02")
        Host.Press("C2010", "Fld3")
        ' Clicking an Mtx_30 row filters Mtx_40 and Mtx_50 to that center: row 1 shows 6601, 6602
        ' and K1 with its stored LineId 1, while row 2 shows only 6603 and no deduction.
        Host.Click("C2010", "Mtx_30", "OcrCode", 1)
        Assert.Equal({"6601", "6602", ""}, Cells("C2010", "Mtx_40", "AcctCode"))
        Assert.Equal({"K1", ""}, Cells("C2010", "Mtx_50", "Code"))
        Assert.Equal({"1", ""}, Cells("C2010", "Mtx_50", "LineId"))
        Host.Click("C2010", "Mtx_30", "OcrCode", 2)
        Assert.Equal({"6603", ""}, Cells("C2010", "Mtx_40", "AcctCode"))
        Assert.Equal({""}, Cells("C2010", "Mtx_50", "Code"))
    End Sub

    <Fact>
    Public Sub CenterAlreadyInAnotherRowIsRefused()
        AddByCostCenter()
        ' Choosing CC01 in a third row is refused with a status-bar message and the row stays
        ' empty, so a center appears at most once in Mtx_30.
        Host.Choose("C2010", "Mtx_30", "OcrCode", 3, "CC01")
        Assert.Equal("已存在成本中心！", App.StatusBar.Last())
        Assert.Equal({"CC01", "CC02", ""}, Cells("C2010", "Mtx_30", "OcrCode"))
    End Sub

    <Fact>
    Public Sub DeletingOrReplacingACenterDropsItsDetails()
        AddByCostCenter()
        ' Deleting the CC01 row and saving removes its `@C2012` and `@C2011` lines and leaves only
        ' CC02 in `@C2013`; the click on row 1 first makes the remaining CC02 row active.
        Host.DeleteRow("C2010", "Mtx_30", 1)
        Host.Click("C2010", "Mtx_30", "OcrCode", 1)
        Host.Press("C2010", "1")
        Assert.Equal({"CC02|6603"}, Rows("select U_OcrCode,U_AcctCode from `@C2012` where Code='E02'"))
        Assert.Empty(Rows("select * from `@C2011` where Code='E02'"))
        Assert.Equal({"CC02"}, Rows("select U_OcrCode from `@C2013` where Code='E02'"))
        ' Row 1 now holds CC02; replacing it with CC01 empties Mtx_40, so 6603 does not carry over
        ' to the new center, and after saving no `@C2012` line is left for E02.
        Host.Choose("C2010", "Mtx_30", "OcrCode", 2, "CC03")
        Host.Choose("C2010", "Mtx_30", "OcrCode", 1, "CC01")
        Assert.Equal({""}, Cells("C2010", "Mtx_40", "AcctCode"))
        Host.Click("C2010", "Mtx_30", "OcrCode", 2)
        Host.Press("C2010", "1")
        Assert.Empty(Rows("select * from `@C2012` where Code='E02'"))
    End Sub

    <Fact>
    Public Sub UpdateSelectsTheActiveCenterRowAgain()
        AddByCostCenter()
        ' Adds 6601 as the second CC02 line; after Update, row 2 must be selected again and the
        ' new line must be stored after 6603.
        Host.Click("C2010", "Mtx_30", "OcrCode", 2)
        Host.Cell("C2010", "Mtx_40", "AcctCode", 2, "6601")
        Host.Press("C2010", "1")
        Assert.Equal(2, Matrix("C2010", "Mtx_30").GetNextSelectedRow(0, boUIExt.BoOrderType.ot_RowOrder))
        Assert.Equal({"CC02|6603", "CC02|6601"}, Rows("select U_OcrCode,U_AcctCode from `@C2012` where Code='E02' and U_OcrCode='CC02' order by LineId"))
    End Sub
End Class
