' A form for a header record and its child lines in which each cost center row in Mtx_30 owns
' detail lines kept in two flat child sources (@C2012 for account lines, @C2011 for code lines).
' The rows for the selected cost center are copied into the DtlAcct and DtlCode tables and
' reloaded into Mtx_40 and Mtx_50 for editing. When the user moves to another cost center row, or
' clicks or focuses any item outside Mtx_30, Mtx_40 and Mtx_50, SaveData first writes the edited
' detail back into the child sources. On entering the new row, LoadData copies that row's detail
' out again. The ibSubtableUpdate flag, set by row validate and row delete in Mtx_40 and Mtx_50,
' decides whether anything is written back. The ODIM dimension list drives the captions and
' visibility of the per-dimension columns in Mtx_20 and Mtx_40.
Imports boUIExt

Public NotInheritable Class C2010
    Inherits FormExt

#Region "components defination"
    ''' <summary>
    ''' Frame around Mtx_10, item "13". The resize handler sizes it from Mtx_10 and splits its
    ''' height between Mtx_30 and the Mtx_40/Mtx_50 pair.
    ''' </summary>
    Private ioRec_01 As Rectangle
    Private WithEvents ioMtx_10 As Matrix
    Private WithEvents ioMtx_20 As Matrix
    Private WithEvents ioMtx_30 As Matrix
    Private WithEvents ioMtx_40 As Matrix
    Private WithEvents ioMtx_50 As Matrix
    Private WithEvents ioSFld_10 As Folder
    Private WithEvents ioSFld_20 As Folder
    Private WithEvents ioFld_30 As Folder
    Private WithEvents ioFld_20 As Folder
    Private WithEvents ioFld_10 As Folder
    Private ioDtTemp As DataTable
    Private ioDtDtlAcct As DataTable
    Private ioDtDtlCode As DataTable
    Private iodbds_C2010 As DBDataSource
    Private iodbds_C2011 As DBDataSource
    Private iodbds_C2012 As DBDataSource
    Private iodbds_C2013 As DBDataSource
    Private WithEvents ioMenu_New As MenuItem
    Private WithEvents ioChx_DstByCC As CheckBox
    Private WithEvents ioCbx_DimCode As ComboBox
    Private WithEvents ioBtn_OK As Button

    ''' <summary>
    ''' Cost center code of the Mtx_30 cell last clicked in the OcrCode column. The after-action
    ''' choose-from-list branch uses it to purge the detail rows of the code being replaced.
    ''' </summary>
    Private isOldCode As String
    Private is_setting_distmethod As String
    ''' <summary>
    ''' Copied into the header's U_DimCode when the DstByCC box is checked on a new single-header
    ''' form.
    ''' </summary>
    Private is_setting_dimcode As String

#End Region

#Region "var defination"

    Private ibSubtableUpdate As Boolean = False '标记费用定性指标值有刷新时才删除作废的数据
    ''' <summary>
    ''' Mtx_30 row that was active just before an update. The OK button handler reselects it once
    ''' the update succeeds, then resets it to 0.
    ''' </summary>
    Private iiMtxActiveRow As Integer
#End Region


#Region "Methods"

