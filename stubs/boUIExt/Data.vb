' Stand-in for the ERP client's data sources (DataTable, DBDataSource, UserDataSource, Conditions).
' Not the real client: it keeps the rows in memory and reads and writes MariaDB through Db.

Public Enum BoDataTableXmlSelect
    dxs_All = 0
    dxs_DataOnly = 1
End Enum

Public Enum BoConditionOperation
    co_EQUAL = 1
End Enum

Friend Module Values
    ''' <summary>A database or typed value as the client shows it: dates yyyyMMdd, numbers invariant.</summary>
    Function ToText(ByVal poValue As Object) As String
        If poValue Is Nothing OrElse TypeOf poValue Is DBNull Then Return ""
        If TypeOf poValue Is Date Then Return If(CDate(poValue) = Date.MinValue, "", CDate(poValue).ToString("yyyyMMdd"))
        If TypeOf poValue Is Decimal Then Return CDec(poValue).ToString("0.######", CultureInfo.InvariantCulture)
        If TypeOf poValue Is Double OrElse TypeOf poValue Is Single Then Return CDbl(poValue).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(poValue, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Text back to a value of the given type; empty text is NULL.</summary>
    Function FromText(ByVal psText As String, ByVal poType As Type) As Object
        If poType Is GetType(String) Then Return If(psText, "")
        If String.IsNullOrEmpty(psText) OrElse psText.Trim = "" Then Return DBNull.Value
        If poType Is GetType(Date) Then
            Dim ldDate As Date
            If Date.TryParseExact(psText.Trim, {"yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, ldDate) Then Return ldDate
            Return Date.Parse(psText, CultureInfo.InvariantCulture)
        End If
        Return Convert.ChangeType(Decimal.Parse(psText, NumberStyles.Float, CultureInfo.InvariantCulture), poType, CultureInfo.InvariantCulture)
    End Function

    Function Empty(ByVal poType As Type) As Object
        If poType Is GetType(String) Then Return ""
        If poType Is GetType(Date) Then Return Date.MinValue
        Return Convert.ChangeType(0, poType)
    End Function
End Module

Public Class Condition
    Public Property [Alias] As String
    Public Property Operation As BoConditionOperation
    Public Property CondVal As String
End Class

Public Class Conditions
    Inherits List(Of Condition)

    Public Shared Function GetConditions() As Conditions
        Return New Conditions
    End Function

    Public Overloads Function Add() As Condition
        Dim loCon As New Condition
        MyBase.Add(loCon)
        Return loCon
    End Function
End Class

Public Class UserDataSource
    Public Property ValueEx As String = ""
End Class

''' <summary>Typed columns and rows; NULL reads as "", 0 or an empty date.</summary>
Public Class DataTable
    Public ReadOnly UniqueID As String
    Friend Table As New System.Data.DataTable
    ''' <summary>True while the one row is the empty row an empty query result leaves.</summary>
    Friend Placeholder As Boolean

    Public ReadOnly Property Rows As DataRows
    Public ReadOnly Property Columns As DataColumns

    Public Sub New(ByVal psUid As String)
        UniqueID = psUid
        Rows = New DataRows(Me)
        Columns = New DataColumns(Me)
    End Sub

    Public Sub ExecuteQuery(ByVal psSql As String)
        Load(Db.Query(psSql))
    End Sub

    Friend Sub Load(ByVal poTable As System.Data.DataTable)
        Table = poTable
        Table.PrimaryKey = Nothing : Table.Constraints.Clear()
        For Each loCol As System.Data.DataColumn In Table.Columns
            loCol.AllowDBNull = True : loCol.ReadOnly = False : loCol.AutoIncrement = False
        Next
        Rows.Offset = 0
        Placeholder = Table.Rows.Count = 0
        If Placeholder Then Table.Rows.Add(Table.NewRow())
    End Sub

    Public Function IsRowEmpty(ByVal piRow As Integer) As Boolean
        Return piRow >= Table.Rows.Count OrElse (Placeholder AndAlso piRow = 0)
    End Function

    Public Function IsEmpty() As Boolean
        Return Table.Rows.Count = 0 OrElse Placeholder
    End Function

    Private Function Col(ByVal poColumn As Object) As System.Data.DataColumn
        Dim loCol = If(TypeOf poColumn Is Integer, Table.Columns(CInt(poColumn)), Table.Columns(CStr(poColumn)))
        If loCol Is Nothing Then Throw New ArgumentException("Column " & poColumn & " not found in " & UniqueID)
        Return loCol
    End Function

    Public Function GetValue(ByVal poColumn As Object, Optional ByVal piRow As Integer = -1) As Object
        Dim loCol = Col(poColumn)
        Dim loValue = Table.Rows(If(piRow < 0, Rows.Offset, piRow))(loCol)
        Return If(TypeOf loValue Is DBNull, Values.Empty(loCol.DataType), loValue)
    End Function

    Public Sub SetValue(ByVal poColumn As Object, ByVal piRow As Integer, ByVal poValue As Object)
        Dim loCol = Col(poColumn)
        Placeholder = False
        If TypeOf poValue Is String OrElse poValue Is Nothing Then poValue = Values.FromText(CStr(poValue), loCol.DataType)
        Table.Rows(piRow)(loCol) = poValue
    End Sub

    ''' <summary>Writes the row at Rows.Offset.</summary>
    Public Sub SetValue(ByVal poColumn As Object, ByVal poValue As Object)
        SetValue(poColumn, Rows.Offset, poValue)
    End Sub

    ''' <summary>
    ''' peSelect is ignored here: the rows are always written together with their schema, in
    ''' ADO.NET's DataSet XML. The client writes its own DataTable XML instead, and with
    ''' dxs_DataOnly it leaves the column definitions out.
    ''' </summary>
    Public Function SerializeAsXML(ByVal peSelect As BoDataTableXmlSelect) As String
        Dim loCopy = Table.Copy()
        If Placeholder Then loCopy.Rows.Clear()
        loCopy.TableName = "Data"
        Using loWriter As New IO.StringWriter
            loCopy.WriteXml(loWriter, System.Data.XmlWriteMode.WriteSchema)
            Return loWriter.ToString()
        End Using
    End Function

    ''' <summary>dxs_All takes the columns and rows; dxs_DataOnly the rows, into this table's columns.</summary>
    Public Sub LoadSerializedXML(ByVal peSelect As BoDataTableXmlSelect, ByVal psXml As String)
        Dim loSource As New System.Data.DataTable
        loSource.ReadXml(New IO.StringReader(psXml))
        If peSelect = BoDataTableXmlSelect.dxs_All Then
            Table = loSource
        Else
            Table.Rows.Clear()
            For Each loRow As System.Data.DataRow In loSource.Rows
                Dim loNew = Table.NewRow()
                For Each loCol As System.Data.DataColumn In Table.Columns
                    If loSource.Columns.Contains(loCol.ColumnName) Then loNew(loCol) = If(TypeOf loRow(loCol.ColumnName) Is DBNull, DBNull.Value, Values.FromText(Values.ToText(loRow(loCol.ColumnName)), loCol.DataType))
                Next
                Table.Rows.Add(loNew)
            Next
        End If
        Placeholder = False
        Rows.Offset = 0
    End Sub
