' Builds and maintains the opening cost document for product costing. It has a header in @C2120
' and six line tables, which are refilled from system documents flagged U_C2_Init within the
' configured opening period. On creation the form reads the opening period and accounts from
' @C2060, creates or loads the @C2120 document, and sets up the dimension columns. The refresh
' button runs LoadMtx_10 through LoadMtx_60 in that order, because the production-order step fills
' ioNetDt and isWoEntryTtl, which the material and expense steps read; RefWoData then writes the
' per-order totals. Selecting an order row shows its material and expense lines through two form
' data tables whose Offset column points back into @C2124 and @C2126, so edits made there are
' written back. Every query shares ioDtTemp, so each result must be read before the next query
' runs.
Imports boUIExt

''' <summary>
''' 成本会计-产品成本期初
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class C2120
    Inherits FormExt

    ''' <summary>
    ''' Frame around Mtx_10; the resize handler keeps it 15 units wider and 10 units taller than
    ''' that matrix.
    ''' </summary>
    Private ioRec_01 As Rectangle
    Private WithEvents ioMtx_10 As Matrix
    Private WithEvents ioMtx_20 As Matrix
    Private WithEvents ioMtx_30 As Matrix
    Private WithEvents ioMtx_40 As Matrix
    Private WithEvents ioMtx_50 As Matrix
    Private WithEvents ioMtx_60 As Matrix
    ''' <summary>
    ''' Header source plus the six line sources. SetValue calls without a row index write the record
    ''' at the current Offset, so the code moves Offset before writing.
    ''' </summary>
    Private iodbds_C2120, iodbds_C2121, iodbds_C2122, iodbds_C2123, iodbds_C2124, iodbds_C2125, iodbds_C2126 As DBDataSource
    ''' <summary>
    ''' ioDtTemp is the single scratch table for every query in this form; CostCL and CostFY back
    ''' Mtx_50 and Mtx_60 and are rebuilt each time the selected order row changes.
    ''' </summary>
    Private ioDtTemp, ioDtCostCL, ioDtCostFY As DataTable

    Private WithEvents ioBtn_Ref As Button
    Private WithEvents ioBtn_GZ As Button
    Private WithEvents ioBtn_Init As Button
    Private WithEvents ioBtn_Show As Button
    Private WithEvents ioChxConf As CheckBox
    Private WithEvents ioSFld_10 As Folder
    Private WithEvents ioSFld_20 As Folder
    Private WithEvents ioFld_40 As Folder
    Private WithEvents ioBtn_OK As Button
    Private ioListYs As New Hashtable
    Private ioNetDt As New System.Data.DataTable
    ''' <summary>
    ''' Comma-separated order DocEntry list built by LoadMtx_40, for example "12,15", which
    ''' LoadMtx_50 splices into an IN clause.
    ''' </summary>
    Private isWoEntryTtl As String
    Private isbginAcct, isbginAcN As String

    ''' <summary>
    ''' True only while a handler has set U_UpType itself and is calling ClickOK; otherwise ClickOK
    ''' overwrites U_UpType with "0".
    ''' </summary>
    Private ibCheckSetUpType As Boolean = False

    ''' <summary>
    ''' Setup runs once the form exists (BeforeAction False). Setting BubbleEvent False when no
    ''' opening period is configured stops the rest of creation.
    ''' </summary>
    Private Sub C2120_On_Form_Create(ByVal BeforeAction As System.Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As System.Boolean) Handles Me.On_Form_Create
        If BeforeAction = False Then
            ioRec_01 = GetItemSpecific("Rec_01")
            ioBtn_Ref = GetItemSpecific("27")
            ioBtn_GZ = GetItemSpecific("25")
            ioBtn_Init = GetItemSpecific("24")
            ioBtn_Show = GetItemSpecific("28")
            ioChxConf = GetItemSpecific("Confirm")
            ioSFld_10 = GetItemSpecific("SFld_10")
            ioSFld_20 = GetItemSpecific("SFld_20")
            ioFld_40 = GetItemSpecific("Fld_40")
            ioBtn_OK = GetItemSpecific("1")

            ' Add creates the TempSql table here, while CostCL, CostFY and all seven DB sources
            ' are looked up by Item and must already exist in the form definition.
            ioDtTemp = MyForm.DataSources.DataTables.Add("TempSql")
            ioDtCostCL = MyForm.DataSources.DataTables.Item("CostCL")
            ioDtCostFY = MyForm.DataSources.DataTables.Item("CostFY")
            iodbds_C2120 = MyForm.DataSources.DBDataSources.Item("@C2120")
            iodbds_C2121 = MyForm.DataSources.DBDataSources.Item("@C2121")
            iodbds_C2122 = MyForm.DataSources.DBDataSources.Item("@C2122")
            iodbds_C2123 = MyForm.DataSources.DBDataSources.Item("@C2123")
            iodbds_C2124 = MyForm.DataSources.DBDataSources.Item("@C2124")
            iodbds_C2125 = MyForm.DataSources.DBDataSources.Item("@C2125")
            iodbds_C2126 = MyForm.DataSources.DBDataSources.Item("@C2126")

            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.SynchronizeDatasource = True
            ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ROW, False)
            ' Footer sums on LineTtl for the bound matrices; Mtx_40 instead sums its material,
            ' expense and grand total columns.
            ioMtx_10.Columns.Item("LineTtl").ColumnSetting.SumType = BoColumnSumType.BST_Sum
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SynchronizeDatasource = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ROW, False)
            ioMtx_20.Columns.Item("LineTtl").ColumnSetting.SumType = BoColumnSumType.BST_Sum
            ioMtx_30 = GetItemSpecific("Mtx_30")
            ioMtx_30.AutoSelectRow = True
            ioMtx_30.SynchronizeDatasource = True
            ioMtx_30.SetSelectionModeEx(BoMatrixSelect.ROW, False)
            ioMtx_30.Columns.Item("LineTtl").ColumnSetting.SumType = BoColumnSumType.BST_Sum

            ioMtx_40 = GetItemSpecific("Mtx_40")
            ioMtx_40.AutoSelectRow = True
            ioMtx_40.SynchronizeDatasource = True
            ioMtx_40.SetSelectionModeEx(BoMatrixSelect.ROW, False)
            ioMtx_40.Columns.Item("ClTotal").ColumnSetting.SumType = BoColumnSumType.BST_Sum
            ioMtx_40.Columns.Item("YSTotal").ColumnSetting.SumType = BoColumnSumType.BST_Sum
            ioMtx_40.Columns.Item("Total").ColumnSetting.SumType = BoColumnSumType.BST_Sum

            ioMtx_50 = GetItemSpecific("Mtx_50")
            ioMtx_50.AutoSelectRow = True
            ioMtx_50.SynchronizeDatasource = True
            ioMtx_50.SetSelectionModeEx(BoMatrixSelect.ROW, False)
            ioMtx_50.Columns.Item("LineTtl").ColumnSetting.SumType = BoColumnSumType.BST_Sum
            ioMtx_60 = GetItemSpecific("Mtx_60")
            ioMtx_60.AutoSelectRow = True
            ioMtx_60.SynchronizeDatasource = True
            ioMtx_60.SetSelectionModeEx(BoMatrixSelect.ROW, False)
            ioMtx_60.Columns.Item("LineTtl").ColumnSetting.SumType = BoColumnSumType.BST_Sum

            Dim lsSql As String
            Dim lsIntPrd, lsIntName, lsDocDate, lsStatus As String
            ' Reads the configuration row with Code 'C2': opening period entry and name, the
            ' period's end date from OFPR, the opening account and name, and the period status.
            lsSql = "Select U_IntPrd,U_IntName,t11.T_RefDate,t10.U_bginAcct,t10.U_bginAcN,t11.PeriodStat From [@C2060] t10
