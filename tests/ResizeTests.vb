''' <summary>J27: each form's resize handler lays out its items.</summary>
Public Class ResizeTests
    Inherits Fixture

    Private Function Box(ByVal psForm As String, ByVal psItem As String) As String
        Dim loItem = App.Forms.Item(psForm).Items(psItem)
        Return loItem.Left & "," & loItem.Top & " " & loItem.Width & "x" & loItem.Height
    End Function

    <Fact>
    Public Sub ResizingLaysOutEachForm()
        Sql("insert into OFPR values (1,'2026-01','2026-01-01','2026-01-31','N')")
        Sql("insert into `@C2060` (Code,U_IntPrd) values ('C2',1)")
        For Each lsForm In {"C2010", "C2020", "C2060", "C2070", "C2080", "C2120", "C2121"}
            Host.Menu(lsForm)
            Host.Resize(lsForm, 900, 600)
        Next
        Dim loParams As New boUIExt.FormCreationParams With {.FormType = "C2123"}
        loParams.Params.Add("Period", "1", boUIExt.BoParamPermission.bopp_FindOnly)
        App.Forms.AddEx(loParams)
        Host.Resize("C2123", 941, 600)
        Assert.Equal({"5,110 720x320", "10,115 700x107", "10,226 100x19", "10,249 700x177"}, {"13", "Mtx_30", "SFld_10", "Mtx_40"}.Select(Function(i) Box("C2010", i)))
        Assert.Equal({"5,70 870x460", "10,94 730x430", "745,94 120x430"}, {"13", "GetSql", "Mtx_20"}.Select(Function(i) Box("C2020", i)))
        Assert.Equal({"5,30 870x500", "10,37 730x470", "745,37 120x470"}, {"13", "SQLTxt", "Mtx_20"}.Select(Function(i) Box("C2060", i)))
        Assert.Equal("5,70 470x270", Box("C2070", "13"))
        Assert.Equal("5,30 670x320", Box("C2080", "13"))
        Assert.Equal({"5,115 1015x310", "10,120 400x300", "420,120 100x19", "520,120 100x19", "420,145 585x275", "420,145 585x275"},
                     {"Rec_01", "Mtx_40", "SFld_10", "SFld_20", "Mtx_50", "Mtx_60"}.Select(Function(i) Box("C2120", i)))
        Assert.Equal("5,35 515x310", Box("C2121", "Rec_01"))
        Assert.Equal({"10,55 300x475", "325,80 585x450", "325,80 585x450", "325,55 100x19", "425,55 100x19"}, {"SMtx_10", "Mtx_20", "Mtx_70", "SFld_10", "SFld_20"}.Select(Function(i) Box("C2123", i)))
    End Sub
End Class