End Class

Public Class DataRows
    Private ReadOnly ioDt As DataTable
    Public Property Offset As Integer

    Friend Sub New(ByVal poDt As DataTable)
        ioDt = poDt
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return ioDt.Table.Rows.Count
        End Get
    End Property

    Public Sub Add(Optional ByVal piCount As Integer = 1)
        If ioDt.Placeholder Then ioDt.Table.Rows.Clear() : ioDt.Placeholder = False
        For i = 1 To piCount
            ioDt.Table.Rows.Add(ioDt.Table.NewRow())
        Next
    End Sub

    Public Sub Clear()
        ioDt.Table.Rows.Clear()
        ioDt.Placeholder = False
        Offset = 0
    End Sub
End Class

Public Class DataColumns
    Private ReadOnly ioDt As DataTable

    Friend Sub New(ByVal poDt As DataTable)
        ioDt = poDt
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return ioDt.Table.Columns.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal poIndex As Object) As DataColumn
        Get
            Dim loCol = If(TypeOf poIndex Is Integer, ioDt.Table.Columns(CInt(poIndex)), ioDt.Table.Columns(CStr(poIndex)))
            ' Each access returns a new object that holds only the column name. The client's
            ' column also reports its type, maximum length and cells.
            Return New DataColumn With {.Name = loCol.ColumnName}
        End Get
    End Property

    Public Sub Add(ByVal psName As String, ByVal poType As Type)
        ioDt.Table.Columns.Add(psName, poType)
    End Sub
End Class

Public Class DataColumn
    Public Property Name As String
End Class