#Region "Form Events"

    ''' <summary>
    ''' Runs after the form is built and caches every item, matrix and data source the handlers use.
    ''' Each matrix auto-adds a row keyed on its first entry column and allows single-row selection
    ''' only. The C2SQL table must be added here, before FillODIM and InitODIM read it.
    ''' </summary>
    Private Sub C2010_On_Form_Create(ByVal BeforeAction As Boolean,
                                         ByVal CreationParam As FormCreationParams,
                                         ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If BeforeAction = False Then
            ioRec_01 = GetItemSpecific("13")

            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_10.SetAutoAddRow("Code", True)
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.SetAutoAddRow("AcctCode", True)
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ioMtx_30 = GetItemSpecific("Mtx_30")
            ioMtx_30.SetAutoAddRow("OcrCode", True)
            ioMtx_30.AutoSelectRow = True
            ioMtx_30.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ioMtx_40 = GetItemSpecific("Mtx_40")
            ioMtx_40.SetAutoAddRow("AcctCode", True)
            ioMtx_40.AutoSelectRow = True
            ioMtx_40.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ioMtx_50 = GetItemSpecific("Mtx_50")
            ioMtx_50.SetAutoAddRow("Code", True)
            ioMtx_50.AutoSelectRow = True
            ioMtx_50.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ' C2SQL is a scratch table that FillODIM fills. DtlAcct and DtlCode already exist on
            ' the form and hold the detail of the current cost center only.
            ioDtTemp = MyForm.DataSources.DataTables.Add("C2SQL")
            ioDtDtlAcct = MyForm.DataSources.DataTables.Item("DtlAcct")
            ioDtDtlCode = MyForm.DataSources.DataTables.Item("DtlCode")

            'UDT
            iodbds_C2010 = MyForm.DataSources.DBDataSources.Item("@C2010")
            ' @C2011 receives the code lines and @C2012 the account lines of every cost center,
            ' each row tagged with its owning cost center in U_OcrCode.
            iodbds_C2011 = MyForm.DataSources.DBDataSources.Item("@C2011")
            iodbds_C2012 = MyForm.DataSources.DBDataSources.Item("@C2012")
            iodbds_C2013 = MyForm.DataSources.DBDataSources.Item("@C2013")
            '按钮
            ioBtn_OK = Me.GetItemSpecific("1")

            ioChx_DstByCC = GetItemSpecific("DstByCC")
            ioCbx_DimCode = GetItemSpecific("DimCode")

            ' Linked to the system menu 1282 so that ioMenu_New_On_Click can rerun SetFld on that
            ' menu's click.
            ioMenu_New = MyForm.LinkSystemMenu(1282)
            ' Fld1 and Fld2 show panes 1 and 2, and the sub-folders under Fld3 show panes 3 and 4.
            ' Fld3 has no pane bound here; its Pressed handler sets the pane level by hand.
            GetItemSpecific("Fld1").SetPane(1, True)
            GetItemSpecific("Fld2").SetPane(2, True)
            GetItemSpecific("Fld1").Select()
            ioFld_10 = GetItemSpecific("Fld1")
            ioFld_20 = GetItemSpecific("Fld2")
            ioFld_30 = GetItemSpecific("Fld3")
            ioSFld_10 = GetItemSpecific("SFld_10")
            ioSFld_20 = GetItemSpecific("SFld_20")
            ioSFld_10.SetPane(3, True)
            ioSFld_20.SetPane(4, True)
            '使用管理设置
            Dim oDtTemp As DataTable
            oDtTemp = MyForm.DataSources.DataTables.Get("Setting")
            ' Only the first row of @C2060 is read. With no rows, the two setting fields keep
            ' their default Nothing.
            oDtTemp.ExecuteQuery("select top 1 * from [@C2060]")
            If oDtTemp.IsEmpty = False Then
                is_setting_distmethod = oDtTemp.GetValue("U_DistMtd")
                is_setting_dimcode = oDtTemp.GetValue("U_DimCode")
            End If

            ' The order matters: FillODIM loads the dimension rows into C2SQL and InitODIM then
            ' reads them to set up the columns.
            FillODIM()
            InitODIM()
        End If
    End Sub

    Private Sub C2010_On_Form_ModeChange(ByVal BeforeAction As Boolean,
                                         ByVal Mode As BoFormMode,
                                         ByRef BubbleEvent As Boolean) Handles Me.On_Form_ModeChange
        If BeforeAction = False Then
            If Mode = BoFormMode.fm_ADD_MODE Then
                Call RefreshByItemValue()
            End If
        End If
    End Sub
    Private Sub C2010_On_Form_Resize(ByVal FormUID As String,
                                     ByVal pVal As ItemEvent,
                                     ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        If pVal.BeforeAction = False Then

            ' Worked example: with Mtx_10 at 300 high, the frame becomes 320 and liMtxHeight =
            ' CInt(320 / 3) = CInt(106.67) = 107. Mtx_30 then gets 107, and Mtx_40 and Mtx_50 get
            ' 2 * 107 - 37 = 177.
            ioRec_01.Item.Width = ioMtx_10.Item.Width + 20
            ioRec_01.Item.Height = ioMtx_10.Item.Height + 20

            Dim liMtxHeight As Integer
            liMtxHeight = CInt(ioRec_01.Item.Height / 3)

            ioMtx_30.Item.Height = liMtxHeight
            ioMtx_30.Item.Width = ioMtx_10.Item.Width

            ' Stacks the layout top to bottom: Mtx_30, the two sub-folder tabs 4 below it on one
            ' row, then Mtx_40 4 below the tabs. Mtx_50 shares the same top, height and width as
            ' Mtx_40 because the two sit on alternate panes.
            ioSFld_10.Item.Top = ioMtx_30.Item.Top + ioMtx_30.Item.Height + 4
            ioSFld_20.Item.Top = ioSFld_10.Item.Top

            ioMtx_40.Item.Top = ioSFld_10.Item.Top + ioSFld_10.Item.Height + 4
            ioMtx_40.Item.Height = (liMtxHeight * 2) - 37
            ioMtx_40.Item.Width = ioMtx_10.Item.Width
            ioMtx_50.Item.Top = ioMtx_40.Item.Top
            ioMtx_50.Item.Height = ioMtx_40.Item.Height
            ioMtx_50.Item.Width = ioMtx_40.Item.Width

        End If
    End Sub
#End Region
#Region "DATA Query"
    '查询控件创建后，加载维度编号，名称，是否启用
    Private Sub FillODIM()
        ' Loads every dimension's code, active flag and description into C2SQL. A query failure is
        ' only shown on the status bar, and InitODIM then finds C2SQL without these rows.
        Try
            Dim lsSQLStr As String
            lsSQLStr = " Select DimCode,DimActive,DimDesc  from ODIM "
            ioDtTemp.ExecuteQuery(lsSQLStr)
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString())
        End Try
    End Sub
    '查询控件创建后，控制ocr列显示，同时设置title对应的维度.从ODIM中获得维度代码，名称，应用范围
    Private Sub InitODIM()
        ' Row 0 is checked first so that an empty dimension list leaves every column as designed.
        Try
            If ioDtTemp.IsRowEmpty(0) Then
                Exit Sub
            End If
            Dim lsOcrCode, lsDimCode, lsDimActive, lsDimDesc As String
            Dim lsOcrCodeUID, lsOcrNameUID As String
            Dim liRowCount As Integer
            liRowCount = ioDtTemp.Rows.Count - 1

            Dim ioColAmOcrCode As Column
            Dim ioColAmOcrName As Column
            Dim ioColAmIsUsed As Column
            Dim ioColLiOcrCode As Column
            Dim ioColLiOcrName As Column
            Dim ioColLiIsUsed As Column
            For i As Integer = 0 To liRowCount
                lsDimCode = ioDtTemp.GetValue("DimCode", i)
                lsDimActive = ioDtTemp.GetValue("DimActive", i)
                lsDimDesc = ioDtTemp.GetValue("DimDesc", i)
                ' Column IDs are built from the dimension code, so dimension "1" maps to OcrCode1,
                ' OcrName1 and TrOcr1. These names match the U_OcrCode1..5, U_OcrName1..5 and
                ' U_TrOcr1..5 fields that LoadData and SaveData copy.
                lsOcrCodeUID = "OcrCode" + lsDimCode
                lsOcrNameUID = "OcrName" + lsDimCode
                '费用科目
                ioColAmOcrCode = ioMtx_20.Columns.Item(lsOcrCodeUID)
                ioColAmOcrName = ioMtx_20.Columns.Item(lsOcrNameUID)
                ioColAmIsUsed = ioMtx_20.Columns.Item("TrOcr" + lsDimCode)
                '成本中心费用科目
                ioColLiOcrCode = ioMtx_40.Columns.Item(lsOcrCodeUID)
                ioColLiOcrName = ioMtx_40.Columns.Item(lsOcrNameUID)
                ioColLiIsUsed = ioMtx_40.Columns.Item("TrOcr" + lsDimCode)

                ' Example: a dimension described as "X" gives the captions "XID", "X" and "启用X" on
                ' the code, name and enable columns of both matrices.
                lsOcrCode = lsDimDesc & "ID"

                ioColAmOcrCode.TitleObject.Caption = lsOcrCode
                ioColAmOcrName.TitleObject.Caption = lsDimDesc
                ioColAmIsUsed.TitleObject.Caption = "启用" & lsDimDesc

                ioColLiOcrCode.TitleObject.Caption = lsOcrCode
                ioColLiOcrName.TitleObject.Caption = lsDimDesc
                ioColLiIsUsed.TitleObject.Caption = "启用" & lsDimDesc

                ' Visibility follows DimActive only. Any value other than "Y", including an empty
                ' one, hides all six columns for that dimension.
                If lsDimActive = "Y" Then
                    ioColAmOcrCode.Visible = True
                    ioColAmOcrName.Visible = True
                    ioColAmIsUsed.Visible = True

                    ioColLiOcrCode.Visible = True
                    ioColLiOcrName.Visible = True
                    ioColLiIsUsed.Visible = True

                Else
                    ioColAmOcrCode.Visible = False
                    ioColAmOcrName.Visible = False
                    ioColAmIsUsed.Visible = False

                    ioColLiOcrCode.Visible = False
                    ioColLiOcrName.Visible = False
                    ioColLiIsUsed.Visible = False
                End If
            Next

        Catch ex As Exception
            ' An exception stops the loop, so dimensions after the failing row keep their designed
            ' captions and visibility. The exception is only reported on the status bar.
            MyApplication.SetStatusBarMessage(ex.ToString())
        End Try
    End Sub
#End Region

    Private Sub ioFld_30_On_Pressed(ByVal FormUID As String,
                                     ByVal pVal As ItemEvent,
                                     ByRef BubbleEvent As Boolean) Handles ioFld_30.On_Pressed
        ' Fld3 has no pane of its own, so the pane level is chosen from whichever sub-folder is
        ' selected. With neither selected, it falls back to pane 3 and selects SFld_10 so that the
        ' tab and the pane agree.
        If pVal.BeforeAction = False Then

            If ioSFld_10.Selected = True Then
                MyForm.PaneLevel = 3

            ElseIf ioSFld_20.Selected = True Then
                MyForm.PaneLevel = 4
            Else
                MyForm.PaneLevel = 3
                ioSFld_10.Select()
            End If

        End If
    End Sub

    Private Sub C2010_On_FormData_Load(ByVal pVal As BusinessObjectInfo,
                                       ByRef BubbleEvent As Boolean) Handles Me.On_FormData_Load
        ' After a record loads, the folders are enabled to match its DstByCC flag. The detail
        ' tables are emptied so Mtx_40 and Mtx_50 stay blank until LoadData runs for a chosen cost
        ' center row.
        If pVal.BeforeAction = False Then
            SetFld()
            ioDtDtlAcct.Rows.Clear()
            ioDtDtlCode.Rows.Clear()
            ioMtx_40.LoadFromDataSource()

            ioMtx_50.LoadFromDataSource()
            Call RefreshByItemValue()
        End If
    End Sub

    '设置费用定性指标

    Private Sub SetFld()
        ' Enables either the Fld3 cost center tab or the Fld1/Fld2 tabs, depending on the header's
        ' DstByCC flag. The active tab is moved first whenever the current one is about to be
        ' disabled, so a disabled folder never stays selected.
        Dim lsDstByCC As String
        lsDstByCC = iodbds_C2010.GetValue("U_DstByCC", 0)

        If lsDstByCC = "Y" Then

            ' Enabled and also made editable through the auto-managed attribute, so the
            ' mode-driven item state matches the manual Enabled value.
            ioFld_30.Item.Enabled = True
            ioFld_30.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
            If ioFld_30.Selected = False Then
                ioFld_30.Select()
            End If

            ioFld_20.Item.Enabled = False
            ioFld_10.Item.Enabled = False

            ioFld_20.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_False)
            ioFld_10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_False)
        Else

            ioFld_10.Item.Enabled = True
            ioFld_20.Item.Enabled = True

            ioFld_20.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
            ioFld_10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)

            ' Only moves the selection when Fld3 is the active tab. Otherwise the user's current
            ' choice among Fld1 and Fld2 is kept.
            If ioFld_30.Selected Then
                ioFld_10.Select()
            End If
            ioFld_30.Item.Enabled = False

            ioFld_30.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_False)
        End If
    End Sub

    Private Sub ioMenu_New_On_Click(ByVal pVal As MenuEvent,
                                    ByRef BubbleEvent As Boolean) Handles ioMenu_New.On_Click
        ' Reapplies the folder state after the linked menu has acted, so the tabs match the fresh
        ' header's DstByCC value.
        If pVal.BeforeAction = False Then
            SetFld()
        End If
    End Sub

    Private Sub ioChx_DstByCC_On_Pressed(ByVal FormUID As String,
                                      ByVal pVal As ItemEvent,
                                      ByRef BubbleEvent As Boolean) Handles ioChx_DstByCC.On_Pressed

        ' Runs after the checkbox has toggled, so the header's U_DstByCC already holds the new
        ' value when SetFld reads it.
        If pVal.BeforeAction = False Then

            SetFld()

            ' The default dimension is only changed on a single-header form in add mode. Existing
            ' records keep their stored U_DimCode.
            If iodbds_C2010.Size = 1 AndAlso MyForm.Mode = BoFormMode.fm_ADD_MODE Then
                '按成本分摊模式=成本中心分摊, 增加界面的显示默认值，分摊维度=成本中心
                If ioChx_DstByCC.Checked Then
                    ' When the settings row was missing, is_setting_dimcode is Nothing and is what
                    ' gets written here.
                    iodbds_C2010.SetValue("U_DimCode", is_setting_dimcode)
                Else
                    '按成本分摊模式=管理设置中的默认分摊类型=允许选择时，增加界面的显示默认值，分摊类型=空
                    iodbds_C2010.SetValue("U_DimCode", "")
                End If
            End If
            Call RefreshByItemValue()

        End If

    End Sub

    '输入成本中心，自动加载费用科目、减项科目
    Private Sub ioMtx_30_On_ChooseFromList(ByVal FormUID As String,
                                           ByVal pVal As ChooseFromListEvent,
                                           ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_ChooseFromList
        Dim lsOcrCode As String
        Dim lsOcrCode_1 As String

        Dim liRowCount As Integer

        ' The before-action branch validates the chosen cost center, and the after-action branch
        ' purges the detail tied to the old and new codes once the cell has really changed.
        If pVal.BeforeAction = True Then


            ' Only the first selected object is read. A blank or whitespace-only pick skips the
            ' duplicate check.
            lsOcrCode = pVal.SelectedObjects.GetValue("OcrCode", 0)

            If String.IsNullOrEmpty(lsOcrCode) = False Then
                lsOcrCode = lsOcrCode.Trim()
            End If

            If String.IsNullOrEmpty(lsOcrCode) = False Then

                liRowCount = ioMtx_30.VisualRowCount

                ' Scans the visible rows, which are numbered from 1, skipping the row being
                ' edited. Example: if rows 1 to 3 hold A, B and blank, picking B on row 3 finds B
                ' on row 2 and cancels the selection through BubbleEvent.
                For i As Integer = 1 To liRowCount
                    If i <> pVal.Row Then
                        lsOcrCode_1 = ioMtx_30.GetValue("OcrCode", i)

                        If lsOcrCode_1 = lsOcrCode Then
                            SetStatusBarMessage("TI_P1030005", "已存在成本中心！", , 5, BoStatusBarMessageType.smt_Error)
                            BubbleEvent = False
                            Exit For
                        End If
                    End If
                Next
            End If
        ElseIf pVal.BeforeAction = False And pVal.ItemChanged = True Then

            lsOcrCode = pVal.SelectedObjects.GetValue("OcrCode", 0)

            If String.IsNullOrEmpty(lsOcrCode) = False Then
                lsOcrCode = lsOcrCode.Trim()
            End If

            If String.IsNullOrEmpty(lsOcrCode) = False Then

                Dim lsWhere As String

                ' Removes the account and code lines of both the replaced code in isOldCode and
                ' the new code, so the row begins with no detail. The detail tables are then
                ' cleared and Mtx_40 and Mtx_50 get a fresh empty auto row.
                lsWhere = "[U_OcrCode]=""" & isOldCode & """ or [U_OcrCode]=""" & lsOcrCode & """"
                iodbds_C2011.RemoveRecords(lsWhere)
                iodbds_C2012.RemoveRecords(lsWhere)
                ioMtx_20.LoadFromDataSource()
                ioMtx_10.LoadFromDataSource()

                ioDtDtlAcct.Rows.Clear()
                ioDtDtlCode.Rows.Clear()

                ioMtx_40.LoadFromDataSource()
                ioMtx_50.LoadFromDataSource()

                ioMtx_40.AddAutoRow()
                ioMtx_50.AddAutoRow()

            End If
        End If
    End Sub

    Private Sub ioMtx_30_On_Click(ByVal FormUID As String,
                                           ByVal pVal As ItemEvent,
                                           ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_Click

        ' Before the click is processed, the cell still holds the old value. That value is kept in
        ' isOldCode so the choose-from-list handler can drop that code's detail.
        If pVal.BeforeAction = True And pVal.ColUID = "OcrCode" Then
            isOldCode = ioMtx_30.GetValue("OcrCode", pVal.Row)
        End If

    End Sub
    Private Sub ioMtx_30_On_RowChange(ByVal FormUID As String,
                                      ByVal pVal As ItemEvent,
                                      ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowChange
        ' Before the row change, SaveData writes back the detail being edited; cancelling
        ' BubbleEvent there keeps the user on the row. After the change, LoadData fills the detail
        ' tables for the reported row.
        If pVal.BeforeAction = True Then

            SaveData(pVal.Row, BubbleEvent)
        Else

            LoadData(pVal.Row, BubbleEvent)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds DtlAcct and DtlCode from the child sources for the cost center at liRow. Both
    ''' tables are cleared even when that row's code is blank, so Mtx_40 and Mtx_50 always end up
    ''' showing only the selected center's detail.
    ''' </summary>
    Private Sub LoadData(ByVal liRow As Integer, ByRef BubbleEvent As Boolean)
        Try
            Dim lsOcrCode As String
            Dim lsOcrCode_1 As String
            Dim lsAcctCode_2 As String
            Dim lsCode_2 As String
            Dim liRowCount As Integer
            Dim liRowCount1 As Integer

            lsOcrCode = ioMtx_30.GetValue("OcrCode", liRow)
            If String.IsNullOrEmpty(lsOcrCode) = False Then
                lsOcrCode = lsOcrCode.Trim()
            End If
            ioDtDtlAcct.Rows.Clear()
            ioDtDtlCode.Rows.Clear()
            If String.IsNullOrEmpty(lsOcrCode) = False Then

                ' Mtx_20 edits are pushed into @C2012 first, so the scan reads the current grid
                ' values and not the last loaded ones.
                ioMtx_20.FlushToDataSource()
                Dim liRow2 As Integer = 1
                ' The upper bound is taken once, while rows are removed during the loop. The i >=
                ' Size guard stops the loop once the shrinking source runs out of rows.
                liRowCount = iodbds_C2012.Size - 1

                For i As Integer = 0 To liRowCount
                    If i >= iodbds_C2012.Size Then
                        Exit For
                    End If
                    lsOcrCode_1 = iodbds_C2012.GetValue("U_OcrCode", i)

                    If String.IsNullOrEmpty(lsOcrCode_1) = False Then
                        lsOcrCode_1 = lsOcrCode_1.Trim()
                    End If
                    If String.IsNullOrEmpty(lsOcrCode_1) Then
                        '删除掉OcrCode为空的数据

                        iodbds_C2012.RemoveRecord(i)

                        ' Steps back so the row that moved into slot i after the removal is
                        ' examined next. Example: for codes blank, A and B at Size 3, i=0 removes
                        ' the blank, i becomes -1 and then 0 and reads A, then B is read at 1, and
                        ' at i=2 the guard exits because Size is now 2.
                        i -= 1


                        Continue For
                    Else


                        ' Only rows whose trimmed U_OcrCode equals the selected center are copied.
                        ' The account fields and the five per-dimension triples are copied one by
                        ' one.
                        If lsOcrCode = lsOcrCode_1 Then
                            ioDtDtlAcct.Rows.Add(1)
                            ioDtDtlAcct.Rows.Offset = ioDtDtlAcct.Rows.Count - 1
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_AcctCode", i)
                            ioDtDtlAcct.SetValue("U_AcctCode", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_AcctName", i)
                            ioDtDtlAcct.SetValue("U_AcctName", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_GetBlMd", i)
                            ioDtDtlAcct.SetValue("U_GetBlMd", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_CreateJe", i)
                            ioDtDtlAcct.SetValue("U_CreateJe", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_TrOcr1", i)
                            ioDtDtlAcct.SetValue("U_TrOcr1", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrCode1", i)
                            ioDtDtlAcct.SetValue("U_OcrCode1", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrName1", i)
                            ioDtDtlAcct.SetValue("U_OcrName1", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_TrOcr2", i)
                            ioDtDtlAcct.SetValue("U_TrOcr2", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrCode2", i)
                            ioDtDtlAcct.SetValue("U_OcrCode2", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrName2", i)
                            ioDtDtlAcct.SetValue("U_OcrName2", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_TrOcr3", i)
                            ioDtDtlAcct.SetValue("U_TrOcr3", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrCode3", i)
                            ioDtDtlAcct.SetValue("U_OcrCode3", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrName3", i)
                            ioDtDtlAcct.SetValue("U_OcrName3", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_TrOcr4", i)
                            ioDtDtlAcct.SetValue("U_TrOcr4", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrCode4", i)
                            ioDtDtlAcct.SetValue("U_OcrCode4", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrName4", i)
                            ioDtDtlAcct.SetValue("U_OcrName4", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_TrOcr5", i)
                            ioDtDtlAcct.SetValue("U_TrOcr5", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrCode5", i)
                            ioDtDtlAcct.SetValue("U_OcrCode5", lsAcctCode_2)
                            lsAcctCode_2 = iodbds_C2012.GetValue("U_OcrName5", i)
                            ioDtDtlAcct.SetValue("U_OcrName5", lsAcctCode_2)

                            ' LineId counts only the copied rows, starting at 1. Matches at source
                            ' rows 0 and 3 therefore get LineId 1 and 2.
                            ioDtDtlAcct.SetValue("LineId", Convert.ToString(liRow2))
                            liRow2 += 1
                        End If
                    End If
                Next

                ' Same flush-then-scan pattern for the code lines: Mtx_10 edits are pushed into
                ' @C2011 before it is filtered into DtlCode.
                ioMtx_10.FlushToDataSource()

                liRow2 = 1
                liRowCount1 = iodbds_C2011.Size - 1

                For i As Integer = 0 To liRowCount1
                    If i >= iodbds_C2011.Size Then
                        Exit For
                    End If
                    lsOcrCode_1 = iodbds_C2011.GetValue("U_OcrCode", i)

                    If String.IsNullOrEmpty(lsOcrCode_1) = False Then
                        lsOcrCode_1 = lsOcrCode_1.Trim()
                    End If
                    If String.IsNullOrEmpty(lsOcrCode_1) Then
                        '删除掉OcrCode为空的数据

                        iodbds_C2011.RemoveRecord(i)
                        i -= 1
                        Continue For
                    Else
                        If lsOcrCode = lsOcrCode_1 Then
                            ioDtDtlCode.Rows.Add(1)
                            ioDtDtlCode.Rows.Offset = ioDtDtlCode.Rows.Count - 1
                            lsCode_2 = iodbds_C2011.GetValue("U_Code", i)
                            ioDtDtlCode.SetValue("U_Code", lsCode_2)
                            lsCode_2 = iodbds_C2011.GetValue("U_Name", i)
                            ioDtDtlCode.SetValue("U_Name", lsCode_2)
                            lsCode_2 = iodbds_C2011.GetValue("U_Unit", i)
                            ioDtDtlCode.SetValue("U_Unit", lsCode_2)

                            ioDtDtlCode.SetValue("LineId", Convert.ToString(liRow2))
                            liRow2 += 1
                        End If
                    End If
                Next

            End If

            ' Reloading after the tables are filled shows the selected center's detail. AddAutoRow
            ' leaves a blank trailing row for new entries.
            ioMtx_40.LoadFromDataSource()
            ioMtx_50.LoadFromDataSource()

            ioMtx_40.AddAutoRow()
            ioMtx_50.AddAutoRow()

        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString())
            ' Cancelling the bubble stops the row change from going ahead after a failed load.
            BubbleEvent = False
        End Try
    End Sub

    Private Sub DeleteRow(ByVal liRow As Integer, ByRef BubbleEvent As Boolean)
        Try
            Dim lsOcrCode As String
            Dim lsOcrCode_1 As String
            Dim liRowCount As Integer

            lsOcrCode = ioMtx_30.GetValue("OcrCode", liRow)
            If String.IsNullOrEmpty(lsOcrCode) = False Then
                lsOcrCode = lsOcrCode.Trim()
            End If

            If String.IsNullOrEmpty(lsOcrCode) = False Then


                liRowCount = iodbds_C2012.Size - 1

                For i As Integer = 0 To liRowCount
                    If i >= iodbds_C2012.Size Then
                        Exit For
                    End If
                    lsOcrCode_1 = iodbds_C2012.GetValue("U_OcrCode", i)

                    If String.IsNullOrEmpty(lsOcrCode_1) = False Then
                        lsOcrCode_1 = lsOcrCode_1.Trim()
                    End If
                    If String.IsNullOrEmpty(lsOcrCode_1) Then
                        '删除掉OcrCode为空的数据

                        iodbds_C2012.RemoveRecord(i)

                        i -= 1
                        Continue For
                    End If


                    ' Matching rows are removed with the same step-back as blank rows.
                    ' Non-matching rows are left as they are.
                    If lsOcrCode = lsOcrCode_1 Then
                        iodbds_C2012.RemoveRecord(i)
                        i -= 1
                    Else

                        Continue For
                    End If
                Next
                ioMtx_20.LoadFromDataSource()

                liRowCount = iodbds_C2011.Size - 1

                For i As Integer = 0 To liRowCount
                    If i >= iodbds_C2011.Size Then
                        Exit For
                    End If
                    lsOcrCode_1 = iodbds_C2011.GetValue("U_OcrCode", i)

                    If String.IsNullOrEmpty(lsOcrCode_1) = False Then
                        lsOcrCode_1 = lsOcrCode_1.Trim()
                    End If
                    If String.IsNullOrEmpty(lsOcrCode_1) Then
                        '删除掉OcrCode为空的数据

                        iodbds_C2011.RemoveRecord(i)
                        i -= 1
                        Continue For
                    End If

                    If lsOcrCode = lsOcrCode_1 Then
                        iodbds_C2011.RemoveRecord(i)
                        i -= 1
                    Else

                        Continue For
                    End If
                Next
                ioMtx_10.LoadFromDataSource()

            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString())
            BubbleEvent = False
        End Try
    End Sub

    Private Sub SaveData(ByVal liRow As Integer, ByRef BubbleEvent As Boolean)
        ' Besides the mode check, the header must have DstByCC = "Y" and a dimension code. In
        ' Visual Basic a string compared with Nothing equals an empty string, so a blank U_DimCode
        ' also skips the save.
        Try
            '数据录入界面，数据录入中或者修改中状态才可以修改数据

            If (MyForm.Mode = BoFormMode.fm_ADD_MODE OrElse MyForm.Mode = BoFormMode.fm_UPDATE_MODE) _
                AndAlso iodbds_C2010.GetValue("U_DstByCC") = "Y" AndAlso iodbds_C2010.GetValue("U_DimCode", 0, 0) <> Nothing Then
                Dim lsOcrCode As String
                Dim lsAcctCode As String
                Dim lsAcctCode_2, lsOcrName_1 As String
                Dim lsCode_2 As String
                Dim liRowCount As Integer

                ' Matrix rows start at 1, so row 0 or a negative row means there is no cost center
                ' row to save.
                If liRow <= 0 Then
                    Exit Sub
                End If

                lsOcrCode = ioMtx_30.GetValue("OcrCode", liRow)
                lsOcrName_1 = ioMtx_30.GetValue("OcrName", liRow)

                If String.IsNullOrEmpty(lsOcrCode) Then
                    Exit Sub
                End If
                If String.IsNullOrEmpty(lsOcrCode) = False Then
                    lsOcrCode = lsOcrCode.Trim()
                End If

                If String.IsNullOrEmpty(lsOcrCode) = False Then

                    '只有有效的行才会执行SaveData
                    If ibSubtableUpdate = True Then
                        ' The detail is written back only after Mtx_40 or Mtx_50 raised a row
                        ' validate or row delete. If DeleteRow fails, BubbleEvent is already False
                        ' and the save stops before anything is inserted.
                        DeleteRow(liRow, BubbleEvent)
                        If BubbleEvent = False Then
                            Exit Sub
                        End If
                        ioMtx_10.FlushToDataSource()
                        ioMtx_20.FlushToDataSource()
                        ' Flushes the grid edits into their sources. Mtx_40 in particular must be
                        ' flushed so that DtlAcct holds what the user typed before it is read.
                        ioMtx_40.FlushToDataSource()
                        '费用科目默认

                        liRowCount = ioDtDtlAcct.Rows.Count - 1

                        ' Each DtlAcct row with a non-blank account code is appended as a new
                        ' @C2012 row owned by this cost center. Rows with a blank or
                        ' whitespace-only account are dropped.
                        For i As Integer = 0 To liRowCount
                            lsAcctCode = ioDtDtlAcct.GetValue("U_AcctCode", i)

                            If String.IsNullOrEmpty(lsAcctCode) = False Then
                                lsAcctCode = lsAcctCode.Trim()
                            End If

                            If String.IsNullOrEmpty(lsAcctCode) = False Then
                                ' Inserting at Size appends at the end. The offset is then moved
                                ' to that new row so the following SetValue calls write into it.
                                iodbds_C2012.InsertRecord(iodbds_C2012.Size)
                                iodbds_C2012.Offset = iodbds_C2012.Size - 1
                                iodbds_C2012.SetValue("U_OcrCode", lsOcrCode)
                                iodbds_C2012.SetValue("U_OcrName", lsOcrName_1)
                                iodbds_C2012.SetValue("U_AcctCode", lsAcctCode)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_AcctName", i)
                                iodbds_C2012.SetValue("U_AcctName", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_GetBlMd", i)
                                iodbds_C2012.SetValue("U_GetBlMd", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_CreateJe", i)
                                iodbds_C2012.SetValue("U_CreateJe", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_TrOcr1", i)
                                iodbds_C2012.SetValue("U_TrOcr1", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrCode1", i)
                                iodbds_C2012.SetValue("U_OcrCode1", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrName1", i)
                                iodbds_C2012.SetValue("U_OcrName1", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_TrOcr2", i)
                                iodbds_C2012.SetValue("U_TrOcr2", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrCode2", i)
                                iodbds_C2012.SetValue("U_OcrCode2", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrName2", i)
                                iodbds_C2012.SetValue("U_OcrName2", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_TrOcr3", i)
                                iodbds_C2012.SetValue("U_TrOcr3", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrCode3", i)
                                iodbds_C2012.SetValue("U_OcrCode3", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrName3", i)
                                iodbds_C2012.SetValue("U_OcrName3", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_TrOcr4", i)
                                iodbds_C2012.SetValue("U_TrOcr4", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrCode4", i)
                                iodbds_C2012.SetValue("U_OcrCode4", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrName4", i)
                                iodbds_C2012.SetValue("U_OcrName4", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_TrOcr5", i)
                                iodbds_C2012.SetValue("U_TrOcr5", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrCode5", i)
                                iodbds_C2012.SetValue("U_OcrCode5", lsAcctCode_2)
                                lsAcctCode_2 = ioDtDtlAcct.GetValue("U_OcrName5", i)
                                iodbds_C2012.SetValue("U_OcrName5", lsAcctCode_2)

                            End If
                        Next
                        ' Mtx_50 is flushed only here, just before DtlCode is read.
                        ioMtx_50.FlushToDataSource()
                        '减项科目默认
                        liRowCount = ioDtDtlCode.Rows.Count - 1

                        ' Code lines follow the same rule as account lines: only rows with a
                        ' non-blank U_Code are appended to @C2011, tagged with this cost center's
                        ' code and name.
                        For i As Integer = 0 To liRowCount
                            lsCode_2 = ioDtDtlCode.GetValue("U_Code", i)

                            If String.IsNullOrEmpty(lsCode_2) = False Then
                                lsCode_2 = lsCode_2.Trim()
                            End If

                            If String.IsNullOrEmpty(lsCode_2) = False Then
                                iodbds_C2011.InsertRecord(iodbds_C2011.Size)
                                iodbds_C2011.Offset = iodbds_C2011.Size - 1
                                iodbds_C2011.SetValue("U_OcrCode", lsOcrCode)
                                iodbds_C2011.SetValue("U_OcrName", lsOcrName_1)
                                iodbds_C2011.SetValue("U_Code", lsCode_2)
                                lsCode_2 = ioDtDtlCode.GetValue("U_Name", i)
                                iodbds_C2011.SetValue("U_Name", lsCode_2)
                                lsCode_2 = ioDtDtlCode.GetValue("U_Unit", i)
                                iodbds_C2011.SetValue("U_Unit", lsCode_2)

                            End If
                        Next

                        ' Clearing the flag means later row changes or clicks skip the rewrite
                        ' until Mtx_40 or Mtx_50 is edited again. The reloads then show the
                        ' rebuilt child sources.
                        ibSubtableUpdate = False
                        ioMtx_10.LoadFromDataSource()
                        ioMtx_20.LoadFromDataSource()
                    End If
                End If
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString())
            ' A failed save cancels the triggering event, so the row change or click does not
            ' happen.
            BubbleEvent = False
        End Try

    End Sub
    Private Sub ioMtx_30_On_RowDelete(ByVal BeforeAction As Boolean,
                                      ByVal FormUID As String,
                                      ByVal ItemUID As String,
                                      ByVal StartRow As Integer,
                                      ByVal RowCount As Integer,
                                      ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowDelete
        ' Before the delete, the removed row's code is still readable, so its @C2011 and @C2012
        ' rows are purged by the code at StartRow. After the delete, the detail tables are emptied
        ' because no cost center row is selected.
        If BeforeAction = True Then

            Dim lsOcrCode As String
            Dim lsWhere As String
            lsOcrCode = ioMtx_30.GetValue("OcrCode", StartRow)
            If String.IsNullOrEmpty(lsOcrCode) = False Then
                lsOcrCode = lsOcrCode.Trim()
            End If
            lsWhere = "[U_OcrCode]=""" & lsOcrCode & """"
            iodbds_C2011.RemoveRecords(lsWhere)
            iodbds_C2012.RemoveRecords(lsWhere)
            ioMtx_20.LoadFromDataSource()
            ioMtx_10.LoadFromDataSource()
        Else

            ioDtDtlAcct.Rows.Clear()
            ioDtDtlCode.Rows.Clear()


            ioMtx_40.LoadFromDataSource()
            ioMtx_50.LoadFromDataSource()
        End If
    End Sub

    Private Sub RefreshByItemValue()

    End Sub

    Private Sub ioMtx_40_On_RowDelete(ByVal BeforeAction As Boolean,
                                     ByVal FormUID As String,
                                     ByVal ItemUID As String,
                                     ByVal StartRow As Integer,
                                     ByVal RowCount As Integer,
                                     ByRef BubbleEvent As Boolean) Handles ioMtx_40.On_RowDelete
        ' Any row removed from the account detail marks the cost center's detail as changed, so
        ' the next SaveData rewrites it.
        If BeforeAction = False Then
            ibSubtableUpdate = True
        End If
    End Sub

    Private Sub ioMtx_40_On_RowValidate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_40.On_RowValidate
        ' Raised before the row is validated, so any edit that reaches row validation in Mtx_40
        ' arms the rewrite.
        If pVal.BeforeAction = True Then
            ibSubtableUpdate = True
        End If
    End Sub

    Private Sub C2010_On_FormData_Update(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles Me.On_FormData_Update
        ' The active row is captured before the update runs. The OK button handler then restores
        ' it once the update reports success.
        If pVal.BeforeAction = True Then
            iiMtxActiveRow = ioMtx_30.ActiveRow
        End If
    End Sub

    Private Sub C2010_On_Item_Event(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Item_Event
        If pVal.BeforeAction = True Then
            '点击其它行时，保存成功才激活其它行
            If (pVal.EventType = BoEventTypes.et_GOT_FOCUS OrElse pVal.EventType = BoEventTypes.et_CLICK) AndAlso _
                (pVal.ItemUID <> "Mtx_30" AndAlso pVal.ItemUID <> "Mtx_40" AndAlso pVal.ItemUID <> "Mtx_50") AndAlso ioMtx_30.ActiveRow > 0 Then
                ' Forces a write-back of the active cost center's detail before the focus or click
                ' reaches another item. A failed save sets BubbleEvent to False and blocks that
                ' event.
                SaveData(ioMtx_30.ActiveRow, BubbleEvent)
            End If
        End If
    End Sub

    Private Sub ioBtn_OK_On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_OK.On_Pressed
        '保证矩阵选中存储键值前记录的LineId
        If pVal.BeforeAction = False AndAlso pVal.ActionSuccess = True Then
            ' Reselection only happens when a row was captured and Mtx_30 still has visible rows.
            ' The reset to 0 keeps later successful presses from reselecting a stale row.
            If iiMtxActiveRow > 0 AndAlso ioMtx_30.VisualRowCount <> 0 Then
                ioMtx_30.SelectRow(iiMtxActiveRow, True, False)
                iiMtxActiveRow = 0
            End If
        End If
    End Sub

    Private Sub ioMtx_50_On_RowDelete(ByVal BeforeAction As Boolean,
                                    ByVal FormUID As String,
                                    ByVal ItemUID As String,
                                    ByVal StartRow As Integer,
                                    ByVal RowCount As Integer,
                                    ByRef BubbleEvent As Boolean) Handles ioMtx_50.On_RowDelete
        ' Deleting a code line in Mtx_50 also marks the detail as changed for the next SaveData.
        If BeforeAction = False Then
            ibSubtableUpdate = True
        End If
    End Sub

    Private Sub ioMtx_50_On_RowValidate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_50.On_RowValidate
        ' Same as for Mtx_40: an edited code line reaching row validation arms the rewrite of the
        ' cost center's code lines.
        If pVal.BeforeAction = True Then
            ibSubtableUpdate = True
        End If
    End Sub


#End Region

End Class
