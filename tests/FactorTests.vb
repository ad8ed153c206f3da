''' <summary>Factor definitions (C2090), switches (C2070) and values (C2080).</summary>
Public Class FactorTests
    Inherits Fixture

    <Fact>
    Public Sub FirstOpenSeedsFiveFactorsAndEditsAreSaved()
        Host.Menu("C2090")
        ' With @C2091 empty, the first open seeds five factors under code C2. Only the first two
        ' are active.
        Assert.Equal({"C2|1|领料比例|Y", "C2|2|完工程度|Y", "C2|3|约当计算因子3|N", "C2|4|约当计算因子4|N", "C2|5|约当计算因子5|N"}, Rows("select * from `@C2091` order by LineId"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Cells("C2090", "Mtx_10", "LineId"))
        Host.Cell("C2090", "Mtx_10", "U_Active", 3, "Y")
        ' Pressing 1 saves the matrix. Closing and reopening then proves that factor 3's Y was
        ' stored, not just shown.
        Host.Press("C2090", "1")
        Host.Close("C2090")
        Host.Menu("C2090")
        Assert.Equal({"Y", "Y", "Y", "N", "N"}, Cells("C2090", "Mtx_10", "U_Active"))
    End Sub

    <Fact>
    Public Sub ValuesFormCaptionsActiveFactorsAndStoresRows()
        Sql("insert into `@C2091` values ('C2',1,'领料比例','Y'),('C2',2,'完工程度','Y'),('C2',3,'因子3','Y'),('C2',4,'因子4','N'),('C2',5,'因子5','')")
        Host.Menu("C2080")
        Dim loCols = Matrix("C2080", "Mtx_20").Columns
        Assert.Equal({"领料比例", "完工程度", "因子3", "因子4", "因子5"}, Enumerable.Range(1, 5).Select(Function(i) loCols.Item("Factor" & i).TitleObject.Caption))
        ' Captions come from the stored names. Only 'Y' rows are visible, so factor 5 with '' is
        ' hidden just like factor 4 with 'N'.
        Assert.Equal({True, True, True, False, False}, Enumerable.Range(1, 5).Select(Function(i) loCols.Item("Factor" & i).Visible))
        Host.Cell("C2080", "Mtx_20", "Code", 1, "W1")
        Host.Cell("C2080", "Mtx_20", "Factor1", 1, "0.5")
        Host.Cell("C2080", "Mtx_20", "Code", 2, "W2")
        Host.Press("C2080", "1")
        Host.Close("C2080")
        Host.Menu("C2080")
        ' Only the two coded rows were stored. After reopening, an empty row follows them for new
        ' entries.
        Assert.Equal({"W1", "W2", ""}, Cells("C2080", "Mtx_20", "Code"))
        Assert.Equal("0.5", Cells("C2080", "Mtx_20", "Factor1")(0))
    End Sub

    <Fact>
    Public Sub SwitchesAreStoredPerLineIdAndShownAgain()
        Sql("insert into `@C2091` values ('C2',1,'领料比例','Y'),('C2',2,'完工程度','Y'),('C2',3,'因子3','Y'),('C2',4,'因子4','N')")
        Host.Menu("C2070")
        Host.Menu("1282")
        ' The switch matrix lists only factors 1 to 3, the active ones in @C2091, keeping their
        ' LineIds.
        Assert.Equal({"1", "2", "3"}, Cells("C2070", "Mtx_20", "LineId"))
        Host.SetItem("C2070", "Code", "S1")
        Host.Cell("C2070", "Mtx_20", "U_Active", 2, "N")
        Host.Cell("C2070", "Mtx_20", "U_Active", 3, "")
        Host.Press("C2070", "1")
        ' Each shown LineId maps to the U_Factor column of the same number. A cleared cell is
        ' stored as N, and inactive factor 4 stays null.
        Assert.Equal({"S1|Y|N|N|"}, Rows("select Code,U_Factor1,U_Factor2,U_Factor3,ifnull(U_Factor4,'') from `@C2070`"))
        Sql("update `@C2070` set U_Factor1='' ")
        Host.Menu("1282")
        Host.Find("C2070", "Code", "S1")
        ' A stored '' in U_Factor1 is shown as N when the record is found again.
        Assert.Equal({"N", "N", "N"}, Cells("C2070", "Mtx_20", "U_Active"))
    End Sub
End Class
