''' <summary>The start, the setup check and its details; the check rules they rest on.</summary>
Public Class C2121Tests
    Inherits Fixture

    <Fact>
    Public Sub StartAddsTheModuleMenus()
        ' The menu keys are compared as an ordered array, so adding, removing or reordering a
        ' module menu at start breaks this assertion before the C2121 form is opened through its
        ' menu.
        Assert.Equal({"C2010", "C2020", "C2060", "C2070", "C2080", "C2090", "C2120", "C2121"}, App.Menus.Keys.ToArray())
        Assert.NotNull(Host.Menu("C2121"))
    End Sub

    <Fact>
    Public Sub CheckListsAccountsAndOneSummaryRowPerCheck()
        Sql("insert into OACT values ('1405','原材料','N','1'),('5001','生产成本','N','2'),('5101','制造费用','N','3'),('5102','折旧','N','3'),('6601','销售费用','N',null)")
        Sql("insert into `@C2012` (Code,LineId,U_AcctCode) values ('E1',1,'5102')")
        Sql("insert into `@B2010` values ('B2','B2','1','1','1','','1')")
        Sql("insert into `@C2060` (Code,U_IntPrd,U_DistMtd,U_UnOutAct,U_DimCode) values ('C2',1,'1','5001','1')")
        Sql("insert into OWHS (WhsCode,WhsName) values ('01','总仓'),('02','分仓')")
        Sql("insert into `@B2021` values ('G1',1,'01')")
        Sql("insert into `@C2010` (Code,U_WipAcct) values ('E1','5001')")
        Host.Menu("C2121")
        Host.Press("C2121", "20")
        ' Of the five accounts inserted, only 6601 is expected to be missing from the account
        ' list. It is the one whose last OACT value is null.
        Assert.Equal({"1405", "5001", "5101", "5102"}, Cells("C2121", "Mtx_10", "AcctCode"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Cells("C2121", "Mtx_20", "LineId"))
        ' Each of the five checks yields exactly one summary row, numbered 1 to 5. The status
        ' column is compared in row order, so the order of the checks matters as much as their
        ' results.
        Assert.Equal({"2", "1", "2", "1", "3"}, Cells("C2121", "Mtx_20", "U_Status"))
        ' Row 5 names 5101 because @C2012 only links 5102 to an element. Inserting a @C2012 row
        ' for 5101 as well would change this message.
        Assert.Equal("科目5101,没有设置成本要素！", Cells("C2121", "Mtx_20", "U_Message")(4))
        Assert.Equal("发出商品记账依据,字段为空！", Cells("C2121", "Mtx_20", "U_Message")(0))
        ' Warehouse 02 is reported because only 01 appears in the @B2021 group rows.
        Assert.Equal("仓库02,没有包含在成本组中，请设置！", Cells("C2121", "Mtx_20", "U_Message")(2))
        Sql("update `@C2060` set U_IntPrd=null")
        ' Pressing 20 again must rebuild the rows from the tables. After U_IntPrd is cleared, the
        ' second row reports the empty initial period.
        Host.Press("C2121", "20")
        Assert.Equal("初始化期间,字段为空！", Cells("C2121", "Mtx_20", "U_Message")(1))
    End Sub

    <Fact>
    Public Sub DoubleClickOnLineIdOpensThatChecksDetails()
        Sql("insert into OWHS (WhsCode,WhsName) values ('01','总仓'),('02','分仓')")
        Sql("insert into OITM (ItemCode,ItemName,GLMethod) values ('A1','物料A','W')")
        Host.Menu("C2121")
        Host.Press("C2121", "20")
        ' Row 4 is the warehouse check. Its details open in C2122, which reuses the AcctCode
        ' column, retitled, for warehouse codes 01 and 02.
        Host.DoubleClick("C2121", "Mtx_20", "LineId", 4)
        Assert.Equal({"01", "02"}, Cells("C2122", "Mtx_10", "AcctCode"))
        Assert.Equal("仓库代码", Matrix("C2122", "Mtx_10").Columns.Item("AcctCode").TitleObject.Caption)
        Assert.StartsWith("分配科目,", Cells("C2122", "Mtx_10", "U_Message")(0))
    End Sub

    <Fact>
    Public Sub MissingSettingsAndCustomerChecksFollowShpByCd()
        ' Unlike the previous test, the sixth @B2010 value is '3' here. With it, the check list
        ' gains customer-group and customer rows. With no @C2060 row, the second row reports the
        ' missing cost settings.
        Sql("insert into `@B2010` values ('B2','B2','1','1','1','3','1')")
        Sql("insert into OCRG (GroupCode,GroupName,U_B2_ShpType,U_B2_ZgActCd) values (100,'组1','2',null),(101,'组2','1',null)")
        Sql("insert into OCRD (CardCode,CardName,U_B2_ShpType) values ('C1','客户1',null)")
        Host.Menu("C2121")
        Host.Press("C2121", "20")
        Dim laMessages = Cells("C2121", "Mtx_20", "U_Message")
        Assert.Equal("检查成功！", laMessages(0))
        Assert.Equal("没有生产成本核算基础设置", laMessages(1))
        Assert.Contains("客户组100,有错误！", laMessages)
        Assert.Contains("客户C1,有错误！", laMessages)
        ' The matrix rows are 1-based, so the 0-based index of the group-100 message plus one is
        ' the row to double-click.
        Host.DoubleClick("C2121", "Mtx_20", "LineId", Array.IndexOf(laMessages, "客户组100,有错误！") + 1)
        ' One detail row is expected per customer group. Group 100 fails on its empty estimate
        ' account, while group 101 passes although its account is also null.
        Assert.Equal({"暂估科目不能为空！", "成功"}, Cells("C2122", "Mtx_10", "U_Message"))
    End Sub
End Class
