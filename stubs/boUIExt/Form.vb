' Stand-in for the ERP client's form, its data sources and business object, and the form framework's
' FormExt base class. Not the real client: records are read and written in MariaDB through Db.

Public Enum BoFormMode
    ''' <summary>
    ''' Only four modes are defined here; the client's enumeration also has a view mode and a print
    ''' mode.
    ''' </summary>
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_UPDATE_MODE = 2
    fm_ADD_MODE = 3
End Enum

''' <summary>A form's data sources of one kind, by their UID or table name.</summary>
Public Class KeyedSources(Of T)
    Friend ReadOnly List As New Dictionary(Of String, T)

    Public Function Item(ByVal psUid As String) As T
        Return List(psUid)
    End Function

    Public Function [Get](ByVal psUid As String) As T
        Return List(psUid)
    End Function
End Class

Public Class DataTables
    Inherits KeyedSources(Of DataTable)

    Public Function Add(ByVal psUid As String) As DataTable
        List(psUid) = New DataTable(psUid)
        Return List(psUid)
    End Function
End Class

Public Class FormDataSources
    Public ReadOnly DataTables As New DataTables
    Public ReadOnly DBDataSources As New KeyedSources(Of DBDataSource)
    Public ReadOnly UserDataSources As New KeyedSources(Of UserDataSource)
End Class

''' <summary>
''' The form's business object: a header table and its line tables (kind "master" keyed by Code,
''' "document" keyed by DocEntry), or every row of one table edited in a matrix (kind "rows").
''' </summary>
Public Class BusinessObject
    Friend ReadOnly Form As Form
    Friend ReadOnly Kind As String
    Friend ReadOnly Header As DBDataSource
    Friend ReadOnly Lines As New List(Of DBDataSource)

    Friend Sub New(ByVal poForm As Form, ByVal poDef As XElement)
        Form = poForm
        Kind = poDef.@kind
        Header = Form.DataSources.DBDataSources.Item(poDef.@header)
        For Each lsLine In If(poDef.@lines, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Lines.Add(Form.DataSources.DBDataSources.Item(lsLine))
        Next
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return If(Kind = "document", "DocEntry", "Code")
        End Get
    End Property

    ''' <summary>Loads the record with this key and raises On_FormData_Load; False when none.</summary>
    Public Function GetByKey(ByVal psKey As String) As Boolean
        Dim loHeader = Db.Exec("SELECT * FROM `" & Header.TableName & "` WHERE `" & Key & "`=@p0", psKey)
        If loHeader.Rows.Count = 0 Then Return False
        If Not Form.FireData("Load", True) Then Return False
        Header.LoadRows(loHeader)
        For Each loLine In Lines
            loLine.LoadRows(Db.Exec("SELECT * FROM `" & loLine.TableName & "` WHERE `" & Key & "`=@p0 ORDER BY LineId", psKey))
        Next
        Form.LoadMatrices()
        Form.Mode = BoFormMode.fm_OK_MODE
        Form.FireData("Load", False)
        Return True
    End Function

    Friend Sub Clear()
        Header.Clear() : Header.InsertRecord(0)
        For Each loLine In Lines
            loLine.Clear()
        Next
        Form.LoadMatrices()
    End Sub

    Friend Sub LoadRows()
        Header.Query()
        Form.LoadMatrices()
    End Sub

    ''' <summary>Inserts (or rewrites) the header and its lines in one transaction.</summary>
    Friend Sub Write(ByVal pbNew As Boolean)
        Db.InTransaction(
            Sub()
            If Kind = "rows" Then
                Db.Exec("DELETE FROM `" & Header.TableName & "`")
                For i = 0 To Header.Size - 1
                    If Header.GetValue("Code", i) <> "" Then Header.InsertRow(i)
                Next
            Else
                Dim lsKey = Header.GetValue(Key, 0)
                If pbNew AndAlso Kind = "document" Then
                    lsKey = Db.Exec("SELECT IFNULL(MAX(DocEntry),0)+1 FROM `" & Header.TableName & "`").Rows(0)(0).ToString()
                    Header.SetValue("DocEntry", 0, lsKey)
                    If Header.GetValue("DocNum", 0) = "" Then Header.SetValue("DocNum", 0, lsKey)
                    If Header.GetValue("Status", 0) = "" Then Header.SetValue("Status", 0, "O")
                End If
                If Not pbNew Then Db.Exec("DELETE FROM `" & Header.TableName & "` WHERE `" & Key & "`=@p0", lsKey)
                Header.InsertRow(0)
                For Each loLine In Lines
                    Db.Exec("DELETE FROM `" & loLine.TableName & "` WHERE `" & Key & "`=@p0", lsKey)
                    For i = 0 To loLine.Size - 1
                        loLine.SetValue(Key, i, lsKey)
                        loLine.SetValue("LineId", i, CStr(i + 1))
                        loLine.InsertRow(i)
                    Next
                Next
            End If
            End Sub)
    End Sub

    ''' <summary>The key of the first record whose header fields match the values typed in find mode.</summary>
    Friend Function FindKey() As String
        Dim lsWhere = "1=1"
        Dim laValues As New List(Of Object)
        For Each loItem In Form.ItemList.Where(Function(i) i.Table = Header.TableName AndAlso i.Value <> "")
            lsWhere &= " AND `" & loItem.Alias & "`=@p" & laValues.Count
            laValues.Add(loItem.Value)
        Next
        Dim loRows = Db.Exec("SELECT `" & Key & "` FROM `" & Header.TableName & "` WHERE " & lsWhere & " ORDER BY `" & Key & "` LIMIT 1", laValues.ToArray())
        Return If(loRows.Rows.Count = 0, Nothing, loRows.Rows(0)(0).ToString())
    End Function

    ''' <summary>The key next to the current one: menus 1288 (next), 1289 (previous), 1290 (first), 1291 (last).</summary>
    Friend Function BrowseKey(ByVal psMenu As String) As String
        Dim lsCur = Header.GetValue(Key, 0)
        Dim lsSql = "SELECT `" & Key & "` FROM `" & Header.TableName & "` "
        Select Case psMenu
            Case "1288" : lsSql &= "WHERE `" & Key & "`>@p0 ORDER BY 1 LIMIT 1"
            Case "1289" : lsSql &= "WHERE `" & Key & "`<@p0 ORDER BY 1 DESC LIMIT 1"
            Case "1290" : lsSql &= "ORDER BY 1 LIMIT 1"
            Case Else : lsSql &= "ORDER BY 1 DESC LIMIT 1"
        End Select
        Dim loRows = Db.Exec(lsSql, If(Kind = "document", CObj(Val(lsCur)), lsCur))
        Return If(loRows.Rows.Count = 0, Nothing, loRows.Rows(0)(0).ToString())
    End Function
End Class

Public Class Form
    Public ReadOnly UniqueID As String
    Public ReadOnly Params As FormParams
    Public ReadOnly DataSources As New FormDataSources
    Public Property Title As String
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property PaneLevel As Integer = 1
    Public Property BusinessObject As BusinessObject
    Friend ReadOnly App As Application
    Friend Ext As FormExt
    Friend ReadOnly ItemList As New List(Of Item)
    Friend ReadOnly LinkedMenus As New Dictionary(Of String, MenuItem)
    ''' <summary>Choose-from-list: its table and the key field the user picks by.</summary>
    Friend ReadOnly ChooseLists As New Dictionary(Of String, Tuple(Of String, String))
    Private ieMode As BoFormMode = BoFormMode.fm_OK_MODE

    Friend Sub New(ByVal poApp As Application, ByVal psUid As String, ByVal poParams As FormCreationParams)
        App = poApp
        UniqueID = psUid
        Params = poParams.Params
    End Sub

    ''' <summary>Builds data sources and items from the definition; a business object opens in add mode.</summary>
    Friend Sub Build(ByVal poDef As XElement)
        Title = poDef.@title
        Width = Val(If(poDef.@width, "800")) : Height = Val(If(poDef.@height, "600"))
        For Each loDs In poDef.Elements("dbdatasource")
            DataSources.DBDataSources.List(loDs.@table) = New DBDataSource(loDs.@table)
        Next
        For Each loUds In poDef.Elements("userdatasource")
            DataSources.UserDataSources.List(loUds.@uid) = New UserDataSource
        Next
        For Each loDtDef In poDef.Elements("datatable")
            Dim loDt = DataSources.DataTables.Add(loDtDef.@uid)
            If loDtDef.@query IsNot Nothing Then
                loDt.ExecuteQuery(loDtDef.@query)
                Continue For
            End If
            For Each loCol In loDtDef.Elements("column")
                loDt.Columns.Add(loCol.@uid, Type.GetType("System." & If(loCol.@type, "String")))
            Next
            For Each loRowDef In loDtDef.Elements("row")
                loDt.Rows.Add(1)
                For Each loAttr In loRowDef.Attributes()
                    loDt.SetValue(loAttr.Name.LocalName, loDt.Rows.Count - 1, loAttr.Value)
                Next
            Next
        Next
        For Each loCfl In poDef.Elements("chooselist")
            ChooseLists(loCfl.@uid) = Tuple.Create(loCfl.@table, loCfl.@key)
        Next
        For Each loDef In poDef.Elements("item")
            Dim loItem As New Item(Me, loDef)
            Select Case loItem.Type
                Case "button" : loItem.Specific = New Button
                Case "edit", "extedit", "static" : loItem.Specific = New EditText
                Case "combo" : loItem.Specific = New ComboBox
                Case "checkbox" : loItem.Specific = New CheckBox
                Case "folder" : loItem.Specific = New Folder With {.Group = If(loDef.@group, "1"), .Pane = Val(loDef.@opens)}
                Case "matrix"
                    Dim loMtx As New Matrix
                    For Each loCol In loDef.Elements("column")
                        loMtx.Columns.Add(New Column(loCol))
                    Next
                    If loItem.Table IsNot Nothing Then loMtx.Ds = DataSources.DBDataSources.Item(loItem.Table) Else loMtx.Dt = DataSources.DataTables.Item(loDef.@datatable)
                    loItem.Table = Nothing
                    loItem.Specific = loMtx
                Case "grid" : loItem.Specific = New Grid
                Case Else : loItem.Specific = New Rectangle
            End Select
            loItem.Specific.Item = loItem
            ItemList.Add(loItem)
        Next
        If poDef.Element("object") IsNot Nothing Then
            BusinessObject = New BusinessObject(Me, poDef.Element("object"))
            If BusinessObject.Kind = "rows" Then
                BusinessObject.LoadRows()
            Else
                BusinessObject.Clear()
                ieMode = BoFormMode.fm_ADD_MODE
            End If
        End If
    End Sub

    Public Property Mode As BoFormMode
        Get
            Return ieMode
        End Get
        Set(ByVal value As BoFormMode)
            If value = ieMode Then Return
            Dim lbBubble = True
            If Ext IsNot Nothing Then Ext.FireModeChange(True, value, lbBubble)
            If Not lbBubble Then Return
            ieMode = value
            App.Host.Print("mode " & UniqueID & ": " & value.ToString())
            If Ext IsNot Nothing Then Ext.FireModeChange(False, value, lbBubble)
        End Set
    End Property

    Public Function LinkSystemMenu(ByVal psMenu As String) As MenuItem
        If Not LinkedMenus.ContainsKey(psMenu) Then LinkedMenus(psMenu) = New MenuItem
        Return LinkedMenus(psMenu)
    End Function

    ''' <summary>
    ''' This does nothing in this stub, whereas in the client a frozen form is not redrawn until it
    ''' is unfrozen.
    ''' </summary>
    Public Sub Freeze(ByVal pbFreeze As Boolean)
    End Sub

    ''' <summary>
    ''' The form is dropped from the open forms without raising any close or unload event, whereas
    ''' the client raises those events when a form closes.
    ''' </summary>
    Public Sub Close()
        App.Forms.Remove(Me)
        App.Host.Print("form " & UniqueID & " closed")
    End Sub

    Public Function Items(ByVal psUid As String) As Item
        Dim loItem = ItemList.Find(Function(i) i.UniqueID = psUid)
        If loItem Is Nothing Then Throw New ArgumentException("No item " & psUid & " on form " & UniqueID)
        Return loItem
    End Function

    ''' <summary>The matrices bound to the business object's tables.</summary>
    Private Iterator Function ObjectMatrices() As IEnumerable(Of Matrix)
        For Each loItem In ItemList
            Dim loMtx = TryCast(loItem.Specific, Matrix)
            If loMtx IsNot Nothing AndAlso loMtx.Ds IsNot Nothing AndAlso (loMtx.Ds Is BusinessObject.Header OrElse BusinessObject.Lines.Contains(loMtx.Ds)) Then Yield loMtx
        Next
    End Function

    Friend Sub LoadMatrices()
        For Each loMtx In ObjectMatrices()
            loMtx.LoadFromDataSource()
        Next
    End Sub

    ''' <summary>The form's item event (On_Item_Event); False when cancelled.</summary>
    Friend Function FireItemEvent(ByVal pVal As ItemEvent) As Boolean
        Dim lbBubble = True
        If Ext IsNot Nothing Then Ext.FireItemEvent(UniqueID, pVal, lbBubble)
        Return lbBubble
    End Function

    Friend Function FireData(ByVal psEvent As String, ByVal pbBefore As Boolean) As Boolean
        If Ext Is Nothing Then Return True
        Dim loInfo As New BusinessObjectInfo With {.BeforeAction = pbBefore}
        Dim lbBubble = True
        Select Case psEvent
            Case "Add" : Ext.FireAdd(loInfo, lbBubble)
            Case "Update" : Ext.FireUpdate(loInfo, lbBubble)
            Case Else : Ext.FireLoad(loInfo, lbBubble)
        End Select
        Return lbBubble
    End Function

    ''' <summary>Button "1": find, add or update by mode; OK mode saves nothing. True when it went through.</summary>
    Friend Function ButtonOne() As Boolean
        If BusinessObject Is Nothing Then Return True
        Select Case Mode
            Case BoFormMode.fm_FIND_MODE
                Dim lsKey = BusinessObject.FindKey()
                If lsKey Is Nothing Then App.SetStatusBarMessage("没有找到匹配的记录") : Return False
                Return BusinessObject.GetByKey(lsKey)
            Case BoFormMode.fm_ADD_MODE, BoFormMode.fm_UPDATE_MODE
                Dim lbNew = Mode = BoFormMode.fm_ADD_MODE AndAlso BusinessObject.Kind <> "rows"
                For Each loMtx In ObjectMatrices().Where(Function(m) m.Pending)
                    loMtx.FlushToDataSource()
                Next
                Dim loRaise = If(lbNew, "Add", "Update")
                If Not FireData(loRaise, True) Then Return False
                Try
                    BusinessObject.Write(lbNew)
                Catch ex As Exception
                    App.SetStatusBarMessage(ex.Message)
                    Return False
                End Try
                Mode = BoFormMode.fm_OK_MODE
                If Not lbNew Then LoadMatrices()
                FireData(loRaise, False)
        End Select
        Return True
    End Function

    ''' <summary>A system menu on this form: 1281 find, 1282 add, 1288-1291 browse.</summary>
    Friend Sub SystemMenu(ByVal psMenu As String)
        Dim loLinked As MenuItem = Nothing
        LinkedMenus.TryGetValue(psMenu, loLinked)
        If loLinked IsNot Nothing AndAlso Not loLinked.Fire(True) Then Return
        If BusinessObject IsNot Nothing AndAlso BusinessObject.Kind <> "rows" Then
            Select Case psMenu
                Case "1281" : BusinessObject.Clear() : Mode = BoFormMode.fm_FIND_MODE
                Case "1282" : BusinessObject.Clear() : Mode = BoFormMode.fm_ADD_MODE
                Case "1288", "1289", "1290", "1291"
                    Dim lsKey = BusinessObject.BrowseKey(psMenu)
                    If lsKey IsNot Nothing Then BusinessObject.GetByKey(lsKey)
            End Select
        End If
        If loLinked IsNot Nothing Then loLinked.Fire(False)
    End Sub
End Class

''' <summary>The form framework's base class: the add-on's form classes inherit it and handle its events.</summary>
Public Class FormExt
    Public MyForm As Form
    Public MyApplication As Application

    Public Event On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean)
    Public Event On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event On_Form_ModeChange(ByVal BeforeAction As Boolean, ByVal Mode As BoFormMode, ByRef BubbleEvent As Boolean)
    Public Event On_FormData_Add(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event On_FormData_Update(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event On_FormData_Load(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event On_Item_Event(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean)

    Friend Sub FireCreate(ByVal pbBefore As Boolean, ByVal poParams As FormCreationParams, ByRef pbBubble As Boolean)
        RaiseEvent On_Form_Create(pbBefore, poParams, pbBubble)
    End Sub

    Friend Sub FireResize(ByVal pVal As ItemEvent, ByRef pbBubble As Boolean)
        RaiseEvent On_Form_Resize(MyForm.UniqueID, pVal, pbBubble)
    End Sub

    Friend Sub FireModeChange(ByVal pbBefore As Boolean, ByVal peMode As BoFormMode, ByRef pbBubble As Boolean)
        RaiseEvent On_Form_ModeChange(pbBefore, peMode, pbBubble)
    End Sub

    Friend Sub FireAdd(ByVal pVal As BusinessObjectInfo, ByRef pbBubble As Boolean)
        RaiseEvent On_FormData_Add(pVal, pbBubble)
    End Sub

    Friend Sub FireUpdate(ByVal pVal As BusinessObjectInfo, ByRef pbBubble As Boolean)
        RaiseEvent On_FormData_Update(pVal, pbBubble)
    End Sub

    Friend Sub FireLoad(ByVal pVal As BusinessObjectInfo, ByRef pbBubble As Boolean)
        RaiseEvent On_FormData_Load(pVal, pbBubble)
    End Sub

    Friend Sub FireItemEvent(ByVal psForm As String, ByVal pVal As ItemEvent, ByRef pbBubble As Boolean)
        RaiseEvent On_Item_Event(psForm, pVal, pbBubble)
    End Sub

    Protected Function GetItem(ByVal psUid As String) As Item
        Return MyForm.Items(psUid)
    End Function

    Protected Function GetItemSpecific(ByVal psUid As String) As Object
        Return MyForm.Items(psUid).Specific
    End Function

    Protected Function MessageBox(ByVal psId As String, ByVal psText As String, Optional ByVal poUnused As Object = Nothing, Optional ByVal piDefault As Integer = 1,
                                  Optional ByVal psBtn1 As String = "是", Optional ByVal psBtn2 As String = "否", Optional ByVal psBtn3 As String = "") As Integer
        If psBtn1 = "" AndAlso psBtn2 = "" Then psBtn1 = "确定"
        Return MyApplication.MessageBox(psText, piDefault, psBtn1, psBtn2, psBtn3)
    End Function

    Protected Sub SetStatusBarMessage(ByVal psId As String, ByVal psText As String, Optional ByVal poUnused As Object = Nothing, Optional ByVal piSeconds As Integer = 0,
                                      Optional ByVal peType As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        MyApplication.SetStatusBarMessage(psText)
    End Sub
End Class
