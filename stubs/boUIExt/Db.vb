' Stand-in for the ERP client: its link to the company database. The client's SQL server is not
' available here, so each query goes to MariaDB, with only the T-SQL rewrites listed in Translate.

Public Module Db
    ''' <summary>Name of the environment variable that holds the connection string.</summary>
    Public Const Setting As String = "C2_DB"

    Private ioConn As MySqlConnection
    Private ioTrans As MySqlTransaction

    ''' <summary>Runs poWork in one transaction: all of it is stored, or none.</summary>
    Public Sub InTransaction(ByVal poWork As Action)
        ioTrans = Connection().BeginTransaction()
        Try
            poWork()
            ioTrans.Commit()
        Catch
            ioTrans.Rollback()
            Throw
        Finally
            ioTrans = Nothing
        End Try
    End Sub

    Public Function Connection() As MySqlConnection
        If ioConn Is Nothing Then
            Dim lsConn = Environment.GetEnvironmentVariable(Setting)
            If String.IsNullOrEmpty(lsConn) Then Throw New InvalidOperationException("Set " & Setting & " to the MariaDB connection string")
            ioConn = New MySqlConnection(lsConn)
            ioConn.Open()
            Exec("SET sql_mode='MSSQL'")
        End If
        Return ioConn
    End Function

    ''' <summary>Runs the client's T-SQL text; the last result set is the answer.</summary>
    Public Function Query(ByVal psSql As String) As System.Data.DataTable
        Dim loResult As New System.Data.DataTable
        For Each lsStmt In Translate(psSql)
            Using loCmd As New MySqlCommand(lsStmt, Connection(), ioTrans)
                Using loReader = loCmd.ExecuteReader()
                    If loReader.FieldCount > 0 Then
                        loResult = New System.Data.DataTable
                        loResult.Load(loReader)
                    End If
                End Using
            End Using
        Next
        Return loResult
    End Function

    ''' <summary>Runs the stand-in's own statement with @p0, @p1... parameters.</summary>
    Public Function Exec(ByVal psSql As String, ParamArray paValues() As Object) As System.Data.DataTable
        Using loCmd As New MySqlCommand(psSql, Connection(), ioTrans)
            For i = 0 To paValues.Length - 1
                loCmd.Parameters.AddWithValue("@p" & i, If(paValues(i), DBNull.Value))
            Next
            Dim loResult As New System.Data.DataTable
            Using loReader = loCmd.ExecuteReader()
                If loReader.FieldCount > 0 Then loResult.Load(loReader)
            End Using
            Return loResult
        End Using
    End Function

    Private ReadOnly StmtStart As New Regex("^\s*(select|declare|exec)\b", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Rewrites what MariaDB lacks: isnull( to ifnull(, top N to limit N, Declare lines to SET
    ''' @a=NULL, Select @a=expr to Select @a:=expr, Exec p @a OUTPUT,1 to CALL p(@a,1), 0and to 0 and. A new
    ''' statement starts at a line that begins with a statement keyword outside brackets and not after union.
    ''' </summary>
    Private Function Translate(ByVal psSql As String) As List(Of String)
        Dim laStmts As New List(Of String)
        Dim lsCur As String = ""
        Dim liDepth As Integer = 0
        For Each lsLine In psSql.Replace(vbCr, "").Split(vbLf)
            If liDepth = 0 AndAlso StmtStart.IsMatch(lsLine) AndAlso lsCur.Trim <> "" AndAlso Not Regex.IsMatch(lsCur, "\bunion(\s+all)?\s*$", RegexOptions.IgnoreCase) Then
                laStmts.Add(lsCur) : lsCur = ""
            End If
            lsCur &= lsLine & vbLf
            liDepth += Regex.Replace(lsLine, "'[^']*'", "").Count(Function(c) c = "("c) - Regex.Replace(lsLine, "'[^']*'", "").Count(Function(c) c = ")"c)
        Next
        If lsCur.Trim <> "" Then laStmts.Add(lsCur)
        Return laStmts.Select(AddressOf Rewrite).ToList()
    End Function

    Private Function Rewrite(ByVal psStmt As String) As String
        Dim lsSql = Regex.Replace(psStmt, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        Dim loMatch = Regex.Match(lsSql, "^\s*declare\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If loMatch.Success Then
            Dim laVars = Regex.Matches(loMatch.Groups(1).Value, "@\w+").Cast(Of Match).Select(Function(m) m.Value & "=NULL")
            Return "SET " & String.Join(",", laVars)
        End If
        loMatch = Regex.Match(lsSql, "^\s*exec\s+(\w+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If loMatch.Success Then
            Return "CALL " & loMatch.Groups(1).Value & "(" & Regex.Replace(loMatch.Groups(2).Value, "\s+output\b", "", RegexOptions.IgnoreCase).Trim & ")"
        End If
        lsSql = Regex.Replace(lsSql, "(^\s*select\s+|,\s*)(@\w+)\s*=(?!=)", "$1$2:=", RegexOptions.IgnoreCase)
        ' T-SQL ends a number at the letter that follows it (1=0and is 1=0 and); MariaDB reads 0and as a name.
        lsSql = Regex.Replace(lsSql, "'[^']*'|(?<![\w@#$.])\d+(?=[a-z_])", Function(m) If(m.Value.StartsWith("'"), m.Value, m.Value & " "), RegexOptions.IgnoreCase)
        ' T-SQL reads a name in OVER (Order by ...) as the column; MariaDB as the alias of that very
        ' window expression when the two are the same, so such a name is qualified with the FROM table.
        Dim lsFrom = Regex.Match(lsSql, "\bfrom\s+(\[[^\]]+\]|\w+)", RegexOptions.IgnoreCase).Groups(1).Value
        lsSql = Regex.Replace(lsSql, "(over\s*\(\s*order\s+by\s+)([^)]*)(\)\s*as\s+\w+\)\s*)(\w+)",
                              Function(m) m.Groups(1).Value & Regex.Replace(m.Groups(2).Value, "(?<![.\w])" & m.Groups(4).Value & "\b", lsFrom & "." & m.Groups(4).Value) & m.Groups(3).Value & m.Groups(4).Value,
                              RegexOptions.IgnoreCase)
        loMatch = Regex.Match(lsSql, "^(\s*select\s+)top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If loMatch.Success Then lsSql = loMatch.Groups(1).Value & loMatch.Groups(3).Value.TrimEnd & " limit " & loMatch.Groups(2).Value
        Return lsSql
    End Function
End Module
