Imports boUIExt
''' <summary>
''' 参数设置
''' </summary>
Public NotInheritable Class C2060
    Inherits FormExt
    ''' <summary>
    ''' Keeps one settings record with Code "C2"; the form creates it on first open.
    ''' </summary>
    Private ioRec_01 As Rectangle
    Private WithEvents ioMtx_20 As Matrix

    Private WithEvents ioMenu_New As MenuItem
    Private WithEvents ioEdtSQLTxt As EditText
    Private ioBtn_OK As Button

    Private ioDs_C2060 As DBDataSource

    Private ioDt_Exec As DataTable

    Private ibMessage As Boolean


    Private Sub C2060_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If Not BeforeAction Then
            ' Item "13" is the rectangle that frames the layout; the resize handler sizes it first
            ' and derives every other size from it.
            ioRec_01 = GetItemSpecific("13")
            ioBtn_OK = GetItemSpecific("1")
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ' Single selection without multi-select, so a double-click works on exactly one row.
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ioMenu_New = MyForm.LinkSystemMenu("1282")
            ioEdtSQLTxt = GetItemSpecific("SQLTxt")

            ' Scratch table that CheckSQL uses to run the user's SQL as a test query.
            ioDt_Exec = MyForm.DataSources.DataTables.Add("TempSQL")
            ioDs_C2060 = MyForm.DataSources.DBDataSources.Item("@C2060")

            ' Looks up the "C2" record.
            ioDs_C2060.Clear()
            ' One condition, Code = "C2", reused for each query below so every lookup returns the
            ' same single settings row.
            Dim ioCons As Conditions
            ioCons = MyApplication.CreateObject(BoCreatableObjectType.cot_Conditions)
            Dim ioCon As Condition
            ioCon = ioCons.Add()
            ioCon.Alias = "Code"
            ioCon.Operation = BoConditionOperation.co_EQUAL
            ioCon.CondVal = "C2"

            ioDs_C2060.Query(ioCons)
            ' No record: put the form in add mode, set the code and press OK so the record is
            ' saved. Then return to OK mode and query again so the form shows the stored row.
            If ioDs_C2060.Size <= 0 Then
                '查询不到数据则添加

                ibMessage = False
                ' When the form is already in OK mode it stays there, and the click below presses
                ' OK in that mode.
                If MyForm.Mode <> BoFormMode.fm_OK_MODE Then
                    MyForm.Mode = BoFormMode.fm_ADD_MODE
                End If
                ' Row 0 of the just-cleared data source carries the new key; pressing OK then
                ' saves it like a user would.
                ioDs_C2060.SetValue("Code", 0, "C2")
                ioBtn_OK.Item.Click(BoCellClickType.ct_Regular)

                MyForm.Mode = BoFormMode.fm_OK_MODE
                ioDs_C2060.Query(ioCons)
                ibMessage = True
            Else
                ibMessage = True
                MyForm.Mode = BoFormMode.fm_OK_MODE
                ioDs_C2060.Query(ioCons)

            End If

            ' Loaded only after the final query, so the matrix shows rows from the stored record
            ' rather than from the empty add-mode buffer.
            ioMtx_20.LoadFromDataSource()
            GetItemSpecific("Fld1").SetPane(1, True)
            GetItemSpecific("Fld2").SetPane(2, True)
            GetItemSpecific("Fld1").Select()


        End If

    End Sub

    Private Sub ioMenu_New_On_Click(ByVal pVal As MenuEvent, ByRef BubbleEvent As Boolean) Handles ioMenu_New.On_Click

        If Not pVal.BeforeAction Then
            ' Runs after the menu action, so the matrix is rebuilt from whatever the data source
            ' holds once the action has finished.
            ioMtx_20.LoadFromDataSource()
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the query form, but with a 100 px bottom margin and the text box 8 px below
    ''' Fld1.
    ''' </summary>
    Private Sub C2060_On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        If Not pVal.BeforeAction Then
            ' Worked example: an 800 x 600 form gives a 770 x 500 rectangle, a text box 470 high
            ' and 630 wide, and the matrix starting 635 px right of the text box's left edge with
            ' width 120, so 630 + 5 + 120 = 755 fits inside 770.
            ioRec_01.Item.Width = MyForm.Width - 30
            ioRec_01.Item.Height = MyForm.Height - 100
            Dim iWid As Integer = ioRec_01.Item.Width

            Dim ioItem As Item = GetItem("Fld1")

            ioEdtSQLTxt.Item.Top = ioItem.Top + ioItem.Height + 8
            ioEdtSQLTxt.Item.Height = ioRec_01.Item.Height - 30
            ioEdtSQLTxt.Item.Width = iWid - 140
            ioMtx_20.Item.Width = 120
            ioMtx_20.Item.Left = ioEdtSQLTxt.Item.Left + ioEdtSQLTxt.Item.Width + 5
            ioMtx_20.Item.Top = ioEdtSQLTxt.Item.Top
            ioMtx_20.Item.Height = ioEdtSQLTxt.Item.Height
            ' Called after the matrix gets its final size so the columns fill the fixed 120 px
            ' width.
            ioMtx_20.AutoResizeColumns()

        End If
    End Sub

    Private Sub ioMtx_20_On_DoubleClick(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_DoubleClick
        If Not pVal.BeforeAction Then

            ' Row 0 is the title row. Empty cells are skipped because Clipboard.SetText rejects an
            ' empty string. The paste replaces the user's clipboard.
            If pVal.Row <> 0 Then
                Dim ioEdt As EditText = ioMtx_20.GetCellSpecific("Code", pVal.Row)
                Dim strTxt = ioEdt.Value
                If Not String.IsNullOrEmpty(strTxt) Then
                    System.Windows.Forms.Clipboard.SetText(strTxt)

                    ' Ctrl+V goes to whichever item has focus, so the double-clicked code is
                    ' pasted there, usually into the SQL text box.
                    MyApplication.SendKeys("^V")
                End If
            End If
        End If
    End Sub

    Private Sub C2060_On_FormData_Update(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Update
        ' The check runs only before the update, so BubbleEvent = False can still cancel it.
        If pVal.BeforeAction Then
            ' Only answer 1 ("是") lets the update through; any other answer cancels it.
            If ibMessage Then
                Dim iRet As Integer = MessageBox("TIW1002", "确定更新此设置！", Nothing, 1, "是", "否", "")
                If iRet <> 1 Then
                    BubbleEvent = False
                End If
            End If

        End If
    End Sub

    Private Function CheckSQL() As Boolean
        Try
            Dim strTxt As String
            ' Reads the SQL text from the data source, not the edit box, so it checks the value
            ' last bound to row 0.
            strTxt = ioDs_C2060.GetValue("U_SQLTxt", 0)
            If Not String.IsNullOrEmpty(strTxt) Then
                strTxt = strTxt.Trim
            End If
            If String.IsNullOrEmpty(strTxt) Then
                MyApplication.MessageBox("SQL文本不能为空！")
                Return False
            End If
            ' Placeholders are filled with sample values so the text can run as a real query: {0}
            ' becomes 0, {1} and {2} become 19000101, and {3} to {7} are removed.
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

            ' Example: "SELECT DocEntry AS Woentry, PlannedQty AS Qty FROM ..." passes this and
            ' the name checks, while adding a third column fails here.
            If iCount <> 2 Then
                MyApplication.MessageBox("SQL列数不正确,数据源中只能包括生产订单和数量!")
                Return False
            End If

            Dim strColName As String = ioDt_Exec.Columns.Item(0).Name
            ' The name check ignores case, so "WOENTRY" or "WoEntry" is accepted.
            If strColName.ToLower <> "woentry" Then
                MyApplication.MessageBox("SQL列名称不正确，第一列必须为Woentry(生产订单号)!")
                Return False
            End If
            strColName = ioDt_Exec.Columns.Item(1).Name
            If strColName.ToLower <> "qty" Then
                MyApplication.MessageBox("SQL列名称不正确，第二列必须为Qty(数量)!")
                Return False
            End If

        Catch ex As Exception
            ' Any failure, including a SQL error from ExecuteQuery, shows the full exception text
            ' and counts as invalid.
            MyApplication.MessageBox(ex.ToString)
            Return False
        End Try
        Return True
    End Function


End Class
