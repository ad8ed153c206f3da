' Stand-in for the ERP client's form items (Item, Button, EditText, Folder, Matrix, Grid ...).
' Not the real client: the items live in memory and are shown by the console's "show".

Public Enum BoAutoManagedAttr
    ama_Editable = 1
End Enum

Public Enum BoModeVisualBehavior
    mvb_False = 0
    mvb_True = 1
End Enum

Public Enum BoCellClickType
    ct_Regular = 1
End Enum

Public Enum BoColumnSumType
    bst_None = 0
    bst_Auto = 1
    BST_Sum = 2
End Enum

Public Enum BoMatrixSelect
    ms_Single = 1
    ms_Auto = 2
    ROW = 3
End Enum

Public Enum BoOrderType
    ot_RowOrder = 0
End Enum

Public Class Item
    Public ReadOnly UniqueID As String
    Public ReadOnly Type As String
    Friend ReadOnly Form As Form
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Enabled As Boolean = True
    Friend Caption As String
    Friend FromPane, ToPane As Integer
    Friend Table, [Alias], Uds As String
    Friend OwnValue As String = ""
    Public Specific As ItemSpecific

    Friend Sub New(ByVal poForm As Form, ByVal poDef As XElement)
        Form = poForm
        UniqueID = poDef.@uid
        Type = poDef.@type
        Left = Val(poDef.@left) : Top = Val(poDef.@top) : Width = Val(If(poDef.@width, "80")) : Height = Val(If(poDef.@height, "15"))
        Caption = poDef.@caption
        FromPane = Val(poDef.@pane) : ToPane = Val(If(poDef.@topane, poDef.@pane))
        Table = poDef.@table : [Alias] = poDef.@alias : Uds = poDef.@uds
    End Sub

    ''' <summary>The value the item shows: its data source field, user data source or own text.</summary>
    Friend Property Value As String
        Get
            If Table IsNot Nothing Then Return Form.DataSources.DBDataSources.Item(Table).GetValue([Alias], 0)
            If Uds IsNot Nothing Then Return Form.DataSources.UserDataSources.Item(Uds).ValueEx
            Return OwnValue
        End Get
        Set(ByVal value As String)
            If Table IsNot Nothing Then
                Form.DataSources.DBDataSources.Item(Table).SetValue([Alias], 0, value)
            ElseIf Uds IsNot Nothing Then
                Form.DataSources.UserDataSources.Item(Uds).ValueEx = value
            Else
                OwnValue = value
            End If
        End Set
    End Property

    ''' <summary>Shown on the current pane.</summary>
    Friend ReadOnly Property OnPane As Boolean
        Get
            Return FromPane = 0 OrElse (Form.PaneLevel >= FromPane AndAlso Form.PaneLevel <= ToPane)
        End Get
    End Property

    ''' <summary>The user's click: pressing the item.</summary>
    Public Sub Click(Optional ByVal peType As BoCellClickType = BoCellClickType.ct_Regular)
        Form.App.Host.Press(Form.UniqueID, UniqueID)
    End Sub

    ''' <summary>
    ''' The attribute and the mode mask are ignored, and Enabled is set at once for every form mode;
    ''' in the real UI API the behavior applies only while the form is in one of the modes given in
    ''' piModes.
    ''' </summary>
    Public Sub SetAutoManagedAttribute(ByVal peAttr As BoAutoManagedAttr, ByVal piModes As Integer, ByVal peBehavior As BoModeVisualBehavior)
        Enabled = peBehavior = BoModeVisualBehavior.mvb_True
    End Sub
End Class