''' <summary>The rows of one table as strings; Offset is the current row.</summary>
Public Class DBDataSource
    Public ReadOnly TableName As String
    Friend ReadOnly Fields As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Records As New List(Of Dictionary(Of String, String))
    Public Property Offset As Integer

    Public Sub New(ByVal psTable As String)
        TableName = psTable
        For Each loCol As System.Data.DataColumn In Db.Exec("SELECT * FROM `" & psTable & "` WHERE 1=0").Columns
            Fields(loCol.ColumnName) = loCol.DataType
        Next
    End Sub

    Public ReadOnly Property Size As Integer
        Get
            Return Records.Count
        End Get
    End Property

    Private Function FieldName(ByVal psField As String) As String
        If Not Fields.ContainsKey(psField) Then Throw New ArgumentException("Field " & psField & " not found in " & TableName)
        Return Fields.Keys.First(Function(k) String.Equals(k, psField, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetValue(ByVal psField As String, Optional ByVal piRow As Integer = -1, Optional ByVal piUnused As Integer = 0) As String
        Dim lsName = FieldName(psField)
        If piRow < 0 Then piRow = Offset
        Dim lsValue As String = Nothing
        If piRow < Records.Count AndAlso Records(piRow).TryGetValue(lsName, lsValue) Then Return lsValue
        Return ""
    End Function

    Public Sub SetValue(ByVal psField As String, ByVal piRow As Integer, ByVal psValue As String)
        While Records.Count <= piRow
            Records.Add(New Dictionary(Of String, String))
        End While
        Records(piRow)(FieldName(psField)) = If(psValue, "")
    End Sub

    Public Sub SetValue(ByVal psField As String, ByVal psValue As String)
        SetValue(psField, Offset, psValue)
    End Sub

    Public Sub Clear()
        Records.Clear()
        Offset = 0
    End Sub

    Public Sub InsertRecord(ByVal piRow As Integer)
        Records.Insert(piRow, New Dictionary(Of String, String))
    End Sub

    Public Sub RemoveRecord(ByVal piRow As Integer)
        Records.RemoveAt(piRow)
    End Sub

    ''' <summary>Drops the records matching [Field]="value" terms joined by or/and; in memory only.</summary>
    Public Sub RemoveRecords(ByVal psWhere As String)
        Dim laOr = Text.RegularExpressions.Regex.Split(psWhere, "\s+or\s+", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Records.RemoveAll(Function(r) laOr.Any(Function(lsAnd) Text.RegularExpressions.Regex.Split(lsAnd, "\s+and\s+", Text.RegularExpressions.RegexOptions.IgnoreCase).All(
            Function(lsTerm)
                Dim loM = Text.RegularExpressions.Regex.Match(lsTerm.Trim, "^\[?(\w+)\]?\s*=\s*""([^""]*)""$")
                Dim lsVal As String = Nothing
                r.TryGetValue(FieldName(loM.Groups(1).Value), lsVal)
                Return If(lsVal, "").Trim = loM.Groups(2).Value.Trim
            End Function)))
        If Offset >= Records.Count Then Offset = Math.Max(0, Records.Count - 1)
    End Sub

    ''' <summary>Reads the rows that meet the conditions (all rows without) from the database.</summary>
    Public Sub Query(Optional ByVal poConditions As Conditions = Nothing)
        Dim lsWhere = ""
        Dim laValues As New List(Of Object)
        If poConditions IsNot Nothing Then
            For Each loCon In poConditions
                ' Each condition is turned into field = value and joined with AND, whatever its
                ' Operation says. The client instead applies the operation that each condition
                ' names.
                lsWhere &= If(lsWhere = "", " WHERE ", " AND ") & "`" & FieldName(loCon.Alias) & "`=@p" & laValues.Count
                laValues.Add(loCon.CondVal)
            Next
        End If
        Dim lsOrder = If(Fields.ContainsKey("LineId"), " ORDER BY LineId", If(Fields.ContainsKey("DocEntry"), " ORDER BY DocEntry", If(Fields.ContainsKey("Code"), " ORDER BY Code", "")))
        LoadRows(Db.Exec("SELECT * FROM `" & TableName & "`" & lsWhere & lsOrder, laValues.ToArray()))
    End Sub

    Friend Sub LoadRows(ByVal poTable As System.Data.DataTable)
        Records.Clear()
        Offset = 0
        For Each loRow As System.Data.DataRow In poTable.Rows
            Dim loRec As New Dictionary(Of String, String)
            For Each loCol As System.Data.DataColumn In poTable.Columns
                loRec(FieldName(loCol.ColumnName)) = Values.ToText(loRow(loCol))
            Next
            Records.Add(loRec)
        Next
    End Sub

    ''' <summary>Inserts the record at piRow into the table.</summary>
    Friend Sub InsertRow(ByVal piRow As Integer)
        Dim laNames = Fields.Keys.ToList()
        Dim laValues = laNames.Select(Function(n) Values.FromText(GetValue(n, piRow), Fields(n))).ToArray()
        Db.Exec("INSERT INTO `" & TableName & "` (" & String.Join(",", laNames.Select(Function(n) "`" & n & "`")) & ") VALUES (" &
                String.Join(",", laNames.Select(Function(n, i) "@p" & i)) & ")", laValues)
    End Sub
End Class