inner join OFPR t11 on t10.U_IntPrd=t11.AbsEntry
where t10.Code='C2'"
            ioDtTemp.ExecuteQuery(lsSql)
            lsIntPrd = "" : lsIntName = "" : lsStatus = ""
            ' With no configuration row lsIntPrd stays empty, and the check below aborts creation
            ' before lsDocDate is used.
            If ioDtTemp.IsRowEmpty(0) = False Then
                lsIntPrd = ioDtTemp.GetValue("U_IntPrd", 0)
                lsIntName = ioDtTemp.GetValue("U_IntName", 0)
                ' The period end date is formatted as yyyyMMdd, the string form the DB data source
                ' takes for dates, and becomes U_DocDate when a new header is created.
                lsDocDate = CDate(ioDtTemp.GetValue("T_RefDate", 0)).ToString("yyyyMMdd")
                isbginAcct = ioDtTemp.GetValue("U_bginAcct", 0)
                isbginAcN = ioDtTemp.GetValue("U_bginAcN", 0)
                lsStatus = ioDtTemp.GetValue("PeriodStat", 0)
            End If
            If String.IsNullOrEmpty(lsIntPrd) Then
                SetStatusBarMessage("P1030005", "期初期间没有设置！")
                BubbleEvent = False : Exit Sub
            End If

            ' Only the first stored document is used. If none exists, the header is filled and
            ' item 1 is clicked to submit it; otherwise the existing one is loaded by key.
            lsSql = "Select DocEntry From [@C2120]"
            ioDtTemp.ExecuteQuery(lsSql)
            If ioDtTemp.IsRowEmpty(0) Then
                iodbds_C2120.SetValue("U_IntPrd", lsIntPrd)
                iodbds_C2120.SetValue("U_IntName", lsIntName)
                iodbds_C2120.SetValue("U_DocDate", lsDocDate)
                ioBtn_OK.Item.Click(BoCellClickType.ct_Regular)
            Else
                Dim liTmp As Integer
                ' After GetByKey the period fields are overwritten with the configured period, so
                ' the later loaders query the current opening period rather than the stored one.
                Integer.TryParse(ioDtTemp.GetValue("DocEntry", 0), liTmp)
                MyForm.BusinessObject.GetByKey(Convert.ToString(liTmp))
                iodbds_C2120.SetValue("U_IntPrd", lsIntPrd)
                iodbds_C2120.SetValue("U_IntName", lsIntName)
            End If
            ' The period status from OFPR is shown through the Status user data source; it is not
            ' written to @C2120.
            MyForm.DataSources.UserDataSources.Item("Status").ValueEx = lsStatus

            Dim ldKey(0) As System.Data.DataColumn
            ' Schema of the order work table. Making WoEntry the primary key means adding a second
            ' row with the same entry throws a ConstraintException, and the Select in LoadMtx_50
            ' finds at most one row per order.
            ioNetDt.Columns.Add("WoEntry", GetType(Integer))
            ioNetDt.Columns.Add("Index", GetType(Integer))
            ioNetDt.Columns.Add("ClTotal", GetType(Decimal))
            ioNetDt.Columns.Add("YSTotal", GetType(Decimal))
            ldKey(0) = ioNetDt.Columns("WoEntry")
            ioNetDt.PrimaryKey = ldKey

            ' Order matters: FillODIM leaves the ODIM rows in ioDtTemp and InitODIM reads them
            ' from there, so no query may run in between.
            FillODIM() : InitODIM()

        End If
    End Sub

    ''' <summary>
    ''' Submits the header through item 1. The posting and confirm handlers check the form mode
    ''' after this call to tell whether the save completed.
    ''' </summary>
    Private Sub ClickOK()
        ' Unless a handler set the flag, U_UpType is reset to "0", so a plain save carries no
        ' posting or confirm request.
        If ibCheckSetUpType = False Then
            iodbds_C2120.SetValue("U_UpType", 0, "0")
        End If
        ' In OK mode the form has no pending changes, so switching to update mode makes the click
        ' on item 1 submit the header.
        If MyForm.Mode = BoFormMode.fm_OK_MODE Then MyForm.Mode = BoFormMode.fm_UPDATE_MODE
        ioBtn_OK.Item.Click(BoCellClickType.ct_Regular)
    End Sub
    ''' <summary>获取维度定义</summary>
    Private Sub FillODIM()
        Try
            Dim lsSql As String
            lsSql = " Select DimCode,DimActive,DimDesc  from ODIM "
            ioDtTemp.ExecuteQuery(lsSql)

        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub
    ''' <summary>初始化矩阵列成本中心显示，及列标题（最后添加ID）；</summary>
    Private Sub InitODIM()
        Try
            If ioDtTemp.IsRowEmpty(0) = False Then
                Dim lsDimCode, lsActive, lsDesc, lsTitle, lsColOcr, lsColOcrN As String
                Dim loOcrCode, loOcrName As Column
                For i = 0 To ioDtTemp.Rows.Count - 1
                    lsDimCode = ioDtTemp.GetValue("DimCode", i) : lsActive = ioDtTemp.GetValue("DimActive", i)
                    lsDesc = ioDtTemp.GetValue("DimDesc", i)
                    lsColOcr = "OcrCode" & lsDimCode : lsColOcrN = "OcrName" & lsDimCode
                    ' Columns.Item throws if a matrix lacks the named column; the catch then
                    ' reports the error and the remaining dimensions stay unconfigured.
                    loOcrCode = ioMtx_10.Columns.Item(lsColOcr) : loOcrName = ioMtx_10.Columns.Item(lsColOcrN)
                    lsTitle = lsDesc & "ID"
                    loOcrCode.TitleObject.Caption = lsTitle
                    loOcrName.TitleObject.Caption = lsDesc
                    If lsActive = "Y" Then
                        loOcrCode.Visible = True : loOcrName.Visible = True
                    Else
                        loOcrCode.Visible = False : loOcrName.Visible = False
                    End If

                    loOcrCode = ioMtx_20.Columns.Item(lsColOcr) : loOcrName = ioMtx_20.Columns.Item(lsColOcrN)
                    loOcrCode.TitleObject.Caption = lsTitle
                    loOcrName.TitleObject.Caption = lsDesc
                    If lsActive = "Y" Then
                        loOcrCode.Visible = True : loOcrName.Visible = True
                    Else
                        loOcrCode.Visible = False : loOcrName.Visible = False
                    End If

                    loOcrCode = ioMtx_30.Columns.Item(lsColOcr) : loOcrName = ioMtx_30.Columns.Item(lsColOcrN)
                    loOcrCode.TitleObject.Caption = lsTitle
                    loOcrName.TitleObject.Caption = lsDesc
                    If lsActive = "Y" Then
                        loOcrCode.Visible = True : loOcrName.Visible = True
                    Else
                        loOcrCode.Visible = False : loOcrName.Visible = False
                    End If

                    loOcrCode = ioMtx_50.Columns.Item(lsColOcr) : loOcrName = ioMtx_50.Columns.Item(lsColOcrN)
                    loOcrCode.TitleObject.Caption = lsTitle
                    loOcrName.TitleObject.Caption = lsDesc
                    If lsActive = "Y" Then
                        loOcrCode.Visible = True : loOcrName.Visible = True
                    Else
                        loOcrCode.Visible = False : loOcrName.Visible = False
                    End If
                Next
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Posting toggle. With header Status "O" it asks to post and sets Status "C" with U_UpType
    ''' "2"; otherwise it asks to reverse and sets Status "O" with U_UpType "3". Any prompt answer
    ''' other than 1 cancels before anything is changed.
    ''' </summary>
    Private Sub ioBtn_GZ_On_Pressed(ByVal FormUID As System.String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioBtn_GZ.On_Pressed
        If pVal.BeforeAction = False Then
            Dim lsStatus As String
            lsStatus = iodbds_C2120.GetValue("Status", 0)
            If lsStatus = "O" Then
                If MessageBox("B6060001", "该操作将对成本核算结果进行过账操作，是否继续！") <> 1 Then BubbleEvent = False : Exit Sub
            Else
                If MessageBox("B6060001", "该操作将对成本核算结果进行冲销过账操作，是否继续！") <> 1 Then BubbleEvent = False : Exit Sub
            End If

            If lsStatus = "O" Then
                iodbds_C2120.SetValue("Status", 0, "C") : iodbds_C2120.SetValue("U_UpType", 0, "2")
            Else
                iodbds_C2120.SetValue("Status", 0, "O") : iodbds_C2120.SetValue("U_UpType", 0, "3")
            End If
            ' Raised so ClickOK keeps the U_UpType just set instead of resetting it to "0".
            ibCheckSetUpType = True
            ClickOK()
            ' A form still in update mode after the click means the save did not go through, so
            ' Status is flipped back to its stored value. For example, "O" set to "C" and rejected
            ' returns to "O".
            If MyForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                If iodbds_C2120.GetValue("Status", 0) = "O" Then
                    iodbds_C2120.SetValue("Status", 0, "C")
                Else
                    iodbds_C2120.SetValue("Status", 0, "O")
                End If
            End If
            ' Cleared so later plain saves reset U_UpType again.
            ibCheckSetUpType = False
        End If
    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example A'1
    ''' becomes A''1; Nothing gives an empty string.
    ''' </summary>
    Private Function SqlStr(ByVal psValue As String) As String
        If psValue Is Nothing Then Return ""
        Return psValue.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Parses and re-emits an integer, so only digits reach the SQL text; unparseable input such as
    ''' "abc" becomes "0".
    ''' </summary>
    Private Function SqlInt(ByVal psValue As String) As String
        Dim liValue As Integer
        Integer.TryParse(psValue, liValue)
        Return Convert.ToString(liValue)
    End Function
    Private Sub LoadMtx_10(ByRef BubbleEvent As System.Boolean)
        iodbds_C2121.Clear()
        Try
            Dim lsSql, lsIntPrd As String

            lsIntPrd = iodbds_C2120.GetValue("U_IntPrd", 0)
            ' The period bounds come from OFPR by AbsEntry and both ends are inclusive. A missing
            ' U_C2_InitType defaults to '5' in the filter, so such documents match none of the
            ' loaders. The inner joins keep only inventory items in non-drop-ship warehouses that
            ' have an OITW row. U_Price is LineTotal divided by base quantity, rounded to six
            ' places: 100 over 3 units at NumPerMsr 1 gives 33.333333. InvAcct is the opening
            ' account and AcctCode the line's own account.
            lsSql = "Declare @FromDate as Date,@ToDate as Date
Select @FromDate=t10.F_RefDate,@ToDate=t10.T_RefDate From OFPR t10 where AbsEntry=" & SqlInt(lsIntPrd) & "
Select t10.ObjType,t10.DocEntry,t10.DocNum,t11.LineNum,t11.ItemCode,t11.U_M0_ItemVer ItemVer,t11.Dscription ItemName
,t11.WhsCode,t21.WhsName,t10.CardCode,t10.CardName,t10.DocDate
,t10.Comments,t11.BaseType,t11.BaseEntry,t11.BaseDocNum,t11.BaseLine
,t11.LineTotal,(t11.Quantity*t11.NumPerMsr) DocQty
,Round((t11.LineTotal/(t11.Quantity*t11.NumPerMsr)),6) U_Price
,t11.OcrCode,t11.OcrCode2,t11.OcrCode3,t11.OcrCode4,t11.OcrCode5
,t5.OcrName OcrName1,t6.OcrName OcrName2,t7.OcrName OcrName3,t8.OcrName OcrName4,t9.OcrName OcrName5
,'" & SqlStr(isbginAcct) & "' U_BalInvntAc
,t11.AcctCode U_TransferAc,t18.GLMethod,t18.ItmsGrpCod,t32.AcctName U_InvActN,t33.AcctName U_AcctName,t18.InvntryUom U_Unit
 From OPDN t10
inner join PDN1 t11 on t10.DocEntry =t11.DocEntry and t11.BaseType <>21 and t10.isIns='N'
inner join OITM t18 on t11.ItemCode =t18.ItemCode and t18.InvntItem ='Y'
inner join OITB t20 on t18.ItmsGrpCod=t20.ItmsGrpCod 
inner join OWHS t21 on t11.WhsCode =t21.WhsCode and t21.DropShip='N'
inner join OITW t22 on t18.ItemCode=t22.ItemCode and t11.WhsCode=t22.WhsCode 
LEFT join OACT t32 on  
t32.AcctCode='" & SqlStr(isbginAcct) & "' 
LEFT join OACT t33 on t11.AcctCode=t33.AcctCode  
left join OOCR t5 on t11.OcrCode=t5.OcrCode and t5.DimCode='1'
left join OOCR t6 on t11.OcrCode2=t6.OcrCode and t6.DimCode='2'
left join OOCR t7 on t11.OcrCode3=t7.OcrCode and t7.DimCode='3'
left join OOCR t8 on t11.OcrCode4=t8.OcrCode and t8.DimCode='4'
left join OOCR t9 on t11.OcrCode5=t9.OcrCode and t9.DimCode='5'
where t10.DocType ='I' and t11.Quantity >0 and isnull(t10.U_C2_Init,'N')='Y' 
and isnull(t10.U_C2_InitType,'5')='1'
and (t10.DocDate>=@FromDate and t10.DocDate <=@ToDate) order by t11.AcctCode,t11.ItemCode"
            ioDtTemp.ExecuteQuery(lsSql)

            If ioDtTemp.IsRowEmpty(0) = False Then
                Dim liTmp As String
                Dim lidTmp As Decimal
                Dim ldtmp As Date
                Dim liLine As Integer = 1
                For i = 0 To ioDtTemp.Rows.Count - 1
                    ' InsertRecord at Size appends a record; moving Offset to it makes the
                    ' index-less SetValue calls below fill that new record.
                    iodbds_C2121.InsertRecord(iodbds_C2121.Size)
                    iodbds_C2121.Offset = iodbds_C2121.Size - 1

                    liTmp = ioDtTemp.GetValue("ObjType", i) : iodbds_C2121.SetValue("U_BsType", liTmp)
                    liTmp = ioDtTemp.GetValue("DocEntry", i) : iodbds_C2121.SetValue("U_BsEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("DocNum", i) : iodbds_C2121.SetValue("U_BsNum", liTmp)
                    liTmp = ioDtTemp.GetValue("LineNum", i) : iodbds_C2121.SetValue("U_BsLine", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemCode", i) : iodbds_C2121.SetValue("U_ItemCode", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemVer", i) : iodbds_C2121.SetValue("U_ItemVer", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemName", i) : iodbds_C2121.SetValue("U_ItemName", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsCode", i) : iodbds_C2121.SetValue("U_WhsCode", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsName", i) : iodbds_C2121.SetValue("U_WhsName", liTmp)
                    liTmp = ioDtTemp.GetValue("CardCode", i) : iodbds_C2121.SetValue("U_CardCode", liTmp)
                    liTmp = ioDtTemp.GetValue("CardName", i) : iodbds_C2121.SetValue("U_CardName", liTmp)
                    liTmp = ioDtTemp.GetValue("Comments", i) : iodbds_C2121.SetValue("U_Memo", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseType", i) : iodbds_C2121.SetValue("U_BBSType", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseEntry", i) : iodbds_C2121.SetValue("U_BBEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseDocNum", i) : iodbds_C2121.SetValue("U_BBNum", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseLine", i) : iodbds_C2121.SetValue("U_BBLine", liTmp)
                    ' Decimal.TryParse leaves 0 on failure, so an unreadable amount, quantity or
                    ' price is stored as 0.
                    Decimal.TryParse(ioDtTemp.GetValue("LineTotal", i), lidTmp) : iodbds_C2121.SetValue("U_LineTtl", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("DocQty", i), lidTmp) : iodbds_C2121.SetValue("U_Qty", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("U_Price", i), lidTmp) : iodbds_C2121.SetValue("U_Price", Convert.ToString(lidTmp))
                    liTmp = ioDtTemp.GetValue("U_Unit", i) : iodbds_C2121.SetValue("U_Unit", liTmp)
                    liTmp = ioDtTemp.GetValue("ItmsGrpCod", i) : iodbds_C2121.SetValue("U_ItemGrp", liTmp)
                    liTmp = ioDtTemp.GetValue("GLMethod", i) : iodbds_C2121.SetValue("U_GLMethod", liTmp)
                    liTmp = ioDtTemp.GetValue("U_BalInvntAc", i) : iodbds_C2121.SetValue("U_InvAcct", liTmp)
                    liTmp = ioDtTemp.GetValue("U_InvActN", i) : iodbds_C2121.SetValue("U_InvActN", liTmp)
                    liTmp = ioDtTemp.GetValue("U_TransferAc", i) : iodbds_C2121.SetValue("U_AcctCode", liTmp)
                    liTmp = ioDtTemp.GetValue("U_AcctName", i) : iodbds_C2121.SetValue("U_AcctName", liTmp)

                    liTmp = ioDtTemp.GetValue("OcrCode", i) : iodbds_C2121.SetValue("U_OcrCode1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode2", i) : iodbds_C2121.SetValue("U_OcrCode2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode3", i) : iodbds_C2121.SetValue("U_OcrCode3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode4", i) : iodbds_C2121.SetValue("U_OcrCode4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode5", i) : iodbds_C2121.SetValue("U_OcrCode5", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName1", i) : iodbds_C2121.SetValue("U_OcrName1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName2", i) : iodbds_C2121.SetValue("U_OcrName2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName3", i) : iodbds_C2121.SetValue("U_OcrName3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName4", i) : iodbds_C2121.SetValue("U_OcrName4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName5", i) : iodbds_C2121.SetValue("U_OcrName5", liTmp)

                    ' The query returns a date; it is stored as a yyyyMMdd string.
                    ldtmp = ioDtTemp.GetValue("DocDate", i) : iodbds_C2121.SetValue("U_DocDate", ldtmp.ToString("yyyyMMdd"))

                    ' LineId runs 1, 2, 3 in query order (account, then item).
                    iodbds_C2121.SetValue("LineId", Convert.ToString(liLine))
                    liLine = liLine + 1
                Next
            End If
        Catch ex As Exception
            ' Setting BubbleEvent False makes the refresh handler stop before the later loaders
            ' run.
            MyApplication.SetStatusBarMessage(ex.ToString)
            BubbleEvent = False : Exit Sub
        Finally
            ioMtx_10.LoadFromDataSource()
        End Try
    End Sub
    Private Sub LoadMtx_20(ByRef BubbleEvent As System.Boolean)
        iodbds_C2122.Clear()
        Try
            Dim lsSql, lsIntPrd As String

            lsIntPrd = iodbds_C2120.GetValue("U_IntPrd", 0)
            lsSql = "Declare @FromDate as Date,@ToDate as Date
Select @FromDate=t10.F_RefDate,@ToDate=t10.T_RefDate From OFPR t10 where AbsEntry=" & SqlInt(lsIntPrd) & "
Select t10.ObjType,t10.DocEntry,t10.DocNum,t11.LineNum,t11.ItemCode,t11.U_M0_ItemVer ItemVer,t11.Dscription ItemName
,t11.WhsCode,t21.WhsName,t10.CardCode,t10.CardName,t10.DocDate
,t10.Comments,t11.BaseType,t11.BaseEntry,t11.BaseDocNum,t11.BaseLine
,isnull(t11.U_B2_CostTtl,0) LineTotal,(t11.Quantity*t11.NumPerMsr) DocQty
,Round((isnull(t11.U_B2_CostTtl,0)/(t11.Quantity*t11.NumPerMsr)),6) U_Price
,t11.OcrCode,t11.OcrCode2,t11.OcrCode3,t11.OcrCode4,t11.OcrCode5
,t5.OcrName OcrName1,t6.OcrName OcrName2,t7.OcrName OcrName3,t8.OcrName OcrName4,t9.OcrName OcrName5
,'" & SqlStr(isbginAcct) & "' U_BalInvntAc
,t11.CogsAcct U_TransferAc,t18.GLMethod,t18.ItmsGrpCod,t32.AcctName U_InvActN,t33.AcctName U_AcctName,t18.InvntryUom U_Unit
 From ODLN t10
inner join DLN1 t11 on t10.DocEntry =t11.DocEntry and t11.BaseType <>16  and t10.isIns='N'
inner join OITM t18 on t11.ItemCode =t18.ItemCode and t18.InvntItem ='Y'
inner join OITB t20 on t18.ItmsGrpCod=t20.ItmsGrpCod 
inner join OWHS t21 on t11.WhsCode =t21.WhsCode and t21.DropShip='N'
inner join OITW t22 on t18.ItemCode=t22.ItemCode and t11.WhsCode=t22.WhsCode 
LEFT join OACT t32 on 
t32.AcctCode='" & SqlStr(isbginAcct) & "'
LEFT join OACT t33 on t11.CogsAcct=t33.AcctCode 
left join OOCR t5 on t11.OcrCode=t5.OcrCode and t5.DimCode='1'
left join OOCR t6 on t11.OcrCode2=t6.OcrCode and t6.DimCode='2'
left join OOCR t7 on t11.OcrCode3=t7.OcrCode and t7.DimCode='3'
left join OOCR t8 on t11.OcrCode4=t8.OcrCode and t8.DimCode='4'
left join OOCR t9 on t11.OcrCode5=t9.OcrCode and t9.DimCode='5'
where t10.DocType ='I' and t11.Quantity >0 and isnull(t10.U_C2_Init,'N')='Y' 
and isnull(t10.U_C2_InitType,'5')='2'
and (t10.DocDate>=@FromDate and t10.DocDate <=@ToDate) order by t11.CogsAcct,t11.ItemCode"
            ioDtTemp.ExecuteQuery(lsSql)

            If ioDtTemp.IsRowEmpty(0) = False Then
                Dim liTmp As String
                Dim lidTmp As Decimal
                Dim ldtmp As Date
                Dim liLine As Integer = 1
                For i = 0 To ioDtTemp.Rows.Count - 1
                    iodbds_C2122.InsertRecord(iodbds_C2122.Size)
                    iodbds_C2122.Offset = iodbds_C2122.Size - 1

                    liTmp = ioDtTemp.GetValue("ObjType", i) : iodbds_C2122.SetValue("U_BsType", liTmp)
                    liTmp = ioDtTemp.GetValue("DocEntry", i) : iodbds_C2122.SetValue("U_BsEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("DocNum", i) : iodbds_C2122.SetValue("U_BsNum", liTmp)
                    liTmp = ioDtTemp.GetValue("LineNum", i) : iodbds_C2122.SetValue("U_BsLine", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemCode", i) : iodbds_C2122.SetValue("U_ItemCode", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemVer", i) : iodbds_C2122.SetValue("U_ItemVer", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemName", i) : iodbds_C2122.SetValue("U_ItemName", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsCode", i) : iodbds_C2122.SetValue("U_WhsCode", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsName", i) : iodbds_C2122.SetValue("U_WhsName", liTmp)
                    liTmp = ioDtTemp.GetValue("CardCode", i) : iodbds_C2122.SetValue("U_CardCode", liTmp)
                    liTmp = ioDtTemp.GetValue("CardName", i) : iodbds_C2122.SetValue("U_CardName", liTmp)
                    liTmp = ioDtTemp.GetValue("Comments", i) : iodbds_C2122.SetValue("U_Memo", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseType", i) : iodbds_C2122.SetValue("U_BBSType", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseEntry", i) : iodbds_C2122.SetValue("U_BBEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseDocNum", i) : iodbds_C2122.SetValue("U_BBNum", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseLine", i) : iodbds_C2122.SetValue("U_BBLine", liTmp)
                    Decimal.TryParse(ioDtTemp.GetValue("LineTotal", i), lidTmp) : iodbds_C2122.SetValue("U_LineTtl", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("DocQty", i), lidTmp) : iodbds_C2122.SetValue("U_Qty", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("U_Price", i), lidTmp) : iodbds_C2122.SetValue("U_Price", Convert.ToString(lidTmp))
                    liTmp = ioDtTemp.GetValue("U_Unit", i) : iodbds_C2122.SetValue("U_Unit", liTmp)
                    liTmp = ioDtTemp.GetValue("ItmsGrpCod", i) : iodbds_C2122.SetValue("U_ItemGrp", liTmp)
                    liTmp = ioDtTemp.GetValue("GLMethod", i) : iodbds_C2122.SetValue("U_GLMethod", liTmp)
                    liTmp = ioDtTemp.GetValue("U_BalInvntAc", i) : iodbds_C2122.SetValue("U_InvAcct", liTmp)
                    liTmp = ioDtTemp.GetValue("U_InvActN", i) : iodbds_C2122.SetValue("U_InvActN", liTmp)
                    liTmp = ioDtTemp.GetValue("U_TransferAc", i) : iodbds_C2122.SetValue("U_AcctCode", liTmp)
                    liTmp = ioDtTemp.GetValue("U_AcctName", i) : iodbds_C2122.SetValue("U_AcctName", liTmp)

                    liTmp = ioDtTemp.GetValue("OcrCode", i) : iodbds_C2122.SetValue("U_OcrCode1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode2", i) : iodbds_C2122.SetValue("U_OcrCode2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode3", i) : iodbds_C2122.SetValue("U_OcrCode3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode4", i) : iodbds_C2122.SetValue("U_OcrCode4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode5", i) : iodbds_C2122.SetValue("U_OcrCode5", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName1", i) : iodbds_C2122.SetValue("U_OcrName1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName2", i) : iodbds_C2122.SetValue("U_OcrName2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName3", i) : iodbds_C2122.SetValue("U_OcrName3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName4", i) : iodbds_C2122.SetValue("U_OcrName4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName5", i) : iodbds_C2122.SetValue("U_OcrName5", liTmp)

                    ldtmp = ioDtTemp.GetValue("DocDate", i) : iodbds_C2122.SetValue("U_DocDate", ldtmp.ToString("yyyyMMdd"))

                    iodbds_C2122.SetValue("LineId", Convert.ToString(liLine))
                    liLine = liLine + 1
                Next
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
            BubbleEvent = False : Exit Sub
        Finally
            ioMtx_20.LoadFromDataSource()
        End Try
    End Sub
    Private Sub LoadMtx_30(ByRef BubbleEvent As System.Boolean)
        iodbds_C2123.Clear()
        Try
            Dim lsSql, lsIntPrd As String

            lsIntPrd = iodbds_C2120.GetValue("U_IntPrd", 0)
            ' Here the roles of the accounts are swapped. InvAcct is chosen by the item's
            ' GLMethod: 'W' takes the warehouse account, 'C' the item-group account, anything else
            ' the item-warehouse account. AcctCode is the opening account. An issue of 4 units
            ' worth 80 becomes LineTotal -80, Qty -4 and Price -20, since only the numerator is
            ' negated.
            lsSql = "Declare @FromDate as Date,@ToDate as Date
Select @FromDate=t10.F_RefDate,@ToDate=t10.T_RefDate From OFPR t10 where AbsEntry=" & SqlInt(lsIntPrd) & "
Select t10.ObjType,t10.DocEntry,t10.DocNum,t11.LineNum,t11.ItemCode,t11.U_M0_ItemVer ItemVer,t11.Dscription ItemName
,t11.WhsCode,t21.WhsName,t10.DocDate
,t10.Comments,t11.BaseType,t11.BaseEntry,t11.BaseDocNum,t11.BaseLine
,isnull(t11.LineTotal,0) LineTotal,(t11.Quantity*t11.NumPerMsr) DocQty
,Round((isnull(t11.LineTotal,0)/(t11.Quantity*t11.NumPerMsr)),6) U_Price
,t11.OcrCode,t11.OcrCode2,t11.OcrCode3,t11.OcrCode4,t11.OcrCode5
,t5.OcrName OcrName1,t6.OcrName OcrName2,t7.OcrName OcrName3,t8.OcrName OcrName4,t9.OcrName OcrName5
,(Case when t18.GLMethod='W' then t21.BalInvntAc when t18.GLMethod='C' then t20.BalInvntAc else t22.BalInvntAc end) U_BalInvntAc
,'" & SqlStr(isbginAcct) & "' U_TransferAc,t18.GLMethod,t18.ItmsGrpCod,t32.AcctName U_InvActN,t33.AcctName U_AcctName,t18.InvntryUom U_Unit
 From OIGN t10
inner join IGN1 t11 on t10.DocEntry =t11.DocEntry
inner join OITM t18 on t11.ItemCode =t18.ItemCode and t18.InvntItem ='Y'
inner join OITB t20 on t18.ItmsGrpCod=t20.ItmsGrpCod 
inner join OWHS t21 on t11.WhsCode =t21.WhsCode and t21.DropShip='N'
inner join OITW t22 on t18.ItemCode=t22.ItemCode and t11.WhsCode=t22.WhsCode 
LEFT join OACT t32 on 
(Case when t18.GLMethod='W' then t21.BalInvntAc when t18.GLMethod='C' then t20.BalInvntAc else t22.BalInvntAc end)=t32.AcctCode
LEFT join OACT t33 on t33.AcctCode='" & SqlStr(isbginAcct) & "' 
left join OOCR t5 on t11.OcrCode=t5.OcrCode and t5.DimCode='1'
left join OOCR t6 on t11.OcrCode2=t6.OcrCode and t6.DimCode='2'
left join OOCR t7 on t11.OcrCode3=t7.OcrCode and t7.DimCode='3'
left join OOCR t8 on t11.OcrCode4=t8.OcrCode and t8.DimCode='4'
left join OOCR t9 on t11.OcrCode5=t9.OcrCode and t9.DimCode='5'
where t10.DocType ='I' and t11.Quantity >0 and isnull(t10.U_C2_Init,'N')='Y' 
and isnull(t10.U_C2_InitType,'5')='3' and t11.BaseType='-1' 
and (t10.DocDate>=@FromDate and t10.DocDate <=@ToDate) 
 union all 
Select t10.ObjType,t10.DocEntry,t10.DocNum,t11.LineNum,t11.ItemCode,t11.U_M0_ItemVer ItemVer,t11.Dscription ItemName
,t11.WhsCode,t21.WhsName,t10.DocDate
,t10.Comments,t11.BaseType,t11.BaseEntry,t11.BaseDocNum,t11.BaseLine
,isnull(-1*t11.LineTotal,0) LineTotal,(-1*t11.Quantity*t11.NumPerMsr) DocQty
,Round((isnull(-1*t11.LineTotal,0)/(t11.Quantity*t11.NumPerMsr)),6) U_Price
,t11.OcrCode,t11.OcrCode2,t11.OcrCode3,t11.OcrCode4,t11.OcrCode5
,t5.OcrName OcrName1,t6.OcrName OcrName2,t7.OcrName OcrName3,t8.OcrName OcrName4,t9.OcrName OcrName5
,(Case when t18.GLMethod='W' then t21.BalInvntAc when t18.GLMethod='C' then t20.BalInvntAc else t22.BalInvntAc end) U_BalInvntAc
,'" & SqlStr(isbginAcct) & "' U_TransferAc,t18.GLMethod,t18.ItmsGrpCod,t32.AcctName U_InvActN,t33.AcctName U_AcctName,t18.InvntryUom U_Unit
 From OIGE t10
inner join IGE1 t11 on t10.DocEntry =t11.DocEntry
inner join OITM t18 on t11.ItemCode =t18.ItemCode and t18.InvntItem ='Y'
inner join OITB t20 on t18.ItmsGrpCod=t20.ItmsGrpCod 
inner join OWHS t21 on t11.WhsCode =t21.WhsCode and t21.DropShip='N'
inner join OITW t22 on t18.ItemCode=t22.ItemCode and t11.WhsCode=t22.WhsCode 
LEFT join OACT t32 on 
(Case when t18.GLMethod='W' then t21.BalInvntAc when t18.GLMethod='C' then t20.BalInvntAc else t22.BalInvntAc end)=t32.AcctCode
LEFT join OACT t33 on t33.AcctCode='" & SqlStr(isbginAcct) & "' 
left join OOCR t5 on t11.OcrCode=t5.OcrCode and t5.DimCode='1'
left join OOCR t6 on t11.OcrCode2=t6.OcrCode and t6.DimCode='2'
left join OOCR t7 on t11.OcrCode3=t7.OcrCode and t7.DimCode='3'
left join OOCR t8 on t11.OcrCode4=t8.OcrCode and t8.DimCode='4'
left join OOCR t9 on t11.OcrCode5=t9.OcrCode and t9.DimCode='5'
where t10.DocType ='I' and t11.Quantity >0 and isnull(t10.U_C2_Init,'N')='Y' 
and isnull(t10.U_C2_InitType,'5')='3' and t11.BaseType='-1' 
and (t10.DocDate>=@FromDate and t10.DocDate <=@ToDate) "
            ioDtTemp.ExecuteQuery(lsSql)

            If ioDtTemp.IsRowEmpty(0) = False Then
                Dim liTmp As String
                Dim lidTmp As Decimal
                Dim ldtmp As Date
                Dim liLine As Integer = 1
                For i = 0 To ioDtTemp.Rows.Count - 1
                    iodbds_C2123.InsertRecord(iodbds_C2123.Size)
                    iodbds_C2123.Offset = iodbds_C2123.Size - 1

                    liTmp = ioDtTemp.GetValue("ObjType", i) : iodbds_C2123.SetValue("U_BsType", liTmp)
                    liTmp = ioDtTemp.GetValue("DocEntry", i) : iodbds_C2123.SetValue("U_BsEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("DocNum", i) : iodbds_C2123.SetValue("U_BsNum", liTmp)
                    liTmp = ioDtTemp.GetValue("LineNum", i) : iodbds_C2123.SetValue("U_BsLine", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemCode", i) : iodbds_C2123.SetValue("U_ItemCode", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemVer", i) : iodbds_C2123.SetValue("U_ItemVer", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemName", i) : iodbds_C2123.SetValue("U_ItemName", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsCode", i) : iodbds_C2123.SetValue("U_WhsCode", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsName", i) : iodbds_C2123.SetValue("U_WhsName", liTmp)
                    liTmp = ioDtTemp.GetValue("Comments", i) : iodbds_C2123.SetValue("U_Memo", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseType", i) : iodbds_C2123.SetValue("U_BBSType", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseEntry", i) : iodbds_C2123.SetValue("U_BBEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseDocNum", i) : iodbds_C2123.SetValue("U_BBNum", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseLine", i) : iodbds_C2123.SetValue("U_BBLine", liTmp)
                    Decimal.TryParse(ioDtTemp.GetValue("LineTotal", i), lidTmp) : iodbds_C2123.SetValue("U_LineTtl", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("DocQty", i), lidTmp) : iodbds_C2123.SetValue("U_Qty", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("U_Price", i), lidTmp) : iodbds_C2123.SetValue("U_Price", Convert.ToString(lidTmp))
                    liTmp = ioDtTemp.GetValue("U_Unit", i) : iodbds_C2123.SetValue("U_Unit", liTmp)
                    liTmp = ioDtTemp.GetValue("ItmsGrpCod", i) : iodbds_C2123.SetValue("U_ItemGrp", liTmp)
                    liTmp = ioDtTemp.GetValue("GLMethod", i) : iodbds_C2123.SetValue("U_GLMethod", liTmp)
                    liTmp = ioDtTemp.GetValue("U_BalInvntAc", i) : iodbds_C2123.SetValue("U_InvAcct", liTmp)
                    liTmp = ioDtTemp.GetValue("U_InvActN", i) : iodbds_C2123.SetValue("U_InvActN", liTmp)
                    liTmp = ioDtTemp.GetValue("U_TransferAc", i) : iodbds_C2123.SetValue("U_AcctCode", liTmp)
                    liTmp = ioDtTemp.GetValue("U_AcctName", i) : iodbds_C2123.SetValue("U_AcctName", liTmp)

                    liTmp = ioDtTemp.GetValue("OcrCode", i) : iodbds_C2123.SetValue("U_OcrCode1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode2", i) : iodbds_C2123.SetValue("U_OcrCode2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode3", i) : iodbds_C2123.SetValue("U_OcrCode3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode4", i) : iodbds_C2123.SetValue("U_OcrCode4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode5", i) : iodbds_C2123.SetValue("U_OcrCode5", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName1", i) : iodbds_C2123.SetValue("U_OcrName1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName2", i) : iodbds_C2123.SetValue("U_OcrName2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName3", i) : iodbds_C2123.SetValue("U_OcrName3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName4", i) : iodbds_C2123.SetValue("U_OcrName4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName5", i) : iodbds_C2123.SetValue("U_OcrName5", liTmp)

                    ldtmp = ioDtTemp.GetValue("DocDate", i) : iodbds_C2123.SetValue("U_DocDate", ldtmp.ToString("yyyyMMdd"))
                    iodbds_C2123.SetValue("LineId", Convert.ToString(liLine))
                    liLine = liLine + 1
                Next
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
            BubbleEvent = False : Exit Sub
        Finally
            ioMtx_30.LoadFromDataSource()
        End Try
    End Sub
    Private Sub LoadMtx_40(ByRef BubbleEvent As System.Boolean)
        iodbds_C2125.Clear() : ioListYs.Clear() : ioNetDt.Rows.Clear() : isWoEntryTtl = ""
        Try
            Dim lsSql, lsIntPrd As String

            lsIntPrd = iodbds_C2120.GetValue("U_IntPrd", 0)
            lsSql = "Select t10.DocEntry,t10.DocNum,t10.ItemCode,t10.U_M0_ItemVer ItemVer,t11.ItemName,t10.PlannedQty Qty
,t11.InvntryUom Unit,t10.Comments,t10.DueDate DocDate From OWOR t10
inner join OITM t11 on t10.ItemCode=t11.ItemCode
where t10.Status <>'C' and t10.U_C2_Init='Y' order by t10.ItemCode"
            ioDtTemp.ExecuteQuery(lsSql)

            If ioDtTemp.IsRowEmpty(0) = False Then
                Dim liTmp As String
                Dim lidTmp As Decimal
                Dim liTmp1 As Integer
                Dim ldtmp As Date
                Dim liLine As Integer = 1
                Dim ldDr As System.Data.DataRow
                For i = 0 To ioDtTemp.Rows.Count - 1
                    iodbds_C2125.InsertRecord(iodbds_C2125.Size)
                    iodbds_C2125.Offset = iodbds_C2125.Size - 1
                    ' A non-numeric DocEntry is stored as 0 and also becomes the ioNetDt key.
                    Integer.TryParse(ioDtTemp.GetValue("DocEntry", i), liTmp1) : iodbds_C2125.SetValue("U_WoEntry", Convert.ToString(liTmp1))
                    liTmp = ioDtTemp.GetValue("DocNum", i) : iodbds_C2125.SetValue("U_WoNum", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemCode", i) : iodbds_C2125.SetValue("U_ItemCode", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemVer", i) : iodbds_C2125.SetValue("U_ItemVer", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemName", i) : iodbds_C2125.SetValue("U_ItemName", liTmp)
                    liTmp = ioDtTemp.GetValue("Comments", i) : iodbds_C2125.SetValue("U_Memo", liTmp)
                    Decimal.TryParse(ioDtTemp.GetValue("Qty", i), lidTmp) : iodbds_C2125.SetValue("U_Qty", Convert.ToString(lidTmp))
                    liTmp = ioDtTemp.GetValue("Unit", i) : iodbds_C2125.SetValue("U_Unit", liTmp)
                    ldtmp = ioDtTemp.GetValue("DocDate", i) : iodbds_C2125.SetValue("U_DocDate", ldtmp.ToString("yyyyMMdd"))
                    iodbds_C2125.SetValue("LineId", Convert.ToString(liLine))
                    ldDr = ioNetDt.NewRow()
                    ' Index records this order's record offset so RefWoData and LoadMtx_60 can
                    ' reach the same @C2125 record later; both totals start at 0.
                    ldDr.Item("WoEntry") = liTmp1 : ldDr.Item("Index") = iodbds_C2125.Offset
                    ldDr.Item("ClTotal") = 0 : ldDr.Item("YSTotal") = 0
                    ioNetDt.Rows.Add(ldDr)
                    ' Each order entry is appended with a trailing comma, for example "12,15,".
                    isWoEntryTtl = isWoEntryTtl & Convert.ToString(liTmp1) & ","

                    liLine = liLine + 1
                Next
                ' Removes the trailing comma: "12,15," becomes "12,15".
                If String.IsNullOrEmpty(isWoEntryTtl) = False Then isWoEntryTtl = Left(isWoEntryTtl, isWoEntryTtl.Length - 1)
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
            BubbleEvent = False : Exit Sub
        Finally
        End Try
    End Sub
    Private Sub LoadMtx_50(ByRef BubbleEvent As System.Boolean)
        iodbds_C2124.Clear()
        Try
            Dim lsSql, lsIntPrd As String

            lsIntPrd = iodbds_C2120.GetValue("U_IntPrd", 0)
            lsSql = "Declare @FromDate as Date,@ToDate as Date
Select @FromDate=t10.F_RefDate,@ToDate=t10.T_RefDate From OFPR t10 where AbsEntry=" & SqlInt(lsIntPrd) & "
Select t10.ObjType,t10.DocEntry,t10.DocNum,t11.LineNum,t11.ItemCode,t11.U_M0_ItemVer ItemVer,t11.Dscription ItemName
,t11.WhsCode,t21.WhsName,t10.DocDate
,t10.Comments,t11.BaseType,t11.BaseEntry,t11.BaseDocNum,t11.BaseLine
,isnull(t11.U_B2_CostTtl,0) LineTotal,(t11.Quantity*t11.NumPerMsr) DocQty
,Round((isnull(t11.U_B2_CostTtl,0)/(t11.Quantity*t11.NumPerMsr)),6) U_Price
,t11.OcrCode,t11.OcrCode2,t11.OcrCode3,t11.OcrCode4,t11.OcrCode5
,t5.OcrName OcrName1,t6.OcrName OcrName2,t7.OcrName OcrName3,t8.OcrName OcrName4,t9.OcrName OcrName5
,'" & SqlStr(isbginAcct) & "' U_BalInvntAc
,t11.AcctCode U_TransferAc,t18.GLMethod,t18.ItmsGrpCod,t32.AcctName U_InvActN,t33.AcctName U_AcctName,t18.InvntryUom U_Unit
 From OIGE t10
inner join IGE1 t11 on t10.DocEntry =t11.DocEntry
inner join OITM t18 on t11.ItemCode =t18.ItemCode and t18.InvntItem ='Y'
inner join OITB t20 on t18.ItmsGrpCod=t20.ItmsGrpCod 
inner join OWHS t21 on t11.WhsCode =t21.WhsCode and t21.DropShip='N'
inner join OITW t22 on t18.ItemCode=t22.ItemCode and t11.WhsCode=t22.WhsCode 
LEFT join OACT t32 on 
t32.AcctCode='" & SqlStr(isbginAcct) & "'
LEFT join OACT t33 on t11.AcctCode=t33.AcctCode 
left join OOCR t5 on t11.OcrCode=t5.OcrCode and t5.DimCode='1'
left join OOCR t6 on t11.OcrCode2=t6.OcrCode and t6.DimCode='2'
left join OOCR t7 on t11.OcrCode3=t7.OcrCode and t7.DimCode='3'
left join OOCR t8 on t11.OcrCode4=t8.OcrCode and t8.DimCode='4'
left join OOCR t9 on t11.OcrCode5=t9.OcrCode and t9.DimCode='5'
where t10.DocType ='I' and t11.Quantity >0 and isnull(t10.U_C2_Init,'N')='Y' 
and isnull(t10.U_C2_InitType,'5')='4' and t11.BaseType =202"
            ' With no orders the query gets "1=0" and returns no rows, instead of an empty IN
            ' list.
            If String.IsNullOrEmpty(isWoEntryTtl) = False Then
                lsSql = lsSql & " and t11.BaseEntry in(" & isWoEntryTtl & ")"
            Else
                lsSql = lsSql & " and 1=0"
            End If

            lsSql = lsSql & "and (t10.DocDate>=@FromDate and t10.DocDate <=@ToDate) order by t11.AcctCode,t11.ItemCode"
            ioDtTemp.ExecuteQuery(lsSql)

            If ioDtTemp.IsRowEmpty(0) = False Then
                Dim liTmp As String
                Dim lidTmp As Decimal
                Dim ldtmp As Date
                Dim liLine As Integer = 1
                Dim liWoEntry As Integer
                Dim lsWhere As String
                Dim ldDr() As System.Data.DataRow
                Dim ldtmp2 As System.Data.DataRow
                Dim lidCL As Decimal
                Dim lidCUrTtl As Decimal
                For i = 0 To ioDtTemp.Rows.Count - 1
                    ' The line's BaseEntry is its order's DocEntry; lines whose order has no
                    ' ioNetDt row are skipped and get no record.
                    Integer.TryParse(ioDtTemp.GetValue("BaseEntry", i), liWoEntry)
                    lsWhere = "WoEntry=" & Convert.ToString(liWoEntry)
                    ldDr = ioNetDt.Select(lsWhere)
                    If ldDr.Length > 0 Then
                        ldtmp2 = ldDr(0)
                        lidCL = ldtmp2.Item("ClTotal")
                    Else
                        Continue For
                    End If

                    iodbds_C2124.InsertRecord(iodbds_C2124.Size)
                    iodbds_C2124.Offset = iodbds_C2124.Size - 1

                    liTmp = ioDtTemp.GetValue("ObjType", i) : iodbds_C2124.SetValue("U_BsType", liTmp)
                    liTmp = ioDtTemp.GetValue("DocEntry", i) : iodbds_C2124.SetValue("U_BsEntry", liTmp)
                    liTmp = ioDtTemp.GetValue("DocNum", i) : iodbds_C2124.SetValue("U_BsNum", liTmp)
                    liTmp = ioDtTemp.GetValue("LineNum", i) : iodbds_C2124.SetValue("U_BsLine", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemCode", i) : iodbds_C2124.SetValue("U_ItemCode", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemVer", i) : iodbds_C2124.SetValue("U_ItemVer", liTmp)
                    liTmp = ioDtTemp.GetValue("ItemName", i) : iodbds_C2124.SetValue("U_ItemName", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsCode", i) : iodbds_C2124.SetValue("U_WhsCode", liTmp)
                    liTmp = ioDtTemp.GetValue("WhsName", i) : iodbds_C2124.SetValue("U_WhsName", liTmp)
                    liTmp = ioDtTemp.GetValue("Comments", i) : iodbds_C2124.SetValue("U_Memo", liTmp)
                    iodbds_C2124.SetValue("U_WoEntry", Convert.ToString(liWoEntry))
                    liTmp = ioDtTemp.GetValue("BaseDocNum", i) : iodbds_C2124.SetValue("U_WoNum", liTmp)
                    liTmp = ioDtTemp.GetValue("BaseLine", i) : iodbds_C2124.SetValue("U_BBLine", liTmp)
                    Decimal.TryParse(ioDtTemp.GetValue("LineTotal", i), lidCUrTtl) : iodbds_C2124.SetValue("U_LineTtl", Convert.ToString(lidCUrTtl))
                    Decimal.TryParse(ioDtTemp.GetValue("DocQty", i), lidTmp) : iodbds_C2124.SetValue("U_Qty", Convert.ToString(lidTmp))
                    Decimal.TryParse(ioDtTemp.GetValue("U_Price", i), lidTmp) : iodbds_C2124.SetValue("U_Price", Convert.ToString(lidTmp))
                    liTmp = ioDtTemp.GetValue("U_Unit", i) : iodbds_C2124.SetValue("U_Unit", liTmp)
                    liTmp = ioDtTemp.GetValue("ItmsGrpCod", i) : iodbds_C2124.SetValue("U_ItemGrp", liTmp)
                    liTmp = ioDtTemp.GetValue("GLMethod", i) : iodbds_C2124.SetValue("U_GLMethod", liTmp)
                    liTmp = ioDtTemp.GetValue("U_BalInvntAc", i) : iodbds_C2124.SetValue("U_InvAcct", liTmp)
                    liTmp = ioDtTemp.GetValue("U_InvActN", i) : iodbds_C2124.SetValue("U_InvActN", liTmp)
                    liTmp = ioDtTemp.GetValue("U_TransferAc", i) : iodbds_C2124.SetValue("U_AcctCode", liTmp)
                    liTmp = ioDtTemp.GetValue("U_AcctName", i) : iodbds_C2124.SetValue("U_AcctName", liTmp)

                    liTmp = ioDtTemp.GetValue("OcrCode", i) : iodbds_C2124.SetValue("U_OcrCode1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode2", i) : iodbds_C2124.SetValue("U_OcrCode2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode3", i) : iodbds_C2124.SetValue("U_OcrCode3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode4", i) : iodbds_C2124.SetValue("U_OcrCode4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrCode5", i) : iodbds_C2124.SetValue("U_OcrCode5", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName1", i) : iodbds_C2124.SetValue("U_OcrName1", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName2", i) : iodbds_C2124.SetValue("U_OcrName2", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName3", i) : iodbds_C2124.SetValue("U_OcrName3", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName4", i) : iodbds_C2124.SetValue("U_OcrName4", liTmp)
                    liTmp = ioDtTemp.GetValue("OcrName5", i) : iodbds_C2124.SetValue("U_OcrName5", liTmp)

                    ldtmp = ioDtTemp.GetValue("DocDate", i) : iodbds_C2124.SetValue("U_DocDate", ldtmp.ToString("yyyyMMdd"))

                    ' Adds this line's total to the order's material total. Lines of 100 and 50 on
                    ' order 12 leave ClTotal 150.
                    ldtmp2.BeginEdit()
                    ldtmp2.Item("ClTotal") = lidCL + lidCUrTtl
                    ldtmp2.EndEdit()

                    iodbds_C2124.SetValue("LineId", Convert.ToString(liLine))
                    liLine = liLine + 1
                Next
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
            BubbleEvent = False : Exit Sub
        End Try
    End Sub
    Private Sub LoadMtx_60(ByRef BubbleEvent As System.Boolean)
        Dim loHashT As New Hashtable
        Dim liWoEntry, liIndex As Integer
        Dim lsItemCode, lsItemName, lsAcct, lsTmp, lsAcct2, lsAcctN As String, lidTtl As Decimal
        For i = 0 To iodbds_C2126.Size - 1
            Integer.TryParse(iodbds_C2126.GetValue("U_WoEntry", i), liWoEntry)
            lsItemCode = iodbds_C2126.GetValue("U_ItemCode", i)
            lsTmp = Convert.ToString(liWoEntry) & vbTab & lsItemCode
            lsAcct = iodbds_C2126.GetValue("U_InvAcct", i) : lsAcctN = iodbds_C2126.GetValue("U_InvActN", i)
            Decimal.TryParse(iodbds_C2126.GetValue("U_LineTtl", i), lidTtl)
            ' Blank account or name is stored as a single space in the snapshot; the Trim below
            ' turns it back into an empty value.
            If String.IsNullOrEmpty(lsAcct) = False Then lsAcct = lsAcct.Trim
            If String.IsNullOrEmpty(lsAcct) Then lsAcct = " "
            If String.IsNullOrEmpty(lsAcctN) = False Then lsAcctN = lsAcctN.Trim
            If String.IsNullOrEmpty(lsAcctN) Then lsAcctN = " "
            ' The snapshot value always holds two tabs, so the Split below yields three fields:
            ' account, name and total.
            lsAcct2 = lsAcct & vbTab & lsAcctN & vbTab & Convert.ToString(lidTtl)
            If loHashT.ContainsKey(lsTmp) = False Then
                loHashT.Add(lsTmp, lsAcct2)
            End If
        Next
        iodbds_C2126.Clear()

        Try
            Dim lsSql, lsAcctCode, lsAcctName As String
            Dim lsKey As String, lsValue() As String
            Dim liWoNum As Integer
            Dim lidYS As Decimal

            lsSql = "Select Code,Name,U_WipAcct,U_WipActN from [@C2010] where U_Status='1'"
            ioDtTemp.ExecuteQuery(lsSql)
            Dim ldDr As System.Data.DataRow

            For Each ldDr In ioNetDt.Rows
                liIndex = ldDr.Item("Index")
                Integer.TryParse(iodbds_C2125.GetValue("U_WoEntry", liIndex), liWoEntry)
                Integer.TryParse(iodbds_C2125.GetValue("U_WoNum", liIndex), liWoNum)
                lidYS = 0
                ' Inner loop over all active @C2010 rows, so 3 orders and 4 active rows give 12
                ' records.
                For i = 0 To ioDtTemp.Rows.Count - 1
                    lsItemCode = ioDtTemp.GetValue("Code", i) : lsItemName = ioDtTemp.GetValue("Name", i)
                    lsAcctCode = ioDtTemp.GetValue("U_WipAcct", i) : lsAcctName = ioDtTemp.GetValue("U_WipActN", i)

                    iodbds_C2126.InsertRecord(iodbds_C2126.Size)
                    iodbds_C2126.Offset = iodbds_C2126.Size - 1

                    iodbds_C2126.SetValue("U_WoEntry", Convert.ToString(liWoEntry))
                    iodbds_C2126.SetValue("U_WoNum", Convert.ToString(liWoNum))
                    iodbds_C2126.SetValue("U_ItemCode", lsItemCode)
                    iodbds_C2126.SetValue("U_ItemName", lsItemName)
                    iodbds_C2126.SetValue("U_AcctCode", lsAcctCode)
                    iodbds_C2126.SetValue("U_AcctName", lsAcctName)

                    lsAcct = "" : lsAcctN = "" : lidTtl = 0
                    lsKey = Convert.ToString(liWoEntry) & vbTab & lsItemCode
                    ' Pairs not found in the snapshot start with no account and a total of 0.
                    If loHashT.ContainsKey(lsKey) Then
                        lsTmp = Convert.ToString(loHashT.Item(lsKey))
                        lsValue = lsTmp.Split(vbTab)
                        lsAcct = lsValue(0) : lsAcctN = lsValue(1)
                        Decimal.TryParse(lsValue(2), lidTtl)
                    End If
                    ' The account, its name and the line total are carried over from the
                    ' snapshot; a row that had no account gets the opening account.
                    If lsAcct.Trim = "" Then lsAcct = isbginAcct : lsAcctN = isbginAcN
                    iodbds_C2126.SetValue("U_InvAcct", lsAcct)
                    iodbds_C2126.SetValue("U_InvActN", lsAcctN.Trim)
                    iodbds_C2126.SetValue("U_LineTtl", Convert.ToString(lidTtl))

                    ' Sums the carried-over totals of this order's expense rows; the result
                    ' becomes its YSTotal.
                    lidYS = lidYS + lidTtl
                Next
                ldDr.BeginEdit()
                ldDr.Item("YSTotal") = lidYS
                ldDr.EndEdit()
            Next
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
            BubbleEvent = False : Exit Sub
        End Try
    End Sub
    Private Sub RefWoData()
        Dim liTmp As Integer
        Dim lidCL, lidYS, lidTtl As Decimal
        For Each ldDr As System.Data.DataRow In ioNetDt.Rows
            liTmp = ldDr.Item("Index")
            lidCL = ldDr.Item("ClTotal")
            lidYS = ldDr.Item("YSTotal")
            lidTtl = lidCL + lidYS
            iodbds_C2125.Offset = liTmp
            iodbds_C2125.SetValue("U_ClTotal", Convert.ToString(lidCL))
            iodbds_C2125.SetValue("U_YSTotal", Convert.ToString(lidYS))
            iodbds_C2125.SetValue("U_Total", Convert.ToString(lidTtl))
        Next
    End Sub
    Private Sub LoadMtx_50ByLine(ByVal liRow As Integer)
        ioDtCostCL.Rows.Clear()
        Try
            Dim lsTmp As String
            Dim lidTmp As Decimal, ldTmp As Date
            Dim liWoEntry, liWoEntryT As Integer
            Dim liLine As Integer = 1
            Integer.TryParse(ioMtx_40.GetValue("WoEntry", liRow), liWoEntry)
            For i = 0 To iodbds_C2124.Size - 1
                Integer.TryParse(iodbds_C2124.GetValue("U_WoEntry", i), liWoEntryT)
                If liWoEntry = liWoEntryT Then
                    ' Rows.Add(1) appends one row, and Offset points the two-argument SetValue
                    ' calls at it.
                    ioDtCostCL.Rows.Add(1)
                    ioDtCostCL.Rows.Offset = ioDtCostCL.Rows.Count - 1
                    lsTmp = iodbds_C2124.GetValue("U_BsType", i) : ioDtCostCL.SetValue("U_BsType", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_BsEntry", i) : ioDtCostCL.SetValue("U_BsEntry", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_BsNum", i) : ioDtCostCL.SetValue("U_BsNum", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_BsLine", i) : ioDtCostCL.SetValue("U_BsLine", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_ItemCode", i) : ioDtCostCL.SetValue("U_ItemCode", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_ItemVer", i) : ioDtCostCL.SetValue("U_ItemVer", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_ItemName", i) : ioDtCostCL.SetValue("U_ItemName", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_WhsCode", i) : ioDtCostCL.SetValue("U_WhsCode", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_WhsName", i) : ioDtCostCL.SetValue("U_WhsName", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_Memo", i) : ioDtCostCL.SetValue("U_Memo", lsTmp)
                    ioDtCostCL.SetValue("U_WoEntry", Convert.ToString(liWoEntry))
                    lsTmp = iodbds_C2124.GetValue("U_WoNum", i) : ioDtCostCL.SetValue("U_WoNum", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_BBLine", i) : ioDtCostCL.SetValue("U_BBLine", lsTmp)
                    Decimal.TryParse(iodbds_C2124.GetValue("U_LineTtl", i), lidTmp) : ioDtCostCL.SetValue("U_LineTtl", Convert.ToString(lidTmp))
                    Decimal.TryParse(iodbds_C2124.GetValue("U_Qty", i), lidTmp) : ioDtCostCL.SetValue("U_Qty", Convert.ToString(lidTmp))
                    Decimal.TryParse(iodbds_C2124.GetValue("U_Price", i), lidTmp) : ioDtCostCL.SetValue("U_Price", Convert.ToString(lidTmp))
                    lsTmp = iodbds_C2124.GetValue("U_Unit", i) : ioDtCostCL.SetValue("U_Unit", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_ItemGrp", i) : ioDtCostCL.SetValue("U_ItemGrp", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_GLMethod", i) : ioDtCostCL.SetValue("U_GLMethod", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_InvAcct", i) : ioDtCostCL.SetValue("U_InvAcct", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_InvActN", i) : ioDtCostCL.SetValue("U_InvActN", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_AcctCode", i) : ioDtCostCL.SetValue("U_AcctCode", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_AcctName", i) : ioDtCostCL.SetValue("U_AcctName", lsTmp)

                    lsTmp = iodbds_C2124.GetValue("U_OcrCode1", i) : ioDtCostCL.SetValue("U_OcrCode1", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrCode2", i) : ioDtCostCL.SetValue("U_OcrCode2", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrCode3", i) : ioDtCostCL.SetValue("U_OcrCode3", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrCode4", i) : ioDtCostCL.SetValue("U_OcrCode4", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrCode5", i) : ioDtCostCL.SetValue("U_OcrCode5", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrName1", i) : ioDtCostCL.SetValue("U_OcrName1", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrName2", i) : ioDtCostCL.SetValue("U_OcrName2", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrName3", i) : ioDtCostCL.SetValue("U_OcrName3", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrName4", i) : ioDtCostCL.SetValue("U_OcrName4", lsTmp)
                    lsTmp = iodbds_C2124.GetValue("U_OcrName5", i) : ioDtCostCL.SetValue("U_OcrName5", lsTmp)

                    lsTmp = iodbds_C2124.GetValue("U_DocDate", i)
                    ' @C2124 holds the date as yyyyMMdd text, while the CostCL column takes a
                    ' Date, so it is parsed exactly with the invariant culture.
                    Date.TryParseExact(lsTmp, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, ldTmp)
                    ioDtCostCL.SetValue("U_DocDate", ldTmp)
                    ' Offset keeps the source record's position in @C2124 so a grid row can be
                    ' mapped back to its record.
                    ioDtCostCL.SetValue("Offset", Convert.ToString(i))
                    ioDtCostCL.SetValue("LineId", Convert.ToString(liLine))
                    liLine = liLine + 1
                End If
            Next
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        Finally
            ioMtx_50.LoadFromDataSource()
        End Try
    End Sub

    Private Sub LoadMtx_60ByLine(ByVal liRow As Integer)
        ioDtCostFY.Rows.Clear()
        Try
            Dim lsTmp As String
            Dim lidTmp As Decimal
            Dim liWoEntry, liWoEntryT As Integer
            Dim liLine As Integer = 1
            Integer.TryParse(ioMtx_40.GetValue("WoEntry", liRow), liWoEntry)
            For i = 0 To iodbds_C2126.Size - 1
                Integer.TryParse(iodbds_C2126.GetValue("U_WoEntry", i), liWoEntryT)
                If liWoEntry = liWoEntryT Then
                    ioDtCostFY.Rows.Add(1)
                    ioDtCostFY.Rows.Offset = ioDtCostFY.Rows.Count - 1
                    lsTmp = iodbds_C2126.GetValue("U_ItemCode", i) : ioDtCostFY.SetValue("U_ItemCode", lsTmp)
                    lsTmp = iodbds_C2126.GetValue("U_ItemName", i) : ioDtCostFY.SetValue("U_ItemName", lsTmp)
                    lsTmp = iodbds_C2126.GetValue("U_Memo", i) : ioDtCostFY.SetValue("U_Memo", lsTmp)
                    ioDtCostFY.SetValue("U_WoEntry", Convert.ToString(liWoEntry))
                    lsTmp = iodbds_C2126.GetValue("U_WoNum", i) : ioDtCostFY.SetValue("U_WoNum", lsTmp)
                    Decimal.TryParse(iodbds_C2126.GetValue("U_LineTtl", i), lidTmp) : ioDtCostFY.SetValue("U_LineTtl", Convert.ToString(lidTmp))
                    lsTmp = iodbds_C2126.GetValue("U_InvAcct", i) : ioDtCostFY.SetValue("U_InvAcct", lsTmp)
                    lsTmp = iodbds_C2126.GetValue("U_InvActN", i) : ioDtCostFY.SetValue("U_InvActN", lsTmp)
                    lsTmp = iodbds_C2126.GetValue("U_AcctCode", i) : ioDtCostFY.SetValue("U_AcctCode", lsTmp)
                    lsTmp = iodbds_C2126.GetValue("U_AcctName", i) : ioDtCostFY.SetValue("U_AcctName", lsTmp)
                    lsTmp = iodbds_C2126.GetValue("U_Memo", i) : ioDtCostFY.SetValue("U_Memo", lsTmp)

                    ioDtCostFY.SetValue("Offset", Convert.ToString(i))
                    ioDtCostFY.SetValue("LineId", Convert.ToString(liLine))

                    liLine = liLine + 1
                End If
            Next
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        Finally
            ioMtx_60.LoadFromDataSource()
        End Try
    End Sub
    ''' <summary>
    ''' The folder shows whichever sub-tab is active: pane 4 for the material lines, pane 5 for the
    ''' expense lines. If neither is selected, SFld_10 is selected so a sub-tab is active.
    ''' </summary>
    Private Sub ioFld_40_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioFld_40.On_Pressed
        If pVal.BeforeAction = False Then
            If ioSFld_10.Selected Then
                MyForm.PaneLevel = 4
            ElseIf ioSFld_20.Selected Then
                MyForm.PaneLevel = 5
            Else
                ioSFld_10.Select()
            End If
        End If
    End Sub

    Private Sub ioSFld_10_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioSFld_10.On_Pressed
        If pVal.BeforeAction = False Then
            MyForm.PaneLevel = 4
        End If
    End Sub

    Private Sub ioSFld_20_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioSFld_20.On_Pressed
        If pVal.BeforeAction = False Then
            MyForm.PaneLevel = 5
        End If
    End Sub

    ''' <summary>
    ''' Lays out the order and detail matrices from Mtx_10's width. VB "/" divides as floating point
    ''' and rounding happens on assignment. Width 1013 gives 202.6, rounded to 203, so Mtx_40 gets
    ''' 406 and Mtx_50 and Mtx_60 get 594. Mtx_50 and Mtx_60 are 25 units shorter than Mtx_40 to
    ''' leave room for the sub-tabs.
    ''' </summary>
    Private Sub C2120_On_Form_Resize(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles Me.On_Form_Resize
        If pVal.BeforeAction = False Then
            ioRec_01.Item.Width = ioMtx_10.Item.Width + 15
            ioRec_01.Item.Height = ioMtx_10.Item.Height + 10
            Dim liWidth As Integer = ioMtx_10.Item.Width
            Dim liTemp As Integer = liWidth / 5
            ioMtx_40.Item.Width = liTemp * 2 : ioMtx_40.Item.Height = ioMtx_10.Item.Height
            ioSFld_10.Item.Left = ioMtx_40.Item.Left + ioMtx_40.Item.Width + 10
            ioSFld_20.Item.Left = ioSFld_10.Item.Left + ioSFld_10.Item.Width
            ioMtx_50.Item.Left = ioSFld_10.Item.Left : ioMtx_50.Item.Width = liTemp * 3 - 15
            ioMtx_50.Item.Height = ioMtx_40.Item.Height - 25
            ioMtx_60.Item.Left = ioSFld_10.Item.Left : ioMtx_60.Item.Width = ioMtx_50.Item.Width
            ioMtx_60.Item.Height = ioMtx_50.Item.Height
        End If
    End Sub

    ''' <summary>
    ''' Full refresh after confirmation. The loaders run in a fixed order because LoadMtx_50 and
    ''' LoadMtx_60 read the order state from LoadMtx_40, and each one stops the chain by clearing
    ''' BubbleEvent on error. RefWoData then writes the totals before Mtx_40 is displayed.
    ''' </summary>
    Private Sub ioBtn_Ref_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioBtn_Ref.On_Pressed
        If pVal.BeforeAction = False Then
            If MessageBox("B6060001", "将重新从系统中提取期初类型的数据，是否继续！") <> 1 Then BubbleEvent = False : Exit Sub
            LoadMtx_10(BubbleEvent) : If BubbleEvent = False Then Exit Sub
            LoadMtx_20(BubbleEvent) : If BubbleEvent = False Then Exit Sub
            LoadMtx_30(BubbleEvent) : If BubbleEvent = False Then Exit Sub
            LoadMtx_40(BubbleEvent) : If BubbleEvent = False Then Exit Sub
            LoadMtx_50(BubbleEvent) : If BubbleEvent = False Then Exit Sub
            LoadMtx_60(BubbleEvent) : If BubbleEvent = False Then Exit Sub

            RefWoData()
            ioMtx_40.LoadFromDataSource()
            ' The line sources were changed in code, so the form is moved from OK to update mode
            ' to allow saving the refreshed data.
            If MyForm.Mode = BoFormMode.fm_OK_MODE Then MyForm.Mode = BoFormMode.fm_UPDATE_MODE
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both detail grids for the newly selected order row.
    ''' </summary>
    Private Sub ioMtx_40_On_RowChange(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioMtx_40.On_RowChange
        If pVal.BeforeAction = False Then
            LoadMtx_50ByLine(pVal.Row) : LoadMtx_60ByLine(pVal.Row)
        End If
    End Sub

    Private Sub ioMtx_60_On_ChooseFromList(ByVal FormUID As System.String, ByVal pVal As ChooseFromListEvent, ByRef BubbleEvent As System.Boolean) Handles ioMtx_60.On_ChooseFromList
        If pVal.BeforeAction = False And pVal.ItemChanged Then
            If pVal.ColUID = "InvAcct" Or pVal.ColUID = "InvActN" Then
                Dim liOffset As Integer
                Integer.TryParse(ioMtx_60.GetValue("Offset", pVal.Row), liOffset)
                If liOffset >= 0 Then
                    Dim lsAcctCode, lsAcctName As String
                    lsAcctCode = ioMtx_60.GetValue("InvAcct", pVal.Row) : lsAcctName = ioMtx_60.GetValue("InvActN", pVal.Row)
                    iodbds_C2126.Offset = liOffset
                    iodbds_C2126.SetValue("U_InvAcct", lsAcctCode)
                    iodbds_C2126.SetValue("U_InvActN", lsAcctName)
                End If
            End If
        End If
    End Sub

    Private Sub ioMtx_60_On_Validate(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioMtx_60.On_Validate
        If pVal.BeforeAction = False And pVal.ItemChanged Then
            If pVal.ColUID = "LineTtl" Then
                ' GetNextSelectedRow from 0 returns the first selected row; only values above 0
                ' are accepted.
                Dim liRow As Integer = ioMtx_40.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
                If liRow > 0 Then
                    Dim lidTmp, lidTtl As Decimal
                    Dim liOffset, liWoEntry As Integer
                    Integer.TryParse(ioMtx_40.GetValue("WoEntry", liRow), liWoEntry)
                    Integer.TryParse(ioMtx_60.GetValue("Offset", pVal.Row), liOffset)
                    If liOffset >= 0 Then
                        Decimal.TryParse(ioMtx_60.GetValue("LineTtl", pVal.Row), lidTmp)
                        iodbds_C2126.Offset = liOffset : iodbds_C2126.SetValue("U_LineTtl", Convert.ToString(lidTmp))
                        lidTtl = 0
                        Dim liWoTemp As Integer
                        Dim lidCL, lidYS As Decimal
                        For i = 0 To iodbds_C2126.Size - 1
                            Integer.TryParse(iodbds_C2126.GetValue("U_WoEntry", i), liWoTemp)
                            If liWoEntry = liWoTemp Then
                                Decimal.TryParse(iodbds_C2126.GetValue("U_LineTtl", i), lidTmp)
                                lidTtl = lidTtl + lidTmp
                            End If
                        Next
                        ' Matrix rows are 1-based and source offsets 0-based, so row 3 maps to
                        ' offset 2. GetLineData loads that row's shown values into the source
                        ' first, and SetLineData pushes the new totals back into just that row.
                        iodbds_C2125.Offset = liRow - 1 : ioMtx_40.GetLineData(liRow)
                        Decimal.TryParse(iodbds_C2125.GetValue("U_ClTotal"), lidCL) : lidYS = lidTtl
                        lidTtl = lidCL + lidYS
                        iodbds_C2125.SetValue("U_YSTotal", Convert.ToString(lidYS))
                        iodbds_C2125.SetValue("U_Total", Convert.ToString(lidTtl))
                        ioMtx_40.SetLineData(liRow)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends a confirm ("4") or unconfirm ("5") request through U_UpType, matching the checkbox,
    ''' and saves at once with the flag raised so ClickOK keeps that value.
    ''' </summary>
    Private Sub ioChxConf_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioChxConf.On_Pressed
        If pVal.BeforeAction = False Then
            If ioChxConf.Checked Then
                iodbds_C2120.SetValue("U_UpType", "4")
            Else
                iodbds_C2120.SetValue("U_UpType", "5")
            End If
            ibCheckSetUpType = True
            ClickOK()
            ibCheckSetUpType = False
            ' Same check as for posting: still being in update mode means the save did not go
            ' through, so the confirm flag on the screen is flipped back to the stored value.
            If MyForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                iodbds_C2120.SetValue("U_Confirm", If(ioChxConf.Checked, "N", "Y"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a modal form of type C2051 with Title and Text parameters as a progress notice; the
    ''' caller must close it.
    ''' </summary>
    Private Function GetTipForm(ByVal psTitle As String, ByVal psText As String) As Form
        Dim loFrmPara = FormCreationParams.GetFormCreationParams()
        loFrmPara.FormType = "C2051" : loFrmPara.Modal = True
        loFrmPara.Params.Add("Title", psTitle, BoParamPermission.bopp_All)
        loFrmPara.Params.Add("Text", psText, BoParamPermission.bopp_All)
        Return MyApplication.Forms.AddEx(loFrmPara)
    End Function
    ''' <summary>
    ''' Recomputes inventory data through a stored procedure after confirmation. If the progress
    ''' form cannot be opened, nothing runs. The Finally unfreezes the form and closes the progress
    ''' form even when a nonzero error code leaves the method through Exit Sub.
    ''' </summary>
    Private Sub ioBtn_Init_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioBtn_Init.On_Pressed
        If pVal.BeforeAction = False Then
            If MessageBox("B6060001", "将重新计算库存数据，是否继续！") <> 1 Then BubbleEvent = False : Exit Sub
            Dim loForm As Form
            loForm = GetTipForm("提示", "正在生成库存数据...")
            If loForm Is Nothing Then Exit Sub
            Try
                MyForm.Freeze(True)

                Dim lsSql As String
                lsSql = "Declare @OutError as int
