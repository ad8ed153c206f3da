''' <summary>Each form's resize handler lays out its items.</summary>
Public Class ResizeTests
    Inherits Fixture

    Private Function Box(ByVal psForm As String, ByVal psItem As String) As String
        Dim loItem = App.Forms.Item(psForm).Items(psItem)
        ' The layout is written as "left,top widthxheight" so that each item is compared as one
        ' string.
        Return loItem.Left & "," & loItem.Top & " " & loItem.Width & "x" & loItem.Height
    End Function

    <Fact>
    Public Sub ResizingLaysOutEachForm()
        Sql("insert into OFPR values (1,'2026-01-01','2026-01-31','N')")
        Sql("insert into `@C2060` (Code,U_IntPrd) values ('C2',1)")
        ' The client stretches the matrix that a form's handler sizes the other items from.
        For Each laForm In {({"C2010", "Mtx_10"}), ({"C2020", ""}), ({"C2060", ""}), ({"C2070", "Mtx_20"}), ({"C2080", "Mtx_20"}), ({"C2120", "Mtx_10"}), ({"C2121", "Mtx_10"})}
            Host.Menu(laForm(0))
            ' Forms listed with an empty item name are resized without stretching any matrix
            ' first.
            If laForm(1) <> "" Then App.Forms.Item(laForm(0)).Items(laForm(1)).Width = 800 : App.Forms.Item(laForm(0)).Items(laForm(1)).Height = 360
            Host.Resize(laForm(0), 900, 600)
        Next
        Host.Press("C2120", "28")
        ' C2123 is not in the loop because it is opened by pressing 28 on C2120. It is resized
        ' separately to 1240 by 700.
        Host.Resize("C2123", 1240, 700)
        ' For example, the matrix stretched to 800x360 gives frame 13 at 820x380, that is 10 more
        ' on each side.
        Assert.Equal({"5,110 820x380", "10,115 800x127", "10,246 100x19", "10,269 800x217"}, {"13", "Mtx_30", "SFld_10", "Mtx_40"}.Select(Function(i) Box("C2010", i)))
        Assert.Equal({"5,70 870x460", "10,94 730x430", "745,94 120x430", "10,94 630x150"}, {"13", "GetSql", "Mtx_20", "LinkSql"}.Select(Function(i) Box("C2020", i)))
        Host.Press("C2020", "Fld2")
        Host.SetItem("C2020", "LinkSql", "where DocEntry=")
        Host.DoubleClick("C2020", "Mtx_20", "Code", 1)
        ' Double-clicking a Code row appends {0} to the LinkSql text already typed.
        Assert.Equal("where DocEntry={0}", Value("C2020", "LinkSql"))
        Assert.Equal({"5,30 870x500", "10,37 730x470", "745,37 120x470"}, {"13", "SQLTxt", "Mtx_20"}.Select(Function(i) Box("C2060", i)))
        Assert.Equal("5,70 820x380", Box("C2070", "13"))
        Assert.Equal("5,30 820x380", Box("C2080", "13"))
        Assert.Equal({"5,115 815x370", "10,120 320x360", "340,120 100x19", "440,120 100x19", "340,145 465x335", "340,145 465x335"},
                     {"Rec_01", "Mtx_40", "SFld_10", "SFld_20", "Mtx_50", "Mtx_60"}.Select(Function(i) Box("C2120", i)))
        Assert.Equal("5,35 815x370", Box("C2121", "Rec_01"))
        ' The grid takes 400 of width from left 10, and both matrices start at 425 with the same
        ' box. The two tabs sit side by side above them at 425 and 525.
        Assert.Equal({"10,55 400x445", "425,80 785x420", "425,80 785x420", "425,55 100x19", "525,55 100x19"}, {"SMtx_10", "Mtx_20", "Mtx_70", "SFld_10", "SFld_20"}.Select(Function(i) Box("C2123", i)))
    End Sub
End Class
