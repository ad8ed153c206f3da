<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts the add-on as Sub Main does, on database c2test made from the two scripts
''' (stubs/company.sql, src/C2010.sql) and emptied before the test.
''' </summary>
Public MustInherit Class Fixture
    Private Shared ibCreated As Boolean
    Protected ReadOnly App As boUIExt.Application
    Protected ReadOnly Host As boUIExt.Host

    Protected Sub New()
        If Not ibCreated Then
            Dim loConn As New MySqlConnector.MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable(boUIExt.Db.Setting), "Server=localhost;User ID=c2;Password=c2"))
            loConn.Database = "" : loConn.AllowUserVariables = True
            Using loAdmin As New MySqlConnector.MySqlConnection(loConn.ConnectionString)
                loAdmin.Open()
                Call New MySqlConnector.MySqlCommand("CREATE DATABASE IF NOT EXISTS c2test", loAdmin).ExecuteNonQuery()
            End Using
            loConn.Database = "c2test"
            Environment.SetEnvironmentVariable(boUIExt.Db.Setting, loConn.ConnectionString)
            For Each lsFile In {"company.sql", "C2010.sql"}
                RunScript(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lsFile)))
            Next
            ibCreated = True
        End If
        For Each loRow As System.Data.DataRow In boUIExt.Db.Exec("SHOW FULL TABLES WHERE Table_type='BASE TABLE'").Rows
            boUIExt.Db.Exec("TRUNCATE TABLE `" & loRow(0) & "`")
        Next
        App = Start.Connect()
        Host = App.Host
    End Sub

    ''' <summary>Runs a script as the mariadb client does, DELIMITER lines included.</summary>
    Private Shared Sub RunScript(ByVal psScript As String)
        Dim lsDelimiter = ";"
        Dim lsStmt = ""
        For Each lsLine In psScript.Replace(vbCr, "").Split(vbLf)
            If lsLine.StartsWith("DELIMITER ") Then lsDelimiter = lsLine.Substring(10).Trim : Continue For
            lsStmt &= lsLine & vbLf
            If lsStmt.TrimEnd.EndsWith(lsDelimiter) Then
                boUIExt.Db.Exec(lsStmt.TrimEnd.Substring(0, lsStmt.TrimEnd.Length - lsDelimiter.Length))
                lsStmt = ""
            End If
        Next
    End Sub

    ''' <summary>Rows put straight into the company database, as the user would have them.</summary>
    Protected Shared Sub Sql(ByVal psSql As String, ParamArray paValues() As Object)
        boUIExt.Db.Exec(psSql, paValues)
    End Sub

    Protected Function Matrix(ByVal psForm As String, ByVal psItem As String) As boUIExt.Matrix
        Return App.Forms.Item(psForm).Items(psItem).Specific
    End Function

    ''' <summary>The cells of one matrix column, from row 1.</summary>
    Protected Function Cells(ByVal psForm As String, ByVal psMatrix As String, ByVal psCol As String) As String()
        Dim loMtx = Matrix(psForm, psMatrix)
        Return Enumerable.Range(1, loMtx.VisualRowCount).Select(Function(r) loMtx.GetValue(psCol, r)).ToArray()
    End Function

    ''' <summary>What an edit, combo or checkbox shows.</summary>
    Protected Function Value(ByVal psForm As String, ByVal psItem As String) As String
        Dim loSpec As Object = App.Forms.Item(psForm).Items(psItem).Specific
        If TypeOf loSpec Is boUIExt.CheckBox Then Return If(loSpec.Checked, "Y", "N")
        Return loSpec.Value
    End Function

    Protected Function Rows(ByVal psSql As String) As String()
        Return boUIExt.Db.Exec(psSql).Rows.Cast(Of System.Data.DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))).ToArray()
    End Function

    ''' <summary>The cells of one matrix column as plain numbers ("100.000000" is "100").</summary>
    Protected Function Amounts(ByVal psForm As String, ByVal psMatrix As String, ByVal psCol As String) As String()
        Return Cells(psForm, psMatrix, psCol).Select(Function(c) Decimal.Parse(c, Globalization.CultureInfo.InvariantCulture).ToString("0.######", Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function
End Class
