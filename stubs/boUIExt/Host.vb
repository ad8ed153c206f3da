' Stand-in for the ERP client's screen and mouse: the user's actions as host calls, and the console
' that reads them as typed commands (one a line) and prints what changed. Not the real client.

Public Class Host
    Private ReadOnly ioApp As Application
    Private ioOut As IO.TextWriter = IO.TextWriter.Null
    ''' <summary>The focused item (form, item, column, row): where Ctrl+V pastes.</summary>
    Private iaFocus As Tuple(Of String, String, String, Integer)

    Friend Sub New(ByVal poApp As Application)
        ioApp = poApp
    End Sub

    Friend Sub Print(ByVal psText As String)
        ioOut.WriteLine(psText)
    End Sub

    ''' <summary>The form, made the active one.</summary>
    Public Function Form(ByVal psForm As String) As Form
        Dim loForm = ioApp.Forms.Item(psForm)
        ioApp.Forms.Remove(loForm) : ioApp.Forms.Add(loForm)
        Return loForm
    End Function

    Private Function Usable(ByVal psForm As String, ByVal psItem As String) As Item
        Dim loItem = Form(psForm).Items(psItem)
        If Not loItem.Enabled OrElse Not loItem.OnPane Then Throw New InvalidOperationException("item " & psItem & " is disabled or not on this pane")
        Return loItem
    End Function

    ''' <summary>
    ''' Every event built here has ItemChanged set to True, even when the value did not change,
    ''' whereas the real client sets ItemChanged only when the user actually changed the item's
    ''' value.
    ''' </summary>
    Private Function Ev(ByVal poItem As Item, ByVal peType As BoEventTypes, ByVal pbBefore As Boolean, Optional ByVal psCol As String = "", Optional ByVal piRow As Integer = 0) As ItemEvent
        Return New ItemEvent With {.ItemUID = poItem.UniqueID, .EventType = peType, .BeforeAction = pbBefore,
                                   .ColUID = psCol, .Row = piRow, .ActionSuccess = Not pbBefore, .ItemChanged = True}
    End Function

    Private Sub Edited(ByVal poForm As Form)
        If poForm.BusinessObject IsNot Nothing AndAlso poForm.Mode = BoFormMode.fm_OK_MODE Then poForm.Mode = BoFormMode.fm_UPDATE_MODE
    End Sub

    ''' <summary>Opens a form from its menu entry, or runs a system menu (1281, 1282, 1288-1291) on the active form.</summary>
    Public Function Menu(ByVal psMenu As String) As Form
        If ioApp.Menus.ContainsKey(psMenu) Then Return ioApp.Forms.AddEx(New FormCreationParams With {.FormType = psMenu})
        If ioApp.Forms.ActiveForm Is Nothing Then Throw New InvalidOperationException("no active form")
        ioApp.Forms.ActiveForm.SystemMenu(psMenu)
        Return ioApp.Forms.ActiveForm
    End Function

    Public Sub Press(ByVal psForm As String, ByVal psItem As String)
        Dim loItem = Usable(psForm, psItem)
        Dim loSpec = loItem.Specific
        If Not loSpec.Fire(Ev(loItem, BoEventTypes.et_CLICK, True)) Then Return
        loSpec.Fire(Ev(loItem, BoEventTypes.et_CLICK, False))
        If Not loSpec.Fire(Ev(loItem, BoEventTypes.et_ITEM_PRESSED, True)) Then Return
        Dim lbOk = True
        If TypeOf loSpec Is Folder Then
            CType(loSpec, Folder).Select()
        ElseIf TypeOf loSpec Is CheckBox Then
            loItem.Value = If(CType(loSpec, CheckBox).Checked, "N", "Y")
            Edited(loItem.Form)
        ElseIf psItem = "1" Then
            lbOk = loItem.Form.ButtonOne()
        ElseIf psItem = "2" Then
            loItem.Form.Close()
        End If
        Dim loAfter = Ev(loItem, BoEventTypes.et_ITEM_PRESSED, False)
        loAfter.ActionSuccess = lbOk
        loSpec.Fire(loAfter)
    End Sub

    ''' <summary>Types a value into an item (a checkbox: Y or N).</summary>
    Public Sub SetItem(ByVal psForm As String, ByVal psItem As String, ByVal psValue As String)
        Dim loItem = Usable(psForm, psItem)
        If TypeOf loItem.Specific Is CheckBox Then
            If CType(loItem.Specific, CheckBox).Checked <> (psValue = "Y") Then Press(psForm, psItem)
            Return
        End If
        iaFocus = Tuple.Create(psForm, psItem, "", 0)
        If Not loItem.Specific.Fire(Ev(loItem, BoEventTypes.et_CLICK, True)) Then Return
        loItem.Specific.Fire(Ev(loItem, BoEventTypes.et_CLICK, False))
        loItem.Value = psValue
        If loItem.Form.Mode <> BoFormMode.fm_FIND_MODE Then Edited(loItem.Form)
        If loItem.Specific.Fire(Ev(loItem, BoEventTypes.et_VALIDATE, True)) Then loItem.Specific.Fire(Ev(loItem, BoEventTypes.et_VALIDATE, False))
    End Sub

    ''' <summary>Clicks an item, a matrix cell (row from 1) or a grid row header (column RowsHeader).</summary>
    Public Function Click(ByVal psForm As String, ByVal psItem As String, Optional ByVal psCol As String = "", Optional ByVal piRow As Integer = 0) As Boolean
        Dim loItem = Usable(psForm, psItem)
        Dim loSpec = loItem.Specific
        If TypeOf loSpec Is Matrix AndAlso (piRow < 1 OrElse piRow > CType(loSpec, Matrix).Rows.Count) Then Throw New ArgumentException("no row " & piRow & " in " & psItem)
        If Not loSpec.Fire(Ev(loItem, BoEventTypes.et_CLICK, True, psCol, piRow)) Then Return False
        If TypeOf loSpec Is Matrix Then
            Dim loMtx = CType(loSpec, Matrix)
            If piRow <> loMtx.ActiveRow Then
                If Not loSpec.Fire(Ev(loItem, BoEventTypes.et_MATRIX_ROW_CHANGE, True, psCol, loMtx.ActiveRow)) Then Return False
                loMtx.SelectRow(piRow, True, False)
                loSpec.Fire(Ev(loItem, BoEventTypes.et_MATRIX_ROW_CHANGE, False, psCol, piRow))
            End If
            iaFocus = Tuple.Create(psForm, psItem, psCol, piRow)
        ElseIf TypeOf loSpec Is Grid AndAlso psCol = "RowsHeader" Then
            CType(loSpec, Grid).Rows.SelectedRows.Clear()
            CType(loSpec, Grid).Rows.SelectedRows.Add(piRow)
        Else
            iaFocus = Tuple.Create(psForm, psItem, "", 0)
        End If
        loSpec.Fire(Ev(loItem, BoEventTypes.et_CLICK, False, psCol, piRow))
        Return True
    End Function

    Public Sub DoubleClick(ByVal psForm As String, ByVal psItem As String, ByVal psCol As String, ByVal piRow As Integer)
        Dim loItem = Usable(psForm, psItem)
        If loItem.Specific.Fire(Ev(loItem, BoEventTypes.et_DOUBLE_CLICK, True, psCol, piRow)) Then loItem.Specific.Fire(Ev(loItem, BoEventTypes.et_DOUBLE_CLICK, False, psCol, piRow))
    End Sub

    ''' <summary>Types a value into a matrix cell.</summary>
    Public Sub Cell(ByVal psForm As String, ByVal psItem As String, ByVal psCol As String, ByVal piRow As Integer, ByVal psValue As String)
        If Not Click(psForm, psItem, psCol, piRow) Then Return
        Dim loItem = Form(psForm).Items(psItem)
        Dim loMtx = CType(loItem.Specific, Matrix)
        If Not loMtx.Columns.Item(psCol).Editable OrElse Not loMtx.Columns.Item(psCol).Visible Then Throw New InvalidOperationException("column " & psCol & " is not editable")
        loMtx.SetCell(psCol, piRow, psValue)
        Edited(loItem.Form)
        Validate(loItem, psCol, piRow)
    End Sub

    ''' <summary>A matrix cell the user changed: its validate and row validate events, before and after.</summary>
    Private Sub Validate(ByVal poItem As Item, ByVal psCol As String, ByVal piRow As Integer)
        For Each leType In {BoEventTypes.et_VALIDATE, BoEventTypes.et_ROW_VALIDATE}
            If poItem.Specific.Fire(Ev(poItem, leType, True, psCol, piRow)) Then poItem.Specific.Fire(Ev(poItem, leType, False, psCol, piRow))
        Next
    End Sub

    ''' <summary>Picks the record with this key from the choose-from-list of a matrix column.</summary>
    Public Sub Choose(ByVal psForm As String, ByVal psItem As String, ByVal psCol As String, ByVal piRow As Integer, ByVal psKey As String)
        If Not Click(psForm, psItem, psCol, piRow) Then Return
        Dim loForm = Form(psForm)
        Dim loItem = loForm.Items(psItem)
        Dim loMtx = CType(loItem.Specific, Matrix)
        Dim lsCfl = loMtx.Columns.Item(psCol).Cfl
        If lsCfl Is Nothing Then Throw New InvalidOperationException("column " & psCol & " has no choose-from-list")
        Dim laList = loForm.ChooseLists(lsCfl)
        Dim loChosen As New DataTable(lsCfl)
        loChosen.Load(Db.Exec("SELECT * FROM `" & laList.Item1 & "` WHERE `" & laList.Item2 & "`=@p0", psKey))
        If loChosen.IsEmpty Then Throw New ArgumentException("no " & psKey & " in " & laList.Item1)
        Dim loEvent As New ChooseFromListEvent With {.ItemUID = psItem, .ColUID = psCol, .Row = piRow,
                                                     .EventType = BoEventTypes.et_CHOOSE_FROM_LIST, .BeforeAction = True, .SelectedObjects = loChosen}
        If Not loMtx.Fire(loEvent) Then Return
        For Each loCol In loMtx.Columns.Where(Function(c) c.Cfl = lsCfl)
            Dim lsValue = Values.ToText(loChosen.GetValue(loCol.CflField, 0))
            If loMtx.GetValue(loCol.UniqueID, piRow) <> lsValue Then loEvent.ItemChanged = True
            loMtx.SetCell(loCol.UniqueID, piRow, lsValue)
        Next
        Edited(loForm)
        loEvent.BeforeAction = False : loEvent.ActionSuccess = True
        loMtx.Fire(loEvent)
        Validate(loItem, psCol, piRow)
    End Sub

    Public Sub DeleteRow(ByVal psForm As String, ByVal psItem As String, ByVal piRow As Integer)
        Dim loItem = Usable(psForm, psItem)
        Dim loMtx = CType(loItem.Specific, Matrix)
        If Not loMtx.CanDeleteRow OrElse piRow < 1 OrElse piRow > loMtx.Rows.Count Then Throw New InvalidOperationException("row " & piRow & " cannot be deleted")
        If Not loMtx.Fire(Ev(loItem, BoEventTypes.et_ROW_DELETE, True, "", piRow)) Then Return
        loMtx.DeleteRow(piRow)
        Edited(loItem.Form)
        loMtx.Fire(Ev(loItem, BoEventTypes.et_ROW_DELETE, False, "", piRow))
    End Sub

    Public Sub Resize(ByVal psForm As String, ByVal piWidth As Integer, ByVal piHeight As Integer)
        Dim loForm = Form(psForm)
        loForm.Width = piWidth : loForm.Height = piHeight
        If loForm.Ext Is Nothing Then Return
        Dim lbBubble = True
        Dim loEvent As New ItemEvent With {.EventType = BoEventTypes.et_FORM_RESIZE, .BeforeAction = True}
        loForm.Ext.FireResize(loEvent, lbBubble)
        If Not lbBubble Then Return
        loEvent = New ItemEvent With {.EventType = BoEventTypes.et_FORM_RESIZE, .ActionSuccess = True}
        loForm.Ext.FireResize(loEvent, lbBubble)
    End Sub

    ''' <summary>Find mode, the value typed into the item, then "1".</summary>
    Public Sub Find(ByVal psForm As String, ByVal psItem As String, ByVal psValue As String)
        Form(psForm)
        Menu("1281")
        SetItem(psForm, psItem, psValue)
        Press(psForm, "1")
    End Sub

    Public Sub Close(ByVal psForm As String)
        Form(psForm).Close()
    End Sub

    ''' <summary>Ctrl+V: the text goes into the focused item or cell after what it holds.</summary>
    Friend Sub Paste(ByVal psText As String)
        If iaFocus Is Nothing Then Return
        Dim loItem = Form(iaFocus.Item1).Items(iaFocus.Item2)
        If iaFocus.Item4 > 0 Then
            Cell(iaFocus.Item1, iaFocus.Item2, iaFocus.Item3, iaFocus.Item4, CType(loItem.Specific, Matrix).GetValue(iaFocus.Item3, iaFocus.Item4) & psText)
        Else
            SetItem(iaFocus.Item1, iaFocus.Item2, loItem.Value & psText)
        End If
    End Sub

    ''' <summary>The form as the user sees it: mode, pane, status bar, items, matrix columns and rows.</summary>
    Public Function Show(Optional ByVal psForm As String = Nothing) As String
        Dim loForm = If(psForm Is Nothing, ioApp.Forms.ActiveForm, Form(psForm))
        If loForm Is Nothing Then Return "no open form"
        Dim loText As New Text.StringBuilder
        loText.AppendLine("form " & loForm.UniqueID & " " & loForm.Title & " mode " & loForm.Mode.ToString() & " pane " & loForm.PaneLevel & " size " & loForm.Width & "x" & loForm.Height)
        loText.AppendLine("status: " & ioApp.StatusBar.LastOrDefault())
        For Each loItem In loForm.ItemList
            loText.Append(loItem.UniqueID & " [" & loItem.Type & "] " & loItem.Caption & " @" & loItem.Left & "," & loItem.Top & " " & loItem.Width & "x" & loItem.Height)
            If Not loItem.Enabled Then loText.Append(" disabled")
            If Not loItem.OnPane Then loText.Append(" hidden")
            If TypeOf loItem.Specific Is Matrix Then
                Dim loMtx = CType(loItem.Specific, Matrix)
                Dim laCols = loMtx.Columns.Where(Function(c) c.Visible).ToList()
                loText.AppendLine().AppendLine("  # | " & String.Join(" | ", laCols.Select(Function(c) c.UniqueID & ":" & c.TitleObject.Caption)))
                For Each loRow In loMtx.Rows
                    Dim liRow = loMtx.Rows.IndexOf(loRow) + 1
                    loText.AppendLine("  " & If(loMtx.Selected.Contains(liRow), "*", " ") & liRow & " | " & String.Join(" | ", laCols.Select(Function(c) loRow(c.UniqueID))))
                Next
                If laCols.Any(Function(c) c.ColumnSetting.SumType <> BoColumnSumType.bst_None) Then
                    loText.AppendLine("  sum | " & String.Join(" | ", laCols.Select(Function(c) If(c.ColumnSetting.SumType = BoColumnSumType.bst_None, "", Values.ToText(loMtx.Sum(c))))))
                End If
            ElseIf TypeOf loItem.Specific Is Grid Then
                Dim loGrid = CType(loItem.Specific, Grid)
                Dim laCols = loGrid.Columns.Where(Function(c) c.Visible).ToList()
                loText.AppendLine().AppendLine("  # | " & String.Join(" | ", laCols.Select(Function(c) c.UniqueID & ":" & c.TitleObject.Caption)))
                Dim laLayout = loGrid.Layout()
                For i = 0 To laLayout.Count - 1
                    Dim lsMark = If(loGrid.Rows.SelectedRows.List.Contains(i), "*", " ") & i
                    If laLayout(i) < 0 Then
                        loText.AppendLine("  " & lsMark & " == " & Values.ToText(loGrid.DataTable.GetValue(0, laLayout(i + 1))))
                    Else
                        Dim liDtRow = laLayout(i)
                        loText.AppendLine("  " & lsMark & " | " & String.Join(" | ", laCols.Select(Function(c) Values.ToText(loGrid.DataTable.GetValue(c.UniqueID, liDtRow)))))
                    End If
                Next
            ElseIf TypeOf loItem.Specific Is Folder Then
                loText.AppendLine(If(CType(loItem.Specific, Folder).Selected, " selected", ""))
            Else
                loText.AppendLine(If(TypeOf loItem.Specific Is EditText OrElse TypeOf loItem.Specific Is CheckBox, " = " & loItem.Value, ""))
            End If
        Next
        Return loText.ToString()
    End Function

    ''' <summary>Runs one console command; False on quit.</summary>
    Public Function Execute(ByVal psLine As String) As Boolean
        Dim laWords = psLine.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If laWords.Length = 0 OrElse laWords(0).StartsWith("#") Then Return True
        Dim lsRest = Function(n As Integer) String.Join(" ", laWords.Skip(n))
        Select Case laWords(0).ToLower
            Case "menu" : Menu(laWords(1))
            Case "set" : SetItem(laWords(1), laWords(2), lsRest(3))
            Case "cell" : Cell(laWords(1), laWords(2), laWords(3), CInt(laWords(4)), lsRest(5))
            Case "press" : Press(laWords(1), laWords(2))
            Case "click" : Click(laWords(1), laWords(2), If(laWords.Length > 3, laWords(3), ""), If(laWords.Length > 4, CInt(laWords(4)), 0))
            Case "dblclick" : DoubleClick(laWords(1), laWords(2), laWords(3), CInt(laWords(4)))
            Case "choose" : Choose(laWords(1), laWords(2), laWords(3), CInt(laWords(4)), lsRest(5))
            Case "delrow" : DeleteRow(laWords(1), laWords(2), CInt(laWords(3)))
            Case "resize" : Resize(laWords(1), CInt(laWords(2)), CInt(laWords(3)))
            Case "find" : Find(laWords(1), laWords(2), lsRest(3))
            Case "show" : Print(Show(If(laWords.Length > 1, laWords(1), Nothing)))
            Case "close" : Close(laWords(1))
            Case "quit" : Return False
            Case Else
                Print("commands: menu ID | set FORM ITEM VALUE | cell FORM MATRIX COL ROW VALUE | press FORM ITEM | click FORM ITEM [COL ROW] | dblclick FORM ITEM COL ROW | " &
                      "choose FORM MATRIX COL ROW KEY | delrow FORM MATRIX ROW | resize FORM W H | find FORM ITEM VALUE | show [FORM] | close FORM | quit")
        End Select
        Return True
    End Function

    ''' <summary>The console: reads commands until quit or the end of input.</summary>
    Public Sub Run(ByVal poIn As IO.TextReader, ByVal poOut As IO.TextWriter)
        ioOut = poOut
        ioApp.AskUser = Function(psPrompt)
                            poOut.Write(psPrompt) : poOut.Flush()
                            Return poIn.ReadLine()
                        End Function
        Print("menus: " & String.Join(", ", ioApp.Menus.Select(Function(m) m.Key & " " & m.Value)))
        Do
            poOut.Write("> ") : poOut.Flush()
            Dim lsLine = poIn.ReadLine()
            If lsLine Is Nothing Then Exit Do
            Try
                If Not Execute(lsLine) Then Exit Do
            Catch ex As Exception
                Print("error: " & ex.Message)
            End Try
        Loop
    End Sub
End Class