''' <summary>The item's object model with the events the add-on handles.</summary>
Public Class ItemSpecific
    Public Property Item As Item

    Public Event On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_Click(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_DoubleClick(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_Validate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_RowChange(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_RowValidate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_ChooseFromList(ByVal FormUID As String, ByVal pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean)
    Public Event On_RowDelete(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean)

    ''' <summary>Raises the item's own event for pVal, after the form's item event; False when cancelled.</summary>
    Friend Function Fire(ByVal pVal As ItemEvent) As Boolean
        Dim lbBubble = Item.Form.FireItemEvent(pVal)
        Dim lsForm = Item.Form.UniqueID
        Select Case pVal.EventType
            Case BoEventTypes.et_ITEM_PRESSED : RaiseEvent On_Pressed(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_CLICK : RaiseEvent On_Click(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_DOUBLE_CLICK : RaiseEvent On_DoubleClick(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_VALIDATE : RaiseEvent On_Validate(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_MATRIX_ROW_CHANGE : RaiseEvent On_RowChange(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_ROW_VALIDATE : RaiseEvent On_RowValidate(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_CHOOSE_FROM_LIST : RaiseEvent On_ChooseFromList(lsForm, pVal, lbBubble)
            Case BoEventTypes.et_ROW_DELETE : RaiseEvent On_RowDelete(pVal.BeforeAction, lsForm, Item.UniqueID, pVal.Row, 1, lbBubble)
        End Select
        Return lbBubble
    End Function
End Class

Public Class Button
    Inherits ItemSpecific
End Class

Public Class Rectangle
    Inherits ItemSpecific
End Class

Public Class EditText
    Inherits ItemSpecific
    Friend Getter As Func(Of String)

    Public ReadOnly Property Value As String
        Get
            Return If(Getter Is Nothing, Item.Value, Getter())
        End Get
    End Property
End Class

Public Class ComboBox
    Inherits EditText
End Class

Public Class CheckBox
    Inherits ItemSpecific

    Public ReadOnly Property Checked As Boolean
        Get
            Return Item.Value = "Y"
        End Get
    End Property
End Class

Public Class Folder
    Inherits ItemSpecific
    Friend Pane As Integer
    Friend Group As String

    Public ReadOnly Property Selected As Boolean
        Get
            Return Item.Value = "Y"
        End Get
    End Property

    Public Sub SetPane(ByVal piPane As Integer, ByVal pbUnused As Boolean)
        Pane = piPane
    End Sub

    ''' <summary>Selects this folder in its group and shows its pane.</summary>
    Public Sub [Select]()
        For Each loItem In Item.Form.ItemList.Where(Function(i) TypeOf i.Specific Is Folder AndAlso CType(i.Specific, Folder).Group = Group)
            loItem.OwnValue = "N"
        Next
        Item.OwnValue = "Y"
        If Pane > 0 Then Item.Form.PaneLevel = Pane
    End Sub
End Class

Public Class ColumnTitle
    Public Property Caption As String
End Class

Public Class ColumnSetting
    Public Property SumType As BoColumnSumType
End Class

Public Class Column
    Public ReadOnly UniqueID As String
    Public ReadOnly TitleObject As New ColumnTitle
    Public ReadOnly ColumnSetting As New ColumnSetting
    Public Property Visible As Boolean = True
    Public Property Editable As Boolean = True
    Friend [Alias], Cfl, CflField As String

    Friend Sub New(ByVal poDef As XElement)
        UniqueID = poDef.@uid
        TitleObject.Caption = If(poDef.@caption, UniqueID)
        Visible = poDef.@visible <> "false"
        Editable = poDef.@editable <> "false"
        [Alias] = If(poDef.@alias, UniqueID)
        Cfl = poDef.@cfl : CflField = poDef.@cflfield
    End Sub
End Class

Public Class Columns
    Inherits List(Of Column)

    Default Public Overloads ReadOnly Property Item(ByVal poId As Object) As Column
        Get
            If TypeOf poId Is Integer Then Return MyBase.Item(CInt(poId))
            Dim loCol = Find(Function(c) c.UniqueID = CStr(poId))
            If loCol Is Nothing Then Throw New ArgumentException("Column " & poId & " not found")
            Return loCol
        End Get
    End Property
End Class

''' <summary>
''' Rows of cells bound column by column to a DBDataSource or a DataTable. Edits stay in the matrix
''' until flushed, unless SynchronizeDatasource writes them through at once.
''' </summary>
Public Class Matrix
    Inherits ItemSpecific
    Public ReadOnly Columns As New Columns
    Friend ReadOnly Rows As New List(Of Dictionary(Of String, String))
    Friend Selected As New SortedSet(Of Integer)
    Friend Ds As DBDataSource
    Friend Dt As DataTable
    Friend AutoAddColumn As String
    ''' <summary>True while user edits are not yet in the data source.</summary>
    Friend Pending As Boolean
    Public Property AutoSelectRow As Boolean
    Public Property SynchronizeDatasource As Boolean
    Public Property CanDeleteRow As Boolean = True
    Public Property CanCopyRow As Boolean = True
    Public Property CanAddRow As Boolean = True
    Public Property ActiveRow As Integer

    Public ReadOnly Property VisualRowCount As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Empty body, so the selection mode is not kept: selection follows only the pbMulti argument
    ''' of SelectRow, while the real matrix applies the given selection mode.
    ''' </summary>
    Public Sub SetSelectionModeEx(ByVal peMode As BoMatrixSelect, ByVal pbUnused As Boolean)
    End Sub

    ''' <summary>
    ''' Empty body: column widths never change here, while the real matrix resizes its columns to
    ''' fit their contents.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub

    Public Sub SetAutoAddRow(ByVal psColumn As String, ByVal pbOn As Boolean)
        AutoAddColumn = If(pbOn, psColumn, Nothing)
        If pbOn Then AddAutoRow()
    End Sub

    ''' <summary>Adds an empty row unless the last row is still empty.</summary>
    Public Sub AddAutoRow()
        If Rows.Count = 0 OrElse AutoAddColumn Is Nothing OrElse Rows.Last()(AutoAddColumn) <> "" Then
            Rows.Add(Columns.ToDictionary(Function(c) c.UniqueID, Function(c) ""))
        End If
    End Sub

    Public Function GetValue(ByVal psColumn As String, ByVal piRow As Integer) As String
        Return Rows(piRow - 1)(Columns.Item(psColumn).UniqueID)
    End Function

    ''' <summary>
    ''' Always gives a read-only EditText that reads the cell text, whatever the column's kind,
    ''' while the real matrix gives the cell's own control type, such as a ComboBox or CheckBox.
    ''' </summary>
    Public Function GetCellSpecific(ByVal psColumn As String, ByVal piRow As Integer) As Object
        Return New EditText With {.Item = Item, .Getter = Function() GetValue(psColumn, piRow)}
    End Function

    Private Function SourceValue(ByVal poCol As Column, ByVal piRow As Integer) As String
        If Ds IsNot Nothing Then Return Ds.GetValue(poCol.Alias, piRow)
        Return Values.ToText(Dt.GetValue(poCol.Alias, piRow))
    End Function

    Private Sub SetSource(ByVal poCol As Column, ByVal piRow As Integer, ByVal psValue As String)
        If Ds IsNot Nothing Then
            Ds.SetValue(poCol.Alias, piRow, psValue)
        Else
            While Dt.Rows.Count <= piRow
                Dt.Rows.Add(1)
            End While
            Dt.SetValue(poCol.Alias, piRow, psValue)
        End If
    End Sub

    Private Function Bound() As IEnumerable(Of Column)
        Return Columns.Where(Function(c) If(Ds IsNot Nothing, Ds.Fields.ContainsKey(c.Alias), Dt.Table.Columns.Contains(c.Alias)))
    End Function

    Public Sub LoadFromDataSource()
        Rows.Clear() : Selected.Clear() : ActiveRow = 0 : Pending = False
        Dim liCount = If(Ds IsNot Nothing, Ds.Size, If(Dt.IsEmpty, 0, Dt.Rows.Count))
        For i = 0 To liCount - 1
            Rows.Add(Columns.ToDictionary(Function(c) c.UniqueID, Function(c) ""))
            SetLineData(i + 1, i)
        Next
        If AutoAddColumn IsNot Nothing Then AddAutoRow()
    End Sub

    ''' <summary>The matrix rows replace the source rows; empty auto-add rows are left out.</summary>
    Public Sub FlushToDataSource()
        Dim laRows = Rows.Where(Function(r) AutoAddColumn Is Nothing OrElse r(AutoAddColumn) <> "").ToList()
        If Ds IsNot Nothing Then
            While Ds.Size > laRows.Count
                Ds.RemoveRecord(Ds.Size - 1)
            End While
        Else
            While Dt.Table.Rows.Count > laRows.Count
                Dt.Table.Rows.RemoveAt(Dt.Table.Rows.Count - 1)
            End While
            Dt.Placeholder = False
        End If
        For i = 0 To laRows.Count - 1
            For Each loCol In Bound()
                SetSource(loCol, i, laRows(i)(loCol.UniqueID))
            Next
        Next
        Pending = False
    End Sub

    ''' <summary>Matrix line piRow into the source row at its Offset.</summary>
    Public Sub GetLineData(ByVal piRow As Integer)
        Dim liOffset = If(Ds IsNot Nothing, Ds.Offset, Dt.Rows.Offset)
        For Each loCol In Bound()
            SetSource(loCol, liOffset, Rows(piRow - 1)(loCol.UniqueID))
        Next
    End Sub

    ''' <summary>The source row at its Offset into matrix line piRow.</summary>
    Public Sub SetLineData(ByVal piRow As Integer, Optional ByVal piOffset As Integer = -1)
        If piOffset < 0 Then piOffset = If(Ds IsNot Nothing, Ds.Offset, Dt.Rows.Offset)
        For Each loCol In Bound()
            Rows(piRow - 1)(loCol.UniqueID) = SourceValue(loCol, piOffset)
        Next
    End Sub

    Public Sub SelectRow(ByVal piRow As Integer, ByVal pbSelect As Boolean, ByVal pbMulti As Boolean)
        If Not pbMulti Then Selected.Clear()
        If pbSelect Then Selected.Add(piRow) : ActiveRow = piRow Else Selected.Remove(piRow)
    End Sub

    Public Function GetNextSelectedRow(Optional ByVal piAfter As Integer = 0, Optional ByVal peOrder As BoOrderType = BoOrderType.ot_RowOrder) As Integer
        Dim laNext = Selected.Where(Function(r) r > piAfter)
        Return If(laNext.Any, laNext.First, -1)
    End Function

    ''' <summary>A user's edit of one cell: written through when synchronized, else pending.</summary>
    Friend Sub SetCell(ByVal psColumn As String, ByVal piRow As Integer, ByVal psValue As String)
        Rows(piRow - 1)(psColumn) = psValue
        Dim loCol = Columns.Item(psColumn)
        If SynchronizeDatasource AndAlso Bound().Contains(loCol) Then SetSource(loCol, piRow - 1, psValue) Else Pending = True
        If psColumn = AutoAddColumn AndAlso piRow = Rows.Count AndAlso psValue <> "" Then AddAutoRow()
    End Sub

    Friend Sub DeleteRow(ByVal piRow As Integer)
        Rows.RemoveAt(piRow - 1)
        If SynchronizeDatasource Then
            If Ds IsNot Nothing AndAlso piRow <= Ds.Size Then Ds.RemoveRecord(piRow - 1)
            If Dt IsNot Nothing AndAlso piRow <= Dt.Rows.Count Then Dt.Table.Rows.RemoveAt(piRow - 1)
        Else
            Pending = True
        End If
        Selected.Clear()
        If ActiveRow >= piRow Then ActiveRow = 0
    End Sub

    Friend Function Sum(ByVal poCol As Column) As Decimal
        Return Rows.Sum(Function(r) If(IsNumeric(r(poCol.UniqueID)), CDec(Val(r(poCol.UniqueID))), 0D))
    End Function
End Class

Public Class GridColumn
    Public Property UniqueID As String
    Public ReadOnly TitleObject As New ColumnTitle
    Public Property Visible As Boolean = True
    Public Property Editable As Boolean = True
    Public Property AffectsFormMode As Boolean = True
End Class

Public Class GridColumns
    Inherits List(Of GridColumn)

    Default Public Overloads ReadOnly Property Item(ByVal poId As Object) As GridColumn
        Get
            If TypeOf poId Is Integer Then Return MyBase.Item(CInt(poId))
            Return Find(Function(c) c.UniqueID = CStr(poId))
        End Get
    End Property
End Class

Public Class RowHeaders
    Public Property Width As Integer
End Class

Public Class SelectedRows
    Friend ReadOnly List As New List(Of Integer)

    Public Sub Add(ByVal piRow As Integer)
        If Not List.Contains(piRow) Then List.Add(piRow)
    End Sub

    Public Sub Clear()
        List.Clear()
    End Sub

    Public Function Item(ByVal piIndex As Integer, ByVal peOrder As BoOrderType) As Integer
        Return List.OrderBy(Function(r) r).ElementAt(piIndex)
    End Function
End Class

Public Class GridRows
    Friend ReadOnly Grid As Grid
    Public ReadOnly SelectedRows As New SelectedRows

    Friend Sub New(ByVal poGrid As Grid)
        Grid = poGrid
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Grid.Layout.Count
        End Get
    End Property

    Public Function IsLeaf(ByVal piRow As Integer) As Boolean
        Return Grid.Layout(piRow) >= 0
    End Function
End Class

''' <summary>A DataTable shown in rows; CollapseLevel 1 groups by the first column under title rows.</summary>
Public Class Grid
    Inherits ItemSpecific
    Private ioDt As DataTable
    Public Property CollapseLevel As Integer
    Public ReadOnly Columns As New GridColumns
    Public ReadOnly RowHeaders As New RowHeaders
    Public ReadOnly Rows As GridRows

    Public Sub New()
        Rows = New GridRows(Me)
    End Sub

    Public Property DataTable As DataTable
        Get
            Return ioDt
        End Get
        Set(ByVal value As DataTable)
            ioDt = value
            Columns.Clear()
            For Each loCol As System.Data.DataColumn In value.Table.Columns
                Dim loGridCol As New GridColumn With {.UniqueID = loCol.ColumnName}
                loGridCol.TitleObject.Caption = loCol.ColumnName
                Columns.Add(loGridCol)
            Next
        End Set
    End Property

    ''' <summary>Per grid row: the DataTable row of a leaf, or -1 for a group title.</summary>
    Friend Function Layout() As List(Of Integer)
        Dim laRows As New List(Of Integer)
        If ioDt Is Nothing OrElse ioDt.IsEmpty Then Return laRows
        Dim lsGroup As String = Nothing
        For i = 0 To ioDt.Rows.Count - 1
            Dim lsKey = Values.ToText(ioDt.GetValue(0, i))
            If CollapseLevel > 0 AndAlso lsKey <> lsGroup Then laRows.Add(-1) : lsGroup = lsKey
            laRows.Add(i)
        Next
        Return laRows
    End Function

    Public Function GetDataTableRowIndex(ByVal piRow As Integer) As Integer
        Dim laRows = Layout()
        Return If(piRow >= 0 AndAlso piRow < laRows.Count, laRows(piRow), -1)
    End Function

    ''' <summary>
    ''' Empty body: grid column widths never change here, while the real grid resizes its columns to
    ''' fit their contents.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub
End Class
