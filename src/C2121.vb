''' <summary>
''' Runs a configuration check over the inventory valuation and production costing setup, and shows
''' one summary line per check plus detail rows that can be opened per check. Pressing the check
''' button first reloads the cost-typed accounts into Mtx_10 through LoadAcctCode, then runs
''' CheckSetting. CheckSetting issues a series of queries through the shared scratch table ioDtTemp,
''' and CheckAcctCode runs some of them. Every check writes detail rows into the in-memory table
''' ioNetDt and one summary row into the JCSZ data table, which Mtx_20 displays. Double-clicking a
''' summary row's LineId cell opens form type C2122 modally with that row's U_Type and ioNetDt as
''' parameters. Because ioDtTemp is reused by every query, each check must finish reading its result
''' before the next query runs.
''' </summary>
Public NotInheritable Class C2121
    Inherits boUIExt.FormExt

    ''' <summary>
    ''' 入口参数类
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' ioNetDt exists from construction but gets no columns until the After phase of form
        ' creation. Any row written before that point would fail on the missing column names used
        ' throughout CheckSetting and CheckAcctCode.
        ioNetDt = New DataTable
    End Sub

    ''' <summary>
    ''' 窗体初始化
    ''' </summary>
    ''' <param name="BeforeAction"></param>
    ''' <param name="CreationParam"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Sub C2121_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As boUIExt.FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        ' Only the After phase runs this setup, because the items and data tables looked up below
        ' belong to the created form.
        If Not BeforeAction Then '当Event为After调试
            ' Assigning item "20" to the WithEvents field is what connects ioBtn_Check_On_Pressed
            ' to the button, so the check cannot run without this lookup.
            ioBtn_Check = GetItemSpecific("20")
            ioRec_01 = GetItemSpecific("Rec_01")
            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_10.AutoSelectRow = True
            ' Each matrix is set to single selection with AutoSelectRow, so a click highlights
            ' exactly one row, and SynchronizeDatasource is turned on for it.
            ioMtx_10.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Single, False) '设置单行选择矩阵
            ioMtx_10.SynchronizeDatasource = True
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Single, False) '设置单行选择矩阵
            ioMtx_20.SynchronizeDatasource = True

            ' AcctCode and JCSZ are fetched by name and so must come with the form's own
            ' definition. TempSQL is added here at runtime and becomes the scratch table for every
            ' query in this class.
            ioDtAcct = MyForm.DataSources.DataTables.Item("AcctCode")
            ioDtCheck = MyForm.DataSources.DataTables.Item("JCSZ")

            ioDtTemp = MyForm.DataSources.DataTables.Add("TempSQL")

            ' Eight string columns are added. For most checks AcctCode/AcctName and
            ' ItemCode/ItemName hold the same pair of values. Only CheckAcctCode for per-item
            ' accounts stores the warehouse in AcctCode/AcctName and the item in
            ' ItemCode/ItemName.
            ioNetDt.Columns.Add("AcctCode", GetType(System.String))
            ioNetDt.Columns.Add("AcctName", GetType(System.String))
            ioNetDt.Columns.Add("ItemCode", GetType(System.String))
            ioNetDt.Columns.Add("ItemName", GetType(System.String))
            ioNetDt.Columns.Add("U_Name", GetType(System.String))
            ioNetDt.Columns.Add("U_Status", GetType(System.String))
            ioNetDt.Columns.Add("U_Message", GetType(System.String))
            ioNetDt.Columns.Add("U_Type", GetType(System.String))
        End If
    End Sub

    ''' <summary>
    ''' 窗体大小处理
    ''' </summary>
    ''' <param name="FormUID"></param>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    Private Sub C2121_On_Form_Resize(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        ' The rectangle tracks Mtx_10 with a fixed margin after each resize. For example, a 600 by
        ' 300 matrix gives a 615 by 310 rectangle.
        If Not pVal.BeforeAction Then '当Event为After调试
            ioRec_01.Item.Width = ioMtx_10.Item.Width + 15
            ioRec_01.Item.Height = ioMtx_10.Item.Height + 10
        End If
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clause below bind the pressed event of item "20".
    ''' </summary>
    Private WithEvents ioBtn_Check As boUIExt.Button
    ''' <summary>
    ''' 检查
    ''' </summary>
    ''' <param name="FormUID"></param>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Sub ioBtn_Check_On_Pressed(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_Check.On_Pressed
        ' The After phase is used so that the press has completed before any query runs.
        If Not pVal.BeforeAction Then '当Event为After调试
            ioNetDt.Rows.Clear()
            ' LoadAcctCode runs first and is done with ioDtTemp before CheckSetting reuses it, so
            ' the order of these two calls does not mix their results.
            LoadAcctCode()
            CheckSetting()
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole report in a fixed order of check types "1" to "10". liLineId numbers the
    ''' summary rows 1, 2, 3 and so on. It is passed ByRef into CheckAcctCode so that numbering
    ''' stays consecutive when some checks are skipped. Any exception ends the remaining checks and
    ''' shows its text on the status bar. The Finally block still reloads Mtx_20 with the summary
    ''' rows written so far.
    ''' </summary>
    Private Sub CheckSetting()
        ' The summary table is emptied on every run so that old results never remain above new
        ' ones.
        ioDtCheck.Rows.Clear()
        Try
            Dim liLineId As Integer
            Dim lsSQL As String
            Dim oRow As DataRow

            Dim lsGLType As String
            Dim lsAcctCode As String
            Dim lsAcctName As String
            Dim lsU_Name As String
            Dim lsU_Status As String
            Dim lsU_Message As String
            Dim lsValue As String
            Dim lsShpByCd As String '发出商品记账依据

            ' ioNetDt is emptied here as well as in the button handler, so the detail rows always
            ' belong to this run's summary rows only.
            ioNetDt.Rows.Clear()
            liLineId = 1

            '检查库存估价基础设置

            '取出库存基础数据
            lsSQL = "Select t10.U_InvtMtd,t10.U_APMode,t10.U_UseShpAt,t10.U_ShpByCd,t10.U_CostCfg " _
                  & " From [@B2010] t10 where t10.Code='B2'"
            ' Reads the single settings row with Code 'B2'. IsRowEmpty(0) below serves as the test
            ' for "no row returned".
            ioDtTemp.ExecuteQuery(lsSQL)

            lsGLType = "1" '1：基础设置
            lsAcctCode = ""
            lsAcctName = ""
            lsU_Name = "检查库存估计基础设置"

            lsU_Status = "1" '1：正确，2：错误，3：警告
            ' When the row exists, five fields are tested and each blank one appends its label to
            ' the message. For example, a blank U_APMode and a blank U_CostCfg give
            ' "应付暂估记账模式,无基于关系销售退货成本确认方法,字段为空！" with status "2".
            If Not ioDtTemp.IsRowEmpty(0) Then


                lsAcctCode = "B2"
                lsAcctName = "库存估计基础设置"
                lsU_Message = ""


                ' A value is trimmed only when it is not empty and is then tested again, so a
                ' value made only of spaces counts as missing, the same as Nothing or "".
                lsValue = ioDtTemp.GetValue("U_InvtMtd", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "库存计价方法,"
                    lsU_Status = "2"
                End If

                lsValue = ioDtTemp.GetValue("U_APMode", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "应付暂估记账模式,"
                    lsU_Status = "2"
                End If
                lsValue = ioDtTemp.GetValue("U_UseShpAt", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "发出商品记账模式,"
                    lsU_Status = "2"
                End If
                lsValue = ioDtTemp.GetValue("U_ShpByCd", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "发出商品记账依据,"
                    lsU_Status = "2"
                End If

                ' lsShpByCd keeps the trimmed U_ShpByCd value and decides the customer checks
                ' further down. If the B2 row is missing, lsShpByCd is never assigned and stays
                ' Nothing.
                ' Nothing compares unequal to "2" and "3", so both customer checks are then
                ' skipped.
                lsShpByCd = lsValue
                lsValue = ioDtTemp.GetValue("U_CostCfg", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "无基于关系销售退货成本确认方法,"
                    lsU_Status = "2"
                End If

                ' The status is still "1" only when none of the five fields was blank. In that
                ' case the collected labels are replaced by the success text.
                If lsU_Status = "1" Then
                    lsU_Message = "检查成功！"
                Else
                    lsU_Message = lsU_Message + "字段为空！"
                End If
                ' The detail row repeats the settings code and name in both code/name pairs, so
                ' the detail form can show it under either pair.
                oRow = ioNetDt.NewRow()
                oRow.Item("U_Type") = lsGLType
                oRow.Item("U_Status") = lsU_Status
                oRow.Item("AcctCode") = lsAcctCode
                oRow.Item("AcctName") = lsAcctName
                oRow.Item("ItemCode") = lsAcctCode
                oRow.Item("ItemName") = lsAcctName
                oRow.Item("U_Message") = lsU_Message
                oRow.Item("U_Name") = lsU_Name

                ioNetDt.Rows.Add(oRow)

                'Data Table
                ioDtCheck.Rows.Add(1)
                ' Moving Offset to the newly added last row makes the following two-argument
                ' SetValue calls fill that row.
                ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
                ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
                ioDtCheck.SetValue("U_Type", lsGLType)
                ioDtCheck.SetValue("U_Name", lsU_Name)
                ioDtCheck.SetValue("U_Status", lsU_Status)
                ioDtCheck.SetValue("U_Message", lsU_Message)
                liLineId = liLineId + 1
            Else
                ' When no B2 row exists, a single error row is written with empty code and name,
                ' because both were reset to "" before the IsRowEmpty test.
                lsU_Status = "2"
                lsU_Message = "没有找到相应的库存估计基础设置"

                oRow = ioNetDt.NewRow()
                oRow.Item("U_Type") = lsGLType
                oRow.Item("U_Status") = lsU_Status
                oRow.Item("AcctCode") = lsAcctCode
                oRow.Item("AcctName") = lsAcctName
                oRow.Item("ItemCode") = lsAcctCode
                oRow.Item("ItemName") = lsAcctName
                oRow.Item("U_Message") = lsU_Message
                oRow.Item("U_Name") = lsU_Name

                ioNetDt.Rows.Add(oRow)

                'Data Table
                ioDtCheck.Rows.Add(1)
                ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
                ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
                ioDtCheck.SetValue("U_Type", lsGLType)
                ioDtCheck.SetValue("U_Name", lsU_Name)
                ioDtCheck.SetValue("U_Status", lsU_Status)
                ioDtCheck.SetValue("U_Message", lsU_Message)
                liLineId = liLineId + 1
            End If

            '检查C2参数设置
            lsSQL = "Select t10.U_IntPrd,U_DistMtd,U_UnOutAct,U_DimCode From [@C2060] t10 where t10.Code ='C2'"
            ' The C2 check follows the same pattern as the B2 check with four fields: an error row
            ' when the settings row is missing, otherwise one row that lists each blank field.
            ioDtTemp.ExecuteQuery(lsSQL)

            lsGLType = "2" '1：基础设置
            lsAcctCode = ""
            lsAcctName = ""
            lsU_Name = "检查生产成本核算基础设置"

            lsU_Status = "1" '1：正确，2：错误，3：警告
            ' Both branches below add exactly one detail row and one summary row, so check type
            ' "2" always appears once in the report.
            If Not ioDtTemp.IsRowEmpty(0) Then


                lsAcctCode = "C2"
                lsAcctName = "生产成本核算基础设置"
                lsU_Message = ""


                lsValue = ioDtTemp.GetValue("U_IntPrd", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "初始化期间,"
                    lsU_Status = "2"
                End If

                lsValue = ioDtTemp.GetValue("U_DistMtd", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "完工产品和在产品成本的分配方法,"
                    lsU_Status = "2"
                End If
                lsValue = ioDtTemp.GetValue("U_UnOutAct", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "不能转出在产品科目,"
                    lsU_Status = "2"
                End If
                lsValue = ioDtTemp.GetValue("U_DimCode", 0)
                If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                If String.IsNullOrEmpty(lsValue) Then
                    lsU_Message = lsU_Message + "成本中心,"
                    lsU_Status = "2"
                End If

                If lsU_Status = "1" Then
                    lsU_Message = "检查成功！"
                Else
                    lsU_Message = lsU_Message + "字段为空！"
                End If
                oRow = ioNetDt.NewRow()
                oRow.Item("U_Type") = lsGLType
                oRow.Item("U_Status") = lsU_Status
                oRow.Item("AcctCode") = lsAcctCode
                oRow.Item("AcctName") = lsAcctName
                oRow.Item("ItemCode") = lsAcctCode
                oRow.Item("ItemName") = lsAcctName
                oRow.Item("U_Message") = lsU_Message
                oRow.Item("U_Name") = lsU_Name

                ioNetDt.Rows.Add(oRow)

                'Data Table
                ioDtCheck.Rows.Add(1)
                ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
                ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
                ioDtCheck.SetValue("U_Type", lsGLType)
                ioDtCheck.SetValue("U_Name", lsU_Name)
                ioDtCheck.SetValue("U_Status", lsU_Status)
                ioDtCheck.SetValue("U_Message", lsU_Message)
                liLineId = liLineId + 1
            Else
                lsU_Status = "2"
                lsU_Message = "没有生产成本核算基础设置"

                oRow = ioNetDt.NewRow()
                oRow.Item("U_Type") = lsGLType
                oRow.Item("U_Status") = lsU_Status
                oRow.Item("AcctCode") = lsAcctCode
                oRow.Item("AcctName") = lsAcctName
                oRow.Item("ItemCode") = lsAcctCode
                oRow.Item("ItemName") = lsAcctName
                oRow.Item("U_Message") = lsU_Message
                oRow.Item("U_Name") = lsU_Name

                ioNetDt.Rows.Add(oRow)

                'Data Table
                ioDtCheck.Rows.Add(1)
                ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
                ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
                ioDtCheck.SetValue("U_Type", lsGLType)
                ioDtCheck.SetValue("U_Name", lsU_Name)
                ioDtCheck.SetValue("U_Status", lsU_Status)
                ioDtCheck.SetValue("U_Message", lsU_Message)
                liLineId = liLineId + 1
            End If

            '检查WSH设置
            lsSQL = "Select t10.WhsCode,t10.WhsName From OWHS t10" & vbCrLf _
                  & "where not exists(" & vbCrLf _
                  & "Select 'A' from [@B2021] t101 where t10.WhsCode=t101.U_WhsCode " & vbCrLf _
                  & ") and t10.DropShip='N'"
            ' Finds the warehouses that are not drop-ship and have no matching U_WhsCode row in
            ' [@B2021]. Each one found is an error.
            ioDtTemp.ExecuteQuery(lsSQL)

            lsGLType = "3" '1：基础设置
            lsAcctCode = ""
            lsAcctName = ""
            lsU_Name = "检查成本组仓库设置"

            lsU_Status = "1" '1：正确，2：错误，3：警告
            ' For every warehouse found, one detail row is added with status "2" and message "错误".
            ' The summary collects the codes, so warehouses 01 and 02 give
            ' "仓库01,02,没有包含在成本组中，请设置！".
            If Not ioDtTemp.IsRowEmpty(0) Then
                lsU_Status = "2"
                lsU_Message = "仓库"
                For i As Integer = 0 To ioDtTemp.Rows.Count - 1
                    lsValue = ioDtTemp.GetValue("WhsCode", i)
                    If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                    ' A blank warehouse code is left out of the summary text, but it still gets
                    ' its own detail row below.
                    If Not String.IsNullOrEmpty(lsValue) Then lsU_Message = lsU_Message + lsValue + ","

                    lsAcctCode = ioDtTemp.GetValue("WhsCode", i)
                    lsAcctName = ioDtTemp.GetValue("WhsName", i)


                    oRow = ioNetDt.NewRow()
                    oRow.Item("U_Type") = lsGLType
                    oRow.Item("U_Status") = lsU_Status
                    oRow.Item("AcctCode") = lsAcctCode
                    oRow.Item("AcctName") = lsAcctName
                    oRow.Item("ItemCode") = lsAcctCode
                    oRow.Item("ItemName") = lsAcctName
                    oRow.Item("U_Message") = "错误"
                    oRow.Item("U_Name") = lsU_Name

                    ioNetDt.Rows.Add(oRow)
                Next

                lsU_Message = lsU_Message & "没有包含在成本组中，请设置！"
            Else
                lsU_Message = "检查成功"
            End If
            ' The summary row for type "3" is written after the If on both branches, so this check
            ' always shows, with text "检查成功" when no warehouse is missing.
            ioDtCheck.Rows.Add(1)
            ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
            ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
            ioDtCheck.SetValue("U_Type", lsGLType)
            ioDtCheck.SetValue("U_Name", lsU_Name)
            ioDtCheck.SetValue("U_Status", lsU_Status)
            ioDtCheck.SetValue("U_Message", lsU_Message)
            liLineId = liLineId + 1

            '检查物料组的物料科目设置是否完整
            lsSQL = "Select 'A' from OITM where GLMethod='C'"
            ' CheckAcctCode runs for a GL method only when at least one item uses it: 'C' leads to
            ' type "4", 'W' to type "5" and 'L' to type "6". When a check is skipped, liLineId
            ' does not advance, so the numbering has no gaps.
            ioDtTemp.ExecuteQuery(lsSQL)
            If Not ioDtTemp.IsRowEmpty(0) Then
                CheckAcctCode("4", liLineId)
            End If

            '检查仓库的物料科目设置是否完整
            lsSQL = "Select 'A' from OITM where GLMethod='W'"
            ioDtTemp.ExecuteQuery(lsSQL)
            If Not ioDtTemp.IsRowEmpty(0) Then
                CheckAcctCode("5", liLineId) '检查仓库设置是否齐全
            End If

            '检查物料的物料科目设置是否完整
            lsSQL = "Select 'A' from OITM where GLMethod='L'"
            ioDtTemp.ExecuteQuery(lsSQL)
            If Not ioDtTemp.IsRowEmpty(0) Then
                CheckAcctCode("6", liLineId)
            End If

            Dim larrGroup As ArrayList
            ' larrGroup records which codes are already named in the summary message, so each code
            ' appears there at most once for a check.
            larrGroup = New ArrayList
            '检查客户组（客户模式）
            If lsShpByCd = "2" Or lsShpByCd = "3" Then
                lsSQL = "Select GroupCode,GroupName,U_B2_ShpType ShpType,U_B2_ZgActCd ZgActCd from OCRG where GroupType='C'"
                ioDtTemp.ExecuteQuery(lsSQL)
                ' When the query returns no customer groups, the type "7" summary row is not
                ' written at all and liLineId does not advance.
                If Not ioDtTemp.IsRowEmpty(0) Then
                    Dim lsCardCode As String
                    Dim lsCardName As String
                    Dim lsShpType As String
                    lsGLType = "7" '1：基础设置
                    lsU_Status = "1"
                    lsU_Message = "客户组"
                    lsU_Name = "客户组设置检查"

                    For i As Integer = 0 To ioDtTemp.Rows.Count - 1
                        ' In this loop lsValue holds the per-row status and lsAcctCode the per-row
                        ' message shown in the detail dialog. lsU_Status becomes "2" on the first
                        ' failing row and stays "2" for the summary row.
                        lsValue = "1"
                        lsAcctCode = "成功"
                        lsShpType = ioDtTemp.GetValue("ShpType", i)
                        lsCardCode = ioDtTemp.GetValue("GroupCode", i)
                        lsCardName = ioDtTemp.GetValue("GroupName", i)
                        If Not String.IsNullOrEmpty(lsShpType) Then lsShpType = lsShpType.Trim()
                        ' A row can fail only one of the two tests, because an empty ShpType is
                        ' never equal to "2". The Contains guard therefore matters only when the
                        ' same code comes back more than once.
                        If String.IsNullOrEmpty(lsShpType) Then
                            lsValue = "2"
                            lsU_Status = "2"
                            lsAcctCode = "发出商品记账模式不能为空！"
                            If Not larrGroup.Contains(lsCardCode) Then
                                lsU_Message = lsU_Message + lsCardCode + ","
                                larrGroup.Add(lsCardCode)
                            End If

                        End If

                        ' Only posting type "2" requires an accrual account in ZgActCd. Any other
                        ' non-empty type passes with message "成功".
                        If lsShpType = "2" Then
                            lsShpType = ioDtTemp.GetValue("ZgActCd", i)
                            If Not String.IsNullOrEmpty(lsShpType) Then lsShpType = lsShpType.Trim()
                            If String.IsNullOrEmpty(lsShpType) Then
                                lsValue = "2"
                                lsU_Status = "2"
                                lsAcctCode = "暂估科目不能为空！"
                                If Not larrGroup.Contains(lsCardCode) Then
                                    lsU_Message = lsU_Message + lsCardCode + ","
                                    larrGroup.Add(lsCardCode)
                                End If
                            End If
                        End If

                        ' Every group gets a detail row, including passing ones with status "1",
                        ' so the detail form lists the full set and not only the failures.
                        oRow = ioNetDt.NewRow()
                        oRow.Item("U_Type") = lsGLType
                        oRow.Item("U_Status") = lsValue
                        oRow.Item("AcctCode") = lsCardCode
                        oRow.Item("AcctName") = lsCardName
                        oRow.Item("ItemCode") = lsCardCode
                        oRow.Item("ItemName") = lsCardName
                        oRow.Item("U_Message") = lsAcctCode
                        oRow.Item("U_Name") = lsU_Name

                        ioNetDt.Rows.Add(oRow)

                    Next

                    ioDtCheck.Rows.Add(1)
                    ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
                    ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
                    ioDtCheck.SetValue("U_Type", lsGLType)
                    ioDtCheck.SetValue("U_Name", lsU_Name)
                    ioDtCheck.SetValue("U_Status", lsU_Status)
                    ' A failing summary lists the codes and ends with "有错误！". For example, groups
                    ' 1 and 3 failing give "客户组1,3,有错误！".
                    If lsU_Status = "1" Then
                        lsU_Message = "检查成功！"
                    Else
                        lsU_Message = lsU_Message + "有错误！"
                    End If
                    ioDtCheck.SetValue("U_Message", lsU_Message)
                    liLineId = liLineId + 1

                End If
            End If

            If lsShpByCd = "3" Then
                ' The list is cleared so that a customer code equal to a group code from the
                ' previous check is still named in this summary.
                larrGroup.Clear()
                lsSQL = "Select CardCode,CardName,U_B2_ShpType ShpType,U_B2_ZgActCd ZgActCd from OCRD where CardType='C'"
                ioDtTemp.ExecuteQuery(lsSQL)
                ' Same flow as the group check, but over customers of type 'C' in OCRD, written
                ' with check type "8". When there are no customers, no summary row is written.
                If Not ioDtTemp.IsRowEmpty(0) Then
                    Dim lsCardCode As String
                    Dim lsCardName As String
                    Dim lsShpType As String
                    lsGLType = "8" '1：基础设置
                    lsU_Status = "1"
                    lsU_Message = "客户"
                    lsU_Name = "客户主数据设置检查"

                    For i As Integer = 0 To ioDtTemp.Rows.Count - 1
                        ' As in the customer group loop, lsValue is the row status and lsAcctCode
                        ' the row message. The summary status turns "2" on any failure and is
                        ' never reset to "1".
                        lsValue = "1"
                        lsAcctCode = "成功"

                        lsShpType = ioDtTemp.GetValue("ShpType", i)
                        lsCardCode = ioDtTemp.GetValue("CardCode", i)
                        lsCardName = ioDtTemp.GetValue("CardName", i)
                        If Not String.IsNullOrEmpty(lsShpType) Then lsShpType = lsShpType.Trim()
                        If String.IsNullOrEmpty(lsShpType) Then
                            lsValue = "2"
                            lsU_Status = "2"
                            lsAcctCode = "发出商品记账模式不能为空！"
                            If Not larrGroup.Contains(lsCardCode) Then
                                lsU_Message = lsU_Message + lsCardCode + ","
                                larrGroup.Add(lsCardCode)
                            End If
                        End If

                        If lsShpType = "2" Then
                            lsShpType = ioDtTemp.GetValue("ZgActCd", i)
                            If Not String.IsNullOrEmpty(lsShpType) Then lsShpType = lsShpType.Trim()
                            If String.IsNullOrEmpty(lsShpType) Then
                                lsValue = "2"
                                lsU_Status = "2"
                                lsAcctCode = "暂估科目不能为空！"

                                If Not larrGroup.Contains(lsCardCode) Then
                                    lsU_Message = lsU_Message + lsCardCode + ","
                                    larrGroup.Add(lsCardCode)
                                End If
                            End If
                        End If

                        oRow = ioNetDt.NewRow()
                        oRow.Item("U_Type") = lsGLType
                        oRow.Item("U_Status") = lsValue
                        oRow.Item("AcctCode") = lsCardCode
                        oRow.Item("AcctName") = lsCardName
                        oRow.Item("ItemCode") = lsCardCode
                        oRow.Item("ItemName") = lsCardName
                        oRow.Item("U_Message") = lsAcctCode
                        oRow.Item("U_Name") = lsU_Name

                        ioNetDt.Rows.Add(oRow)

                    Next

                    ioDtCheck.Rows.Add(1)
                    ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
                    ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
                    ioDtCheck.SetValue("U_Type", lsGLType)
                    ioDtCheck.SetValue("U_Name", lsU_Name)
                    ioDtCheck.SetValue("U_Status", lsU_Status)
                    ' Once any customer fails, the summary status stays "2" and the message lists
                    ' every failing customer code once.
                    If lsU_Status = "1" Then
                        lsU_Message = "检查成功！"
                    Else
                        lsU_Message = lsU_Message + "有错误！"
                    End If
                    ioDtCheck.SetValue("U_Message", lsU_Message)
                    liLineId = liLineId + 1

                End If

            End If

            lsSQL = "Select t10.AcctCode,t10.AcctName from OACT t10" & vbCrLf _
                  & "where not exists(Select 'A' from [@C2010] t120 where t10.AcctCode=t120.U_WipAcct" & vbCrLf _
                  & ") and t10.U_C2_Type='2'"
            ' Finds accounts with U_C2_Type '2' that no [@C2010] row uses as U_WipAcct. These are
            ' reported as warnings (status "3") and not as errors.
            ioDtTemp.ExecuteQuery(lsSQL)

            lsGLType = "9" '1：基础设置
            lsAcctCode = ""
            lsAcctName = ""
            lsU_Name = "成本要素在制品科目检查"

            lsU_Status = "1" '1：正确，2：错误，3：警告
            If Not ioDtTemp.IsRowEmpty(0) Then
                lsU_Status = "3"
                lsU_Message = "科目"
                ' Each account found adds a detail row with message "警告", and its code is added to
                ' the summary. Accounts 5001 and 5002 give "科目5001,5002,没有设置成本要素！".
                For i As Integer = 0 To ioDtTemp.Rows.Count - 1
                    lsValue = ioDtTemp.GetValue("AcctCode", i)
                    If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                    If Not String.IsNullOrEmpty(lsValue) Then lsU_Message = lsU_Message + lsValue + ","

                    lsAcctCode = ioDtTemp.GetValue("AcctCode", i)
                    lsAcctName = ioDtTemp.GetValue("AcctName", i)


                    oRow = ioNetDt.NewRow()
                    oRow.Item("U_Type") = lsGLType
                    oRow.Item("U_Status") = lsU_Status
                    oRow.Item("AcctCode") = lsAcctCode
                    oRow.Item("AcctName") = lsAcctName
                    oRow.Item("ItemCode") = lsAcctCode
                    oRow.Item("ItemName") = lsAcctName
                    oRow.Item("U_Message") = "警告"
                    oRow.Item("U_Name") = lsU_Name

                    ioNetDt.Rows.Add(oRow)
                Next

                lsU_Message = lsU_Message & "没有设置成本要素！"
            Else
                lsU_Message = "检查成功"
            End If
            ' Like the warehouse check, this summary row is written on both branches, so type "9"
            ' always appears.
            ioDtCheck.Rows.Add(1)
            ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
            ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
            ioDtCheck.SetValue("U_Type", lsGLType)
            ioDtCheck.SetValue("U_Name", lsU_Name)
            ioDtCheck.SetValue("U_Status", lsU_Status)
            ioDtCheck.SetValue("U_Message", lsU_Message)
            liLineId = liLineId + 1

            ' Accounts of cost type '3' (overhead) that no [@C2012] expense account row collects
            ' from are flagged with status "3" as well.
            lsSQL = "Select t10.AcctCode,t10.AcctName from OACT t10" & vbCrLf _
                 & "where not exists(Select 'A' from [@C2012] t120 where t10.AcctCode=t120.U_AcctCode" & vbCrLf _
                 & ") and t10.U_C2_Type='3'"
            ioDtTemp.ExecuteQuery(lsSQL)

            ' "10" is the only two-character check type. Any code that reads U_Type must compare
            ' it as a string, as the double-click handler does.
            lsGLType = "10" '1：基础设置
            lsAcctCode = ""
            lsAcctName = ""
            lsU_Name = "成本要素归集来源(制造费用)科目检查"

            lsU_Status = "1" '1：正确，2：错误，3：警告
            ' Same warning flow as type "9". Each unmatched account adds a "警告" detail row, and
            ' the summary lists their codes.
            If Not ioDtTemp.IsRowEmpty(0) Then
                lsU_Status = "3"
                lsU_Message = "科目"
                For i As Integer = 0 To ioDtTemp.Rows.Count - 1
                    lsValue = ioDtTemp.GetValue("AcctCode", i)
                    If Not String.IsNullOrEmpty(lsValue) Then lsValue = lsValue.Trim()
                    If Not String.IsNullOrEmpty(lsValue) Then lsU_Message = lsU_Message + lsValue + ","

                    lsAcctCode = ioDtTemp.GetValue("AcctCode", i)
                    lsAcctName = ioDtTemp.GetValue("AcctName", i)


                    oRow = ioNetDt.NewRow()
                    oRow.Item("U_Type") = lsGLType
                    oRow.Item("U_Status") = lsU_Status
                    oRow.Item("AcctCode") = lsAcctCode
                    oRow.Item("AcctName") = lsAcctName
                    oRow.Item("ItemCode") = lsAcctCode
                    oRow.Item("ItemName") = lsAcctName
                    oRow.Item("U_Message") = "警告"
                    oRow.Item("U_Name") = lsU_Name

                    ioNetDt.Rows.Add(oRow)
                Next

                lsU_Message = lsU_Message & "没有设置成本要素！"
            Else
                lsU_Message = "检查成功"
            End If
            ioDtCheck.Rows.Add(1)
            ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
            ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
            ioDtCheck.SetValue("U_Type", lsGLType)
            ioDtCheck.SetValue("U_Name", lsU_Name)
            ioDtCheck.SetValue("U_Status", lsU_Status)
            ioDtCheck.SetValue("U_Message", lsU_Message)
            liLineId = liLineId + 1

        Catch ex As Exception
            ' The full exception text goes to the status bar. Checks that come after the failing
            ' one add no rows for this run.
            MyApplication.SetStatusBarMessage(ex.ToString)
        Finally
            ' The matrix is reloaded in Finally so that summary rows written before an exception
            ' are still displayed.
            ioMtx_20.LoadFromDataSource()
        End Try

    End Sub

    ''' <summary>
    ''' 检查物料组、仓库或物料的科目设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckAcctCode(ByVal lsObjType As String, ByRef liLineId As Integer)
        ' Runs one query for item groups ("4"), warehouses ("5") or per-item warehouse rows ("6")
        ' and tests the ten account columns TransferAc through ExpensesAc on every row. Each row
        ' adds a detail row to ioNetDt that lists its blank accounts. One summary row goes to
        ' ioDtCheck, and the caller's liLineId is advanced through ByRef. An exception ends the
        ' method before the summary row is written and leaves liLineId unchanged.
        Try
            Dim lsSQL As String
            Dim lsSummary As String
            Dim lsItemCode As String
            Dim lsItemName As String
            Dim lsU_Name As String
            Dim lsU_Status As String
            Dim lsU_Message As String
            Dim lsLineStatus As String
            Dim lsWhsCode As String
            Dim lsWhsName As String
            Dim lsAcctVal As String

            lsU_Status = "1"
            ' Only "4", "5" and "6" are handled. Any other type leaves through Case Else before a
            ' query runs, so no rows are added and liLineId is not incremented.
            Select Case lsObjType
                Case "4"
                    ' Group code and name are aliased into both ItemCode/ItemName and
                    ' WhsCode/WhsName, so the detail row for a group carries the same pair twice.
                    lsSQL = "Select t10.ItmsGrpCod ItemCode,ItmsGrpNam ItemName,t10.ItmsGrpCod WhsCode,ItmsGrpNam WhsName,TransferAc,PriceDifAc,PriceDifAc,APCMAct,StkInTnAct" & vbCrLf _
                          & ",SaleCostAc,t10.RevenuesAc,ARCMAct,BalInvntAc,WipAcct,ExpensesAc" & vbCrLf _
                          & "from OITB t10"
                    lsU_Name = "检查物料组科目设置"
                    lsSummary = "物料组"
                Case "5"
                    ' Warehouse code and name are likewise aliased into both pairs, so the loop
                    ' below can read the same four columns for every object type.
                    lsSQL = "Select t10.WhsCode ItemCode,t10.WhsName ItemName,t10.WhsCode,t10.WhsName,TransferAc,PriceDifAc,PriceDifAc,APCMAct,StkInTnAct" & vbCrLf _
                          & ",SaleCostAc,t10.RevenuesAc,ARCMAct,BalInvntAc,WipAcct,ExpensesAc" & vbCrLf _
                          & "from OWHS t10"
                    lsU_Name = "检查仓库科目设置"
                    lsSummary = "仓库"
                Case "6"
                    ' Gives one row per item and warehouse in OITW, limited to items with GLMethod
                    ' 'L'. ItemCode holds the item and WhsCode the warehouse, so an item failing
                    ' in three warehouses gets three detail rows but appears once in the summary.
                    lsSQL = "Select t11.ItemCode,t11.ItemName,t10.WhsCode,t12.WhsName,t10.TransferAc,t10.PriceDifAc" & vbCrLf _
                          & ",t10.PriceDifAc,t10.APCMAct,t10.StkInTnAct" & vbCrLf _
                          & ",t10.SaleCostAc,t10.RevenuesAc,t10.ARCMAct,t10.BalInvntAc,t10.WipAcct,t10.ExpensesAc" & vbCrLf _
                          & "from OITW t10 " & vbCrLf _
                          & "inner join OITM t11 on t10.ItemCode=t11.ItemCode " & vbCrLf _
                          & "inner join OWHS t12 on t10.WhsCode=t12.WhsCode" & vbCrLf _
                          & "where t11.GLMethod ='L'"
                    lsU_Name = "检查物料级别科目设置"
                    lsSummary = "物料"
                Case Else
                    Exit Sub

            End Select

            ' There is no IsRowEmpty test here. An empty result skips the loop, leaves lsU_Status
            ' at "1", and still writes a summary row reading "检查成功！".
            ioDtTemp.ExecuteQuery(lsSQL)

            Dim larrCode As ArrayList
            larrCode = New ArrayList
            For i As Integer = 0 To ioDtTemp.Rows.Count - 1
                lsItemCode = ioDtTemp.GetValue("ItemCode", i)
                lsItemName = ioDtTemp.GetValue("ItemName", i)
                lsWhsCode = ioDtTemp.GetValue("WhsCode", i)
                lsWhsName = ioDtTemp.GetValue("WhsName", i)

                ' lsLineStatus is this row's status and lsU_Message lists every empty account, for
                ' example "分配科目,库存科目,". lsU_Status is the overall result and becomes "2" once any
                ' row fails.
                lsLineStatus = "1"
                lsU_Message = ""

                ' Each account is trimmed only when not empty and then tested again, so an account
                ' made only of spaces counts as blank.
                lsAcctVal = ioDtTemp.GetValue("TransferAc", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "分配科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        ' lsSummary starts as the label and collects each failing code once. For
                        ' example, groups 101 and 102 with gaps give "物料组101,102,有错误！" in the
                        ' summary row.
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("PriceDifAc", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "价格差异科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("APCMAct", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "采购贷方科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("StkInTnAct", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "在途库存科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If

                End If

                lsAcctVal = ioDtTemp.GetValue("SaleCostAc", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "销货成本科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("RevenuesAc", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "销货收入科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("ARCMAct", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "销售贷方科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("BalInvntAc", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "库存科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("WipAcct", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "在制品库存科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If

                lsAcctVal = ioDtTemp.GetValue("ExpensesAc", i)
                If Not String.IsNullOrEmpty(lsAcctVal) Then lsAcctVal = lsAcctVal.Trim()
                If String.IsNullOrEmpty(lsAcctVal) Then
                    lsU_Message = lsU_Message + "费用科目,"
                    lsLineStatus = "2"
                    lsU_Status = "2"
                    If Not larrCode.Contains(lsItemCode) Then
                        lsSummary = lsSummary + lsItemCode + ","
                        larrCode.Add(lsItemCode)
                    End If
                End If


                Dim oRow As DataRow
                ' A detail row is added for every queried row. Rows that pass have status "1" and
                ' an empty message.
                oRow = ioNetDt.NewRow()
                oRow.Item("U_Type") = lsObjType
                oRow.Item("U_Status") = lsLineStatus
                ' For check type "6", this is the only place where AcctCode/AcctName differ from
                ' ItemCode/ItemName: they hold the warehouse while the item goes into
                ' ItemCode/ItemName.
                oRow.Item("AcctCode") = lsWhsCode
                oRow.Item("AcctName") = lsWhsName
                oRow.Item("ItemCode") = lsItemCode
                oRow.Item("ItemName") = lsItemName
                oRow.Item("U_Message") = lsU_Message
                oRow.Item("U_Name") = lsU_Name

                ioNetDt.Rows.Add(oRow)
            Next


            ' Exactly one summary row is written per call that reaches this point. Its number is
            ' the caller's current liLineId, which is then advanced for the next check.
            ioDtCheck.Rows.Add(1)
            ioDtCheck.Rows.Offset = ioDtCheck.Rows.Count - 1
            ioDtCheck.SetValue("LineId", Convert.ToString(liLineId))
            ioDtCheck.SetValue("U_Type", lsObjType)
            ioDtCheck.SetValue("U_Name", lsU_Name)
            ioDtCheck.SetValue("U_Status", lsU_Status)
            ' On success the collected label is replaced by "检查成功！". Otherwise the label plus the
            ' failing codes is kept and "有错误！" is appended.
            If lsU_Status = "1" Then
                lsSummary = "检查成功！"
            Else
                lsSummary = lsSummary + "有错误！"
            End If

            ioDtCheck.SetValue("U_Message", lsSummary)
            liLineId = liLineId + 1
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the summary rows, one per check that ran. Mtx_20 is reloaded from the form data source
    ''' after CheckSetting fills it.
    ''' </summary>
    Private ioDtCheck As boUIExt.DataTable
    ''' <summary>
    ''' 加载科目
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadAcctCode()
        ' Empties the account table first. If the query fails or returns nothing, Mtx_10 then
        ' shows no rows rather than stale ones.
        ioDtAcct.Rows.Clear()

        Try
            Dim lsSQL As String

            ' ROW_NUMBER numbers the accounts 1..n in account-code order and is cast to int for
            ' LineId. ISNULL turns a missing U_C2_Type into "", which falls outside the '1' to '5'
            ' list, so untyped accounts are left out.
            lsSQL = "Select cast(ROW_NUMBER() OVER (Order by t10.AcctCode) as int) LineId," & vbCrLf _
                  & "t10.U_C2_Type U_AcctType,t10.AcctCode,t10.AcctName " & vbCrLf _
                  & "From OACT t10 where ISNULL(t10.U_C2_Type,'') in ('1','2','3','4','5')"
            ioDtTemp.ExecuteQuery(lsSQL)
            ' When no account has a cost type, the AcctCode table stays empty.
            If Not ioDtTemp.IsRowEmpty(0) Then
                ' The rows are copied from the scratch table as data-only XML and loaded into the
                ' AcctCode table. The loaded rows carry the query aliases LineId, U_AcctType,
                ' AcctCode and AcctName.
                Dim lsXML As String = ioDtTemp.SerializeAsXML(boUIExt.BoDataTableXmlSelect.dxs_DataOnly)

                ioDtAcct.LoadSerializedXML(boUIExt.BoDataTableXmlSelect.dxs_DataOnly, lsXML)

            End If

        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        End Try

        ' The reload sits outside the Try, so Mtx_10 is refreshed even after a query error.
        ioMtx_10.LoadFromDataSource()
    End Sub

    ''' <summary>
    ''' ioDtAcct backs the account list. ioDtTemp is the shared scratch table for every query.
    ''' ioNetDt collects the detail rows that are handed to the C2122 form.
    ''' </summary>
    Private ioDtAcct As boUIExt.DataTable
    Private ioDtTemp As boUIExt.DataTable
    Private ioNetDt As DataTable

    Private ioRec_01 As boUIExt.Rectangle
    ''' <summary>
    ''' Mtx_10 shows the cost-typed accounts. Mtx_20 shows the check summary, and its double-click
    ''' opens the details.
    ''' </summary>
    Private WithEvents ioMtx_10 As boUIExt.Matrix
    Private WithEvents ioMtx_20 As boUIExt.Matrix
    ''' <summary>
    ''' 操作显示数据
    ''' </summary>
    ''' <param name="FormUID"></param>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Sub ioMtx_20_On_DoubleClick(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_DoubleClick

        ' Only the After phase of a double-click acts. Row 0 is skipped, and only the LineId
        ' column opens the details.
        If Not pVal.BeforeAction Then '当Event为After调试
            If pVal.Row <> 0 And pVal.ColUID = "LineId" Then
                Dim lsU_Type As String
                ' U_Type is read from the clicked summary row and trimmed. Values run from "1" to
                ' "10" and match the U_Type stored in the detail rows of ioNetDt.
                lsU_Type = ioMtx_20.GetValue("U_Type", pVal.Row)
                If Not String.IsNullOrEmpty(lsU_Type) Then lsU_Type = lsU_Type.Trim()


                Dim loCreFrm As boUIExt.FormCreationParams
                loCreFrm = MyApplication.CreateObject(boUIExt.BoCreatableObjectType.cot_FormCreationParams)
                loCreFrm.FormType = "C2122"

                ' The C2122 form receives the clicked check type and the ioNetDt instance filled
                ' by the last check run. Both parameters are added with permission ptp_None.
                loCreFrm.Params.Add("U_Type", lsU_Type, boUIExt.BoParamPermission.ptp_None) '检查类型
                loCreFrm.Params.Add("NetDt", ioNetDt, boUIExt.BoParamPermission.ptp_None) '表单数据
                ' The detail form opens modally on top of this form.
                loCreFrm.Modal = True

                MyApplication.Forms.AddEx(loCreFrm)
            End If
        End If

    End Sub

End Class
