' Edits a record of the @C2020 table and, before each add or update, test-runs its SQL text when
' U_Source is "2". Form creation binds the controls and data sources, and the resize, double-click
' and save handlers all depend on those bindings. Double-clicking a row of the side matrix pastes
' that row's Code value at the current focus. CheckSQL runs the SQL through the scratch DataTable
' TempSQL. It cancels the save unless the result has exactly two columns, named Woentry and Qty.
Imports boUIExt

''' <summary>
''' 维护视图结构
''' </summary>
Public NotInheritable Class C2020
    Inherits FormExt

    Private ioRec_01 As Rectangle
    Private WithEvents ioMtx_20 As Matrix

    Private WithEvents ioMenu_New As MenuItem

    Private WithEvents ioEdtGetSQL As EditText
    Private WithEvents ioEdtLinkSQL As EditText
    Private ioUds_ShowType As UserDataSource
    Private iodbds_C2020 As DBDataSource

    Private ioDt_Exec As DataTable

    ''' <summary>
    ''' Runs only after creation, so every field below stays Nothing until this handler finishes;
    ''' ShowType starts at "1".
    ''' </summary>
    Private Sub C2020_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If Not BeforeAction Then
            ioRec_01 = GetItemSpecific("13")
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ioMtx_20.LoadFromDataSource()
            iodbds_C2020 = MyForm.DataSources.DBDataSources.Item("@C2020")
            ioMenu_New = MyForm.LinkSystemMenu("1282")
            ioUds_ShowType = MyForm.DataSources.UserDataSources.Item("ShowType")
            ioUds_ShowType.ValueEx = "1"

            ' TempSQL is the scratch table that CheckSQL runs the stored SQL into, so the returned
            ' column layout can be inspected.
            ioDt_Exec = MyForm.DataSources.DataTables.Add("TempSQL")

            ioEdtGetSQL = GetItemSpecific("GetSql")
            ioEdtLinkSQL = GetItemSpecific("LinkSql")

            ' Shows pane 1 so the form opens on the first folder.
            GetItemSpecific("Fld1").SetPane(1, True)
            GetItemSpecific("Fld1").Select()


        End If

    End Sub

    ''' <summary>
    ''' After the linked system menu 1282 has run, the matrix is reloaded so its rows match the data
    ''' source again.
    ''' </summary>
    Private Sub ioMenu_New_On_Click(ByVal pVal As MenuEvent, ByRef BubbleEvent As Boolean) Handles ioMenu_New.On_Click

        If Not pVal.BeforeAction Then
            ioMtx_20.LoadFromDataSource()
        End If
    End Sub

    Private Sub C2020_On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        If Not pVal.BeforeAction Then
            ' Rectangle 13 fills the form less 30 across and 140 down; the SQL edit and the matrix
            ' are laid out inside it.
            ioRec_01.Item.Width = MyForm.Width - 30
            ioRec_01.Item.Height = MyForm.Height - 140
            Dim iWid As Integer = ioRec_01.Item.Width

            Dim ioItem As Item = GetItem("18")

            ioEdtGetSQL.Item.Top = ioItem.Top + ioItem.Height + 4
            ioEdtGetSQL.Item.Height = ioRec_01.Item.Height - 30
            ' The edit leaves 140 of the rectangle's width: 120 for the matrix, a 5 gap and a 15
            ' margin. Example: form width 800 gives a rectangle of 770 and an edit of 630, and the
            ' matrix then starts 635 to the right of the edit's left edge.
            ioEdtGetSQL.Item.Width = iWid - 140


            ioMtx_20.Item.Width = 120
            ioMtx_20.Item.Left = ioEdtGetSQL.Item.Left + ioEdtGetSQL.Item.Width + 5
            ioMtx_20.Item.Top = ioEdtGetSQL.Item.Top
            ioMtx_20.Item.Height = ioEdtGetSQL.Item.Height
            ioMtx_20.AutoResizeColumns()

        End If
    End Sub

    Private Sub ioMtx_20_On_DoubleClick(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_DoubleClick
        If Not pVal.BeforeAction Then

            ' Row 0 is skipped because matrix data rows are numbered from 1.
            If pVal.Row <> 0 Then
                Dim ioEdt As EditText = ioMtx_20.GetCellSpecific("Code", pVal.Row)
                Dim strTxt = ioEdt.Value
                If Not String.IsNullOrEmpty(strTxt) Then
                    ' The value goes through the clipboard so that Ctrl+V from SendKeys pastes the
                    ' Code into whichever control has focus; this replaces the user's clipboard
                    ' contents.
                    System.Windows.Forms.Clipboard.SetText(strTxt)

                    MyApplication.SendKeys("^V")
                End If
            End If
        End If
    End Sub

    Private Sub C2020_On_FormData_Add(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Add
        ' Runs before the add, so setting BubbleEvent to False stops the record from being
        ' written.
        If pVal.BeforeAction Then
            If Not CheckSQL() Then
                BubbleEvent = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True without running anything when the trimmed U_Source is not "2". Example: "select
    ''' DocEntry as WoEntry, Quantity as Qty from T where DocEntry={0}" becomes "...DocEntry=0". It
    ''' runs, returns two columns named WoEntry and Qty, and passes.
    ''' </summary>
    Private Function CheckSQL() As Boolean
        Try
            Dim strTxt As String
            Dim strSrc As String = iodbds_C2020.GetValue("U_Source", 0)
            If Not String.IsNullOrEmpty(strSrc) Then
                strSrc = strSrc.Trim
            End If
            If strSrc = "2" Then
                strTxt = iodbds_C2020.GetValue("U_GetSql", 0)
                If Not String.IsNullOrEmpty(strTxt) Then
                    strTxt = strTxt.Trim
                End If
                If String.IsNullOrEmpty(strTxt) Then
                    MyApplication.MessageBox("SQL文本不能为空！")
                    Return False
                End If
                ' Placeholders {0} to {7} get fixed test values: 0, then 19000101 twice, then
                ' empty strings. This lets the text be executed once just to read its column
                ' layout.
                strTxt = strTxt.Replace("{0}", "0")
                strTxt = strTxt.Replace("{1}", "19000101")
                strTxt = strTxt.Replace("{2}", "19000101")
                strTxt = strTxt.Replace("{3}", "")
                strTxt = strTxt.Replace("{4}", "")
                strTxt = strTxt.Replace("{5}", "")
                strTxt = strTxt.Replace("{6}", "")
                strTxt = strTxt.Replace("{7}", "")
                ioDt_Exec.ExecuteQuery(strTxt)
                Dim iCount As Integer = ioDt_Exec.Columns.Count

                If iCount <> 2 Then
                    MyApplication.MessageBox("SQL列数不正确,数据源中只能包括生产订单和数量!")
                    Return False
                End If

                Dim strColName As String = ioDt_Exec.Columns.Item(0).Name
                ' The name checks ignore case, so WOENTRY and woEntry both pass.
                If strColName.ToLower <> "woentry" Then
                    MyApplication.MessageBox("SQL列名称不正确，第一列必须为Woentry(生产订单号)!")
                    Return False
                End If
                strColName = ioDt_Exec.Columns.Item(1).Name
                If strColName.ToLower <> "qty" Then
                    MyApplication.MessageBox("SQL列名称不正确，第二列必须为Qty(数量)!")
                    Return False
                End If
            End If

        Catch ex As Exception
            ' Any failure, including an SQL error from ExecuteQuery, is shown in full and treated
            ' as invalid, so the save is cancelled.
            MyApplication.MessageBox(ex.ToString)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Same gate as for add, so edited SQL is checked again before an update.
    ''' </summary>
    Private Sub C2020_On_FormData_Update(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Update
        If pVal.BeforeAction Then
            If Not CheckSQL() Then
                BubbleEvent = False
            End If
        End If
    End Sub

End Class
