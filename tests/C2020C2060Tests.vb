''' <summary>View structure and settings, their SQL check, paste and update confirmation.</summary>
Public Class C2020C2060Tests
    Inherits Fixture

    ''' <summary>
    ''' One production order exists, so a Source '2' query filtered on DocEntry={0} returns a row
    ''' when it is tried.
    ''' </summary>
    Public Sub New()
        Sql("insert into OWOR (DocEntry,DocNum,ItemCode,PlannedQty) values (1,1,'A1',10)")
    End Sub

    Private Function TryAdd(ByVal psSource As String, ByVal psSql As String) As Boolean
        Host.Menu("1282")
        Host.SetItem("C2020", "Code", "V1")
        Host.SetItem("C2020", "Source", psSource)
        Host.SetItem("C2020", "GetSql", psSql)
        Host.Press("C2020", "1")
        Return Rows("select Code from `@C2020`").Length = 1
    End Function

    <Fact>
    Public Sub Source2SqlIsTriedWithPlaceholdersBeforeSaving()
        Host.Menu("C2020")
        ' The {0} and {3} placeholders must be filled in before the query is tried, because
        ' DocEntry={0} is not valid SQL as written; the stored text keeps them unchanged.
        Assert.True(TryAdd("2", "select DocEntry Woentry, PlannedQty Qty from OWOR where DocEntry={0} and ItemCode<>'{3}'"))
        Host.Menu("1282")
        Host.Find("C2020", "Code", "V1")
        Assert.Equal("2", Value("C2020", "Source"))
        Host.SetItem("C2020", "GetSql", "select DocEntry from OWOR")
        Host.Press("C2020", "1")
        ' A one-column query is refused on Update with a message box; the form stays in update
        ' mode and the stored U_GetSql is unchanged.
        Assert.Equal("SQL列数不正确,数据源中只能包括生产订单和数量!", App.MessageBoxes.Last())
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, App.Forms.Item("C2020").Mode)
        Assert.Equal({"select DocEntry Woentry, PlannedQty Qty from OWOR where DocEntry={0} and ItemCode<>'{3}'"}, Rows("select U_GetSql from `@C2020`"))
    End Sub

    <Fact>
    Public Sub CheckSqlRefusesEachWrongQueryAndPassesOtherSources()
        Host.Menu("C2020")
        ' Checks run in this order: blank text (a single space counts as blank), a query that
        ' fails with an error naming the table, a first column not named Woentry, and a second
        ' column not named Qty; WOENTRY passes the first-column check, so the name match ignores
        ' case.
        Assert.False(TryAdd("2", " "))
        Assert.Equal("SQL文本不能为空！", App.MessageBoxes.Last())
        Assert.False(TryAdd("2", "select nothing from nowhere"))
        Assert.Contains("nowhere", App.MessageBoxes.Last())
        Assert.False(TryAdd("2", "select DocEntry, PlannedQty Qty from OWOR"))
        Assert.Equal("SQL列名称不正确，第一列必须为Woentry(生产订单号)!", App.MessageBoxes.Last())
        Assert.False(TryAdd("2", "select DocEntry WOENTRY, PlannedQty from OWOR"))
        Assert.Equal("SQL列名称不正确，第二列必须为Qty(数量)!", App.MessageBoxes.Last())
        ' Source '1' skips the check entirely: an unrunnable query saves and shows no new message
        ' box.
        Dim liBoxes = App.MessageBoxes.Count
        Assert.True(TryAdd("1", "select nothing from nowhere"))
        Assert.Equal(liBoxes, App.MessageBoxes.Count)
    End Sub

    <Fact>
    Public Sub DoubleClickPastesThePlaceholderIntoTheFocusedText()
        Host.Menu("C2020")
        ' Double-clicking Mtx_20 row 1 inserts its placeholder at the end of the GetSql text,
        ' where the text ends, and also leaves it on the clipboard.
        Host.SetItem("C2020", "GetSql", "select DocEntry Woentry, PlannedQty Qty from OWOR where DocEntry=")
        Host.DoubleClick("C2020", "Mtx_20", "Code", 1)
        Assert.Equal("select DocEntry Woentry, PlannedQty Qty from OWOR where DocEntry={0}", Value("C2020", "GetSql"))
        Assert.Equal("{0}", System.Windows.Forms.Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub SettingsRecordC2IsMadeOnFirstOpenAndShownLater()
        ' The first open creates record C2 in OK mode; a value written to the table later appears
        ' on the next open, and no second record is added.
        Host.Menu("C2060")
        Assert.Equal({"C2"}, Rows("select Code from `@C2060`"))
        Assert.Equal(boUIExt.BoFormMode.fm_OK_MODE, App.Forms.Item("C2060").Mode)
        Sql("update `@C2060` set U_IntName='2026-01'")
        Host.Close("C2060")
        Host.Menu("C2060")
        Assert.Equal("2026-01", Value("C2060", "IntName"))
    End Sub

    <Fact>
    Public Sub SettingsUpdateIsSavedOnlyWhenConfirmed()
        Host.Menu("C2060")
        Host.SetItem("C2060", "IntPrd", "3")
        ' Answers are queued before pressing: answer 2 to the confirmation leaves U_IntPrd empty,
        ' and answer 1 saves 3.
        App.Answers.Enqueue(2)
        Host.Press("C2060", "1")
        Assert.Equal("确定更新此设置！", App.MessageBoxes.Last())
        Assert.Equal({""}, Rows("select U_IntPrd from `@C2060`"))
        App.Answers.Enqueue(1)
        Host.Press("C2060", "1")
        Assert.Equal({"3"}, Rows("select U_IntPrd from `@C2060`"))
        ' On Fld2, SQLTxt accepts a placeholder by double-click in the same way as GetSql in
        ' C2020.
        Host.Press("C2060", "Fld2")
        Host.SetItem("C2060", "SQLTxt", "where DocEntry=")
        Host.DoubleClick("C2060", "Mtx_20", "Code", 1)
        Assert.Equal("where DocEntry={0}", Value("C2060", "SQLTxt"))
    End Sub
End Class