declare @OutError_message as nvarchar(2000)
Exec C2_InitcostAccounting @OutError OUTPUT,@OutError_message OUTPUT,1
Select @OutError OutError,@OutError_message OUTMess"
                ' The procedure reports through two output parameters; the final SELECT returns
                ' them as one row so they can be read from ioDtTemp.
                ioDtTemp.ExecuteQuery(lsSql)
                Dim liTmp As Integer, lsDesc As String
                Integer.TryParse(ioDtTemp.GetValue("OutError", 0), liTmp)
                lsDesc = ioDtTemp.GetValue("OUTMess", 0)
                ' Any nonzero code counts as failure; its message is shown and the header is not
                ' re-read.
                If liTmp <> 0 Then
                    MessageBox("B6060001", lsDesc & "有错误！", Nothing, 1, "", "", "") : BubbleEvent = False : Exit Sub
                End If

                SetStatusBarMessage("P1030005", "初始化数据成功！", , , BoStatusBarMessageType.smt_Success)
                ' The header is queried again by its own DocEntry, so the form shows the record as
                ' it is now stored.
                Integer.TryParse(iodbds_C2120.GetValue("DocEntry", 0), liTmp)

                Dim loCons As Conditions = Conditions.GetConditions
                Dim loCon As Condition = loCons.Add

                loCon.Alias = "DocEntry"
                loCon.Operation = BoConditionOperation.co_EQUAL
                loCon.CondVal = Convert.ToString(liTmp)
                iodbds_C2120.Query(loCons)
            Finally
                MyForm.Freeze(False)
                loForm.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens form type C2123 modally, passing the header's opening period as the Period parameter
    ''' with find-only permission.
    ''' </summary>
    Private Sub ioBtn_Show_On_Pressed(ByVal FormUID As System.String, ByVal pVal As ItemEvent, ByRef BubbleEvent As System.Boolean) Handles ioBtn_Show.On_Pressed
        If pVal.BeforeAction = False Then
            Dim lsPer As String
            lsPer = iodbds_C2120.GetValue("U_IntPrd", 0)

            Dim fcp As FormCreationParams
            fcp = MyApplication.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
            fcp.FormType = "C2123"
            fcp.Params.Add("Period", lsPer, BoParamPermission.bopp_FindOnly)
            fcp.Modal = True
            MyApplication.Forms.AddEx(fcp)
        End If
    End Sub
End Class
