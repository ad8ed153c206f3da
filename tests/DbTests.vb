''' <summary>The stand-in's T-SQL rewrites, as the add-on's queries use them, run on MariaDB.</summary>
Partial Public Class DbTests
    Inherits Fixture

    <Fact>
    Public Sub DeclareSelectAssignAndIsnullRunAsOneBatch()
        Sql("insert into OFPR values (3,'2026-01','2026-01-01','2026-01-31','N')")
        Dim loResult = boUIExt.Db.Query("Declare @FromDate as Date,@ToDate as Date" & vbCrLf &
            "Select @FromDate=t10.F_RefDate,@ToDate=t10.T_RefDate From OFPR t10 where AbsEntry=3" & vbCrLf &
            "Select isnull(null,'x') A,@ToDate B from OFPR where exists(" & vbCrLf & "Select 1 from OFPR) and AbsEntry=3")
        Assert.Equal("x", loResult.Rows(0)("A"))
        Assert.Equal("2026-01-31", loResult.Rows(0)("B").ToString())
    End Sub

    <Fact>
    Public Sub TopAndExecAreRewritten()
        Assert.Equal({"select * from [@C2060] limit 1"}, boUIExt.Db.Translate("select top 1 * from [@C2060]").Select(Function(s) s.Trim).ToArray())
        Assert.Equal("CALL P(@a,@b,1)", boUIExt.Db.Translate("Exec P @a OUTPUT,@b OUTPUT,1")(0))
        Assert.Equal("SET @a=NULL,@b=NULL", boUIExt.Db.Translate("declare @a as int,@b nvarchar(20)")(0))
    End Sub
End Class

Partial Public Class DbTests
    <Fact>
    Public Sub WindowOrderNameThatIsAlsoItsAliasReadsTheColumn()
        Sql("insert into `@B2065` (DocEntry,LineId,U_Code) values (1,5,'A'),(1,2,'A')")
        Dim loResult = boUIExt.Db.Query("Select cast(ROW_NUMBER() OVER (Order by LineId) as Int) LineId,LineId U_JsLine From [@B2065] where DocEntry =1")
        Assert.Equal({"1|2", "2|5"}, loResult.Rows.Cast(Of System.Data.DataRow).Select(Function(r) r(0) & "|" & r(1)).OrderBy(Function(s) s))
    End Sub
End Class
