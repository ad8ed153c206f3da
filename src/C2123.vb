' Shows, for one posting period given by the form parameter Period, a grouped grid of journal
' business types and, for the selected type, its journal lines and source documents in two
' matrices. Form creation puts the period into the form XML, binds the controls and data sources,
' then calls GetDocTypeDt. GetDocTypeDt finds the @B2060 header for the period, fills the grid
' from @B2061 and loads the first leaf row through loadJeDt. Clicking a leaf row header reloads
' the matrices through loadJeDt, and double-clicks open modal child forms. isPeriod and the
' header's DocEntry are the shared keys for every query.
Imports boUIExt

''' <summary>
''' Every member is private and runs only from FormExt events wired with Handles, so all entry
''' points are the handlers below.
''' </summary>
Public NotInheritable Class C2123

    Inherits FormExt

    ''' <summary>
    ''' Rows carry ItemCode and ItemName; a double-click on the LineId column opens form C2052 for
    ''' that item.
    ''' </summary>
    Private WithEvents ioMtx_10 As Matrix
    ''' <summary>
    ''' ioBtn_Close closes the form after the press completes; ioBtn_OK has no handler here and is
    ''' only read by FormResize, where its Top is the lower bound of the matrices.
    ''' </summary>
    Private WithEvents ioBtn_Close As Button, ioBtn_OK As Button

    ''' <summary>
    ''' ioTempSQL is a scratch table that every query runs into before its XML is copied into a
    ''' target table. ioDocTypeDt backs the grid. ioJeDt holds the selected type's journal lines and
    ''' ioJeDtDoc its source documents; loadJeDt reloads Mtx_20 and Mtx_70 right after filling them.
    ''' </summary>
    Private ioTempSQL, ioDocTypeDt, ioJeDt, ioJeDtDoc As DataTable
    ''' <summary>
    ''' Mtx_20 shows automatic Debit and Credit totals; FormResize keeps Mtx_70 at the same left
    ''' edge and size as Mtx_20.
    ''' </summary>
    Private WithEvents ioMtx_20 As Matrix
    Private WithEvents ioMtx_70 As Matrix
    Private WithEvents ioGrid_10 As Grid
    ''' <summary>
    ''' Fld_10 is the outer tab; SFld_10 and SFld_20 switch the form between pane levels 1 and 2.
    ''' </summary>
    Private WithEvents ioFld_10 As Folder, ioSFld_10 As Folder, ioSFld_20 As Folder
    Private iodbds_B2060, iodbds_B2062, iodbds_B2061 As DBDataSource
    Private isPeriod As String
    Private iiIndex As Integer = -1
    ''' <summary>
    ''' Grid row of the last handled row-header click, so clicking the same row again does not
    ''' reload the matrices; -1 means none.
    ''' </summary>
    Private iiSelectRow As Integer = -1

    ''' <summary>
    ''' The before-action pass rewrites the form XML before the form is built; the after-action pass
    ''' binds items and loads data into the built form.
    ''' </summary>
    Private Sub C2123_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If Not BeforeAction Then
            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_10.AutoSelectRow = True
            ' TempSQL is created here at runtime, while DocType, Je and JeDoc must already be
            ' defined by the form XML for Item to find them.
            ioTempSQL = MyForm.DataSources.DataTables.Add("TempSQL")
            ioDocTypeDt = MyForm.DataSources.DataTables.Item("DocType")
            ioJeDt = MyForm.DataSources.DataTables.Item("Je")
            ioJeDtDoc = MyForm.DataSources.DataTables.Item("JeDoc")
            iodbds_B2060 = MyForm.DataSources.DBDataSources.Get("@B2060")
            iodbds_B2062 = MyForm.DataSources.DBDataSources.Item("@B2062")
            iodbds_B2061 = MyForm.DataSources.DBDataSources.Item("@B2061")
            ioGrid_10 = GetItemSpecific("SMtx_10")
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SynchronizeDatasource = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)

            ioMtx_70 = GetItemSpecific("Mtx_70")
            ioMtx_70.AutoSelectRow = True
            ioMtx_70.SynchronizeDatasource = True
            ioMtx_70.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)

            ' bst_Auto makes the matrix show a running total under the Debit and Credit columns.
            ioMtx_20.Columns.Item("Debit").ColumnSetting.SumType = BoColumnSumType.bst_Auto
            ioMtx_20.Columns.Item("Credit").ColumnSetting.SumType = BoColumnSumType.bst_Auto

            ioBtn_Close = GetItemSpecific("120000003")
            ioBtn_OK = GetItemSpecific("1")
            ioMtx_10.LoadFromDataSource()
            ' Runs only after every item and data source above is bound, because it queries the
            ' data sources, configures the grid and can reload Mtx_20 and Mtx_70 through loadJeDt.
            GetDocTypeDt()
            ' The folder fields are assigned before ioFld_10 is selected, since
            ' ioFld_10_On_Pressed reads ioSFld_10 and ioSFld_20.
            MyForm.PaneLevel = 1
            ioFld_10 = GetItemSpecific("Fld_10")
            ioSFld_10 = GetItemSpecific("SFld_10")
            ioSFld_20 = GetItemSpecific("SFld_20")
            ioFld_10.Select()
        Else
            ' The form XML carries the placeholder [%0]; each occurrence is replaced with the
            ' period before creation, so a Period of 5 turns every [%0] in the definition into 5.
            isPeriod = MyForm.Params.Item("Period").Value
            Dim lsStr = CreationParam.XmlData
            lsStr = lsStr.Replace("[%0]", isPeriod)
            CreationParam.XmlData = lsStr
        End If
    End Sub

    Private Sub ioBtn_Close_On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_Close.On_Pressed
        If Not pVal.BeforeAction Then
            MyForm.Close()
        End If
    End Sub

    ''' <summary>
    ''' Acts only after the click, only on the LineId column, and never on row 0, the column title;
    ''' rows with an empty ItemCode are ignored.
    ''' </summary>
    Private Sub ioMtx_10_On_DoubleClick(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_DoubleClick
        If Not pVal.BeforeAction And pVal.ColUID = "LineId" And pVal.Row <> 0 Then
            Dim lsCode, lsName, lsPeriod As String
            lsCode = ioMtx_10.GetValue("ItemCode", pVal.Row)
            lsName = ioMtx_10.GetValue("ItemName", pVal.Row)
            lsPeriod = isPeriod

            If Not String.IsNullOrEmpty(lsCode) Then

                ' The child form is modal and receives the item code, item name and this form's
                ' period as updatable parameters.
                Dim aoParams As FormCreationParams = MyApplication.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
                aoParams.FormType = "C2052"
                aoParams.Params.Add("ItemCode", lsCode, BoParamPermission.bpp_Update)
                aoParams.Params.Add("ItemName", lsName, BoParamPermission.bpp_Update)
                aoParams.Params.Add("Period", lsPeriod, BoParamPermission.bpp_Update)
                aoParams.Modal = True

                MyApplication.Forms.AddEx(aoParams)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the period's header, requeries its line sources, builds the grouped business-type list
    ''' and loads the first leaf row's journal data.
    ''' </summary>
    Private Sub GetDocTypeDt()
        Dim lsSQL As String

        Dim aoConds As Conditions = Conditions.GetConditions
        Dim aoCon As Condition = aoConds.Add()
        aoCon.Alias = "Period"
        aoCon.Operation = BoConditionOperation.co_EQUAL
        aoCon.CondVal = isPeriod

        ' Query replaces the data source contents with the headers matching the period; only row 0
        ' is used afterwards.
        iodbds_B2060.Query(aoConds)
        Dim liDocEntry As Integer
        If iodbds_B2060.Size > 0 Then
            ' TryParse leaves liDocEntry at 0 when the value is not a number, the same value used
            ' when no header exists.
            Integer.TryParse(iodbds_B2060.GetValue("DocEntry", 0), liDocEntry)
        Else
            liDocEntry = 0
        End If

        ' The same Conditions object is reused, so it is cleared before the DocEntry condition is
        ' added.
        aoConds.Clear()
        aoCon = aoConds.Add()
        aoCon.Alias = "DocEntry"
        aoCon.Operation = BoConditionOperation.co_EQUAL
        aoCon.CondVal = Convert.ToString(liDocEntry)

        ' Both line sources are reloaded for the header, so they no longer hold rows of an earlier
        ' document.
        iodbds_B2061.Query(aoConds)
        iodbds_B2062.Query(aoConds)

        ' The inner query numbers every @B2061 line of the document by LineId before the LineType
        ' filter, and the outer query subtracts 1. For example, LineIds 1 (type 1), 2 (type 2) and
        ' 3 (type 2) give U_Index 1 and 2 to the two detail lines. Each type 2 line is joined to
        ' the type 1 line with the same U_Object for its U_VisOrd and U_Name. The status column
        ' holds one of two fixed captions, the first when U_LineSts is 'C'.
        lsSQL = "Select t11.U_VisOrd,t11.U_Name,t10.U_Code,t10.U_Memo,t10.U_LineSts" & vbCrLf &
                ",t10.U_Index-1 U_Index,t10.U_Object From  " & vbCrLf &
                "( Select cast(ROW_NUMBER() OVER (Order by t10.LineId) as Int) U_Index,t10.DocEntry" & vbCrLf &
                 ",t10.U_Code,t10.U_Memo,t10.U_DocDate,t10.U_Object,U_LineType,Case when t10.U_LineSts='C' then '已过账' else '未过账' end U_LineSts From [@B2061] t10 " & vbCrLf &
                 "where DocEntry =" & Convert.ToString(liDocEntry) & " )" & vbCrLf &
                "t10 inner join" & vbCrLf &
                "[@B2061] t11 on t10.U_Object =t11.U_Object and t11.U_LineType ='1'  and t10.DocEntry=t11.DocEntry" & vbCrLf &
                "where t10.U_LineType ='2' and t11.DocEntry=" & Convert.ToString(liDocEntry) & " and t10.DocEntry =" & Convert.ToString(liDocEntry) &
                vbCrLf & "Order by t11.U_VisOrd,t10.U_Object,t10.U_DocDate"

        ioDocTypeDt.ExecuteQuery(lsSQL)
        ioGrid_10.DataTable = ioDocTypeDt
        ' CollapseLevel 1 groups rows by the first column, U_VisOrd, so the grid mixes group title
        ' rows with leaf rows. Grid row numbers therefore differ from data-table rows and are
        ' mapped with GetDataTableRowIndex.
        ioGrid_10.CollapseLevel = 1

        Dim aoColumn As GridColumn
        Dim lsColUid As String

        ' Every column is first made visible, then U_Code, U_Index and U_Object are hidden;
        ' loadJeDt still reads them from the data table. All columns are read-only and do not
        ' change the form mode.
        For i As Integer = 0 To ioGrid_10.Columns.Count - 1
            aoColumn = ioGrid_10.Columns.Item(i)
            lsColUid = aoColumn.UniqueID
            aoColumn.Visible = True

            Select Case lsColUid
                Case "U_VisOrd"
                    aoColumn.TitleObject.Caption = "顺序"
                Case "U_Name"
                    aoColumn.TitleObject.Caption = "业务类型"
                Case "U_Memo"
                    aoColumn.TitleObject.Caption = "日记账备注"
                Case "U_Code"
                    aoColumn.TitleObject.Caption = "代码"
                    aoColumn.Visible = False
                Case "U_Index"
                    aoColumn.TitleObject.Caption = "索引"
                    aoColumn.Visible = False
                Case "U_Object"
                    aoColumn.TitleObject.Caption = "对象"
                    aoColumn.Visible = False
                Case "U_LineSts"
                    aoColumn.TitleObject.Caption = "行状态"
            End Select
            aoColumn.Editable = False
            aoColumn.AffectsFormMode = False
        Next
        ioGrid_10.RowHeaders.Width = 20

        ' Grid row 1 is selected because row 0 is the first group's title. If row 1 maps to a
        ' negative data-table index, iiIndex keeps its value and loadJeDt receives that negative
        ' index, which clears the matrices.
        If ioGrid_10.Rows.Count > 0 Then
            Dim loSelRows As SelectedRows = ioGrid_10.Rows.SelectedRows
            loSelRows.Add(1)
            Dim liSelRow As Integer = ioGrid_10.GetDataTableRowIndex(1)
            If liSelRow >= 0 Then
                Dim liIndex As Integer = ioDocTypeDt.GetValue("U_Index", liSelRow)
                iiIndex = liIndex
            End If
            ' With no header for the period, the matrices are not reloaded here.
            If iodbds_B2060.Size > 0 Then
                loadJeDt(liSelRow)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lays out the grid and matrices side by side in the form. Example: a width of 940 gives
    ''' liWidth 900 and a grid of 300. Mtx_20 is then 585 wide, starts 15 past the grid, and Mtx_70
    ''' copies it.
    ''' </summary>
    Private Sub FormResize()
        MyForm.Freeze(True)
        Try
            Dim liWidth As Integer
            Dim liGridWidth As Integer

            liWidth = MyForm.Width - 40
            ' Dividing with / gives a Double, which is rounded when stored in the Integer, so a
            ' width of 901 gives 300.
            liGridWidth = liWidth / 3
            ioGrid_10.Item.Width = liGridWidth

            ioMtx_20.Item.Width = liGridWidth * 2 - 15
            ioMtx_20.Item.Left = ioGrid_10.Item.Left + ioGrid_10.Item.Width + 15
            ioMtx_70.Item.Width = ioMtx_20.Item.Width
            ioMtx_70.Item.Left = ioMtx_20.Item.Left

            Dim loOcrCodeItem = GetItem("OcrCode")
            Dim liHeight As Integer

            ' The usable height runs from 20 below the OcrCode item down to the top of ioBtn_OK;
            ' the matrices are 25 shorter than the grid.
            liHeight = ioBtn_OK.Item.Top - loOcrCodeItem.Top - loOcrCodeItem.Height - 20
            ioGrid_10.Item.Height = liHeight
            ioMtx_20.Item.Height = liHeight - 25
            ioMtx_70.Item.Height = ioMtx_20.Item.Height

            ioSFld_10.Item.Left = ioMtx_20.Item.Left
            ' The sub-folder tabs line up over the matrices, SFld_20 right after SFld_10.
            ioSFld_20.Item.Left = ioMtx_20.Item.Left + ioSFld_10.Item.Width

            ioGrid_10.AutoResizeColumns()

        Catch ex As Exception

        Finally
            ' Any exception during layout is ignored, and Finally always unfreezes, so a failed
            ' resize cannot leave the form frozen.
            MyForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' liOffset is a row of ioDocTypeDt, not a grid row. A negative value clears the journal lines
    ''' and their source documents and then only refreshes the matrices.
    ''' </summary>
    Private Sub loadJeDt(ByVal liOffset As Integer)
        ' Both targets are emptied first, so every early exit below leaves empty journal lines and
        ' documents.
        ioJeDt.Rows.Clear()
        ioJeDtDoc.Rows.Clear()
        If liOffset >= 0 Then

            Dim lsSQL, lsDtXml, lsCode As String
            ' U_Code comes from a hidden grid column; an empty code skips all queries.
            lsCode = ioDocTypeDt.GetValue("U_Code", liOffset)
            If Not String.IsNullOrEmpty(lsCode) Then
                lsCode = lsCode.Trim
            End If
            ioJeDt.Rows.Clear()
            ioJeDtDoc.Rows.Clear()
            If Not String.IsNullOrEmpty(lsCode) Then

                Dim liDocEntry As Integer
                If iodbds_B2060.Size > 0 Then
                    Integer.TryParse(iodbds_B2060.GetValue("DocEntry", 0), liDocEntry)
                Else
                    liDocEntry = 0
                End If

                ' DocEntry is read again from the header, and a missing or non-numeric header
                ' value skips all queries.
                If liDocEntry > 0 Then
                    Dim lsObject As String = ioDocTypeDt.GetValue("U_Object", liOffset)

                    ' Object codes 13, 14, 18 and 19 read live documents dated inside the period's
                    ' OFPR F_RefDate to T_RefDate range, not stored @B2062 and @B2065 rows. Each
                    ' code differs only in its source table.
                    If lsObject = "13" Then
                        ' One row per document, numbered by DocEntry, with U_JsLine 0, U_LineSts
                        ' 'C' and memo and references from the OJDT header with the same TransId.
                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by DocEntry) as Int) LineId," & vbCrLf &
                                "0 U_JsLine,t10.ObjType U_TrsType,t10.DocEntry U_BsEntry,t10.DocNum U_BsNum" & vbCrLf &
                                ",t10.DocDate U_DocDate,t10.Comments U_Desc,'C' U_LineSts,t10.TransId U_TransId" & vbCrLf &
                                ",t11.Memo U_Memo,t11.Ref1 U_Ref1,t11.Ref2 U_Ref2,t11.Ref3 U_Ref3,CardCode U_CardCode,CardName U_CardName" & vbCrLf &
                                "From OINV t10 " & vbCrLf &
                                "left join OJDT t11 on t10.TransId=t11.TransId" & vbCrLf &
                                "where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate"

                        ' The query runs into ioTempSQL and its serialized XML is loaded into the
                        ' target table. IsRowEmpty(0) skips the copy when nothing matched, so the
                        ' target stays cleared.
                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDtDoc.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If

                        ' The JDT1 lines of the documents are summed per account, per card code
                        ' and per DebCred. The card code is kept only where LocManTran is 'Y',
                        ' otherwise it is blank. Debits and credits of one account therefore stay
                        ' in separate rows: lines debit 100, debit 50 and credit 30 give 150/0 and
                        ' 0/30. Rows are numbered by AcctCode, and U_Code is the object code.
                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by AcctCode) as Int) LineId," & vbCrLf &
                                "'13' U_Code,'' U_Name,t12.AcctCode U_AcctCode,Max(t12.AcctName) U_AcctName,SUM(Debit) U_Debit,SUM(Credit) U_Credit" & vbCrLf &
                                ",'' U_OcrCode1,'' U_OcrName1,'' U_OcrCode2,'' U_OcrName2,'' U_OcrCode3,'' U_OcrName3,'' U_OcrCode4,'' U_OcrName4,'' U_OcrCode5,'' U_OcrName5" & vbCrLf &
                                ",'' U_LineType,'' U_Memo,'' U_Ref1,'' U_Ref2,'' U_Ref3,0 U_JeLine" & vbCrLf &
                                ",(CASE when t12.LocManTran='Y' then ShortName else '' end) U_CardCode" & vbCrLf &
                                ",MAX((CASE when t12.LocManTran='Y' then t13.CardName else '' end)) U_CardName" & vbCrLf &
                                " From OINV t10 " & vbCrLf &
                                " inner join JDT1 t11 on t10.TransId=t11.TransId" & vbCrLf &
                                " inner join OACT t12 on t11.Account=t12.AcctCode" & vbCrLf &
                                " left join OCRD t13 on t11.ShortName=t13.CardCode" & vbCrLf &
                                " where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate" & vbCrLf &
                                " Group by t12.AcctCode,(CASE when t12.LocManTran='Y' then ShortName else '' end),t11.DebCred"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDt.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If
                    ElseIf lsObject = "14" Then
                        ' Same two queries as object 13, with ORIN as the source table.
                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by DocEntry) as Int) LineId," & vbCrLf &
                                "0 U_JsLine,t10.ObjType U_TrsType,t10.DocEntry U_BsEntry,t10.DocNum U_BsNum" & vbCrLf &
                                ",t10.DocDate U_DocDate,t10.Comments U_Desc,'C' U_LineSts,t10.TransId U_TransId" & vbCrLf &
                                ",t11.Memo U_Memo,t11.Ref1 U_Ref1,t11.Ref2 U_Ref2,t11.Ref3 U_Ref3,CardCode U_CardCode,CardName U_CardName" & vbCrLf &
                                "From ORIN t10 " & vbCrLf &
                                "left join OJDT t11 on t10.TransId=t11.TransId" & vbCrLf &
                                "where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDtDoc.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If

                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by AcctCode) as Int) LineId," & vbCrLf &
                                "'14' U_Code,'' U_Name,t12.AcctCode U_AcctCode,Max(t12.AcctName) U_AcctName,SUM(Debit) U_Debit,SUM(Credit) U_Credit" & vbCrLf &
                                ",'' U_OcrCode1,'' U_OcrName1,'' U_OcrCode2,'' U_OcrName2,'' U_OcrCode3,'' U_OcrName3,'' U_OcrCode4,'' U_OcrName4,'' U_OcrCode5,'' U_OcrName5" & vbCrLf &
                                ",'' U_LineType,'' U_Memo,'' U_Ref1,'' U_Ref2,'' U_Ref3,0 U_JeLine" & vbCrLf &
                                ",(CASE when t12.LocManTran='Y' then ShortName else '' end) U_CardCode" & vbCrLf &
                                ",MAX((CASE when t12.LocManTran='Y' then t13.CardName else '' end)) U_CardName" & vbCrLf &
                                " From ORIN t10 " & vbCrLf &
                                " inner join JDT1 t11 on t10.TransId=t11.TransId" & vbCrLf &
                                " inner join OACT t12 on t11.Account=t12.AcctCode" & vbCrLf &
                                " left join OCRD t13 on t11.ShortName=t13.CardCode" & vbCrLf &
                                " where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate" & vbCrLf &
                                " Group by t12.AcctCode,(CASE when t12.LocManTran='Y' then ShortName else '' end),t11.DebCred"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDt.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If
                    ElseIf lsObject = "18" Then
                        ' Same two queries as object 13, with OPCH as the source table.
                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by DocEntry) as Int) LineId," & vbCrLf &
                                "0 U_JsLine,t10.ObjType U_TrsType,t10.DocEntry U_BsEntry,t10.DocNum U_BsNum" & vbCrLf &
                                ",t10.DocDate U_DocDate,t10.Comments U_Desc,'C' U_LineSts,t10.TransId U_TransId" & vbCrLf &
                                ",t11.Memo U_Memo,t11.Ref1 U_Ref1,t11.Ref2 U_Ref2,t11.Ref3 U_Ref3,CardCode U_CardCode,CardName U_CardName" & vbCrLf &
                                "From OPCH t10 " & vbCrLf &
                                "left join OJDT t11 on t10.TransId=t11.TransId" & vbCrLf &
                                "where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDtDoc.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If

                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by AcctCode) as Int) LineId," & vbCrLf &
                                "'18' U_Code,'' U_Name,t12.AcctCode U_AcctCode,Max(t12.AcctName) U_AcctName,SUM(Debit) U_Debit,SUM(Credit) U_Credit" & vbCrLf &
                                ",'' U_OcrCode1,'' U_OcrName1,'' U_OcrCode2,'' U_OcrName2,'' U_OcrCode3,'' U_OcrName3,'' U_OcrCode4,'' U_OcrName4,'' U_OcrCode5,'' U_OcrName5" & vbCrLf &
                                ",'' U_LineType,'' U_Memo,'' U_Ref1,'' U_Ref2,'' U_Ref3,0 U_JeLine" & vbCrLf &
                                ",(CASE when t12.LocManTran='Y' then ShortName else '' end) U_CardCode" & vbCrLf &
                                ",MAX((CASE when t12.LocManTran='Y' then t13.CardName else '' end)) U_CardName" & vbCrLf &
                                " From OPCH t10 " & vbCrLf &
                                " inner join JDT1 t11 on t10.TransId=t11.TransId" & vbCrLf &
                                " inner join OACT t12 on t11.Account=t12.AcctCode" & vbCrLf &
                                " left join OCRD t13 on t11.ShortName=t13.CardCode" & vbCrLf &
                                " where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate" & vbCrLf &
                                " Group by t12.AcctCode,(CASE when t12.LocManTran='Y' then ShortName else '' end),t11.DebCred"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDt.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If
                    ElseIf lsObject = "19" Then
                        ' Same two queries as object 13, with ORPC as the source table.
                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by DocEntry) as Int) LineId," & vbCrLf &
                                "0 U_JsLine,t10.ObjType U_TrsType,t10.DocEntry U_BsEntry,t10.DocNum U_BsNum" & vbCrLf &
                                ",t10.DocDate U_DocDate,t10.Comments U_Desc,'C' U_LineSts,t10.TransId U_TransId" & vbCrLf &
                                ",t11.Memo U_Memo,t11.Ref1 U_Ref1,t11.Ref2 U_Ref2,t11.Ref3 U_Ref3,CardCode U_CardCode,CardName U_CardName" & vbCrLf &
                                "From ORPC t10 " & vbCrLf &
                                "left join OJDT t11 on t10.TransId=t11.TransId" & vbCrLf &
                                "where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDtDoc.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If

                        lsSQL = "Declare @FromDate Date,@ToDate Date" & vbCrLf &
                                "Select @FromDate=F_RefDate,@ToDate=T_RefDate from OFPR where AbsEntry =" & isPeriod &
                                vbCrLf &
                                "Select cast(ROW_NUMBER() OVER (Order by AcctCode) as Int) LineId," & vbCrLf &
                                "'19' U_Code,'' U_Name,t12.AcctCode U_AcctCode,Max(t12.AcctName) U_AcctName,SUM(Debit) U_Debit,SUM(Credit) U_Credit" & vbCrLf &
                                ",'' U_OcrCode1,'' U_OcrName1,'' U_OcrCode2,'' U_OcrName2,'' U_OcrCode3,'' U_OcrName3,'' U_OcrCode4,'' U_OcrName4,'' U_OcrCode5,'' U_OcrName5" & vbCrLf &
                                ",'' U_LineType,'' U_Memo,'' U_Ref1,'' U_Ref2,'' U_Ref3,0 U_JeLine" & vbCrLf &
                                ",(CASE when t12.LocManTran='Y' then ShortName else '' end) U_CardCode" & vbCrLf &
                                ",MAX((CASE when t12.LocManTran='Y' then t13.CardName else '' end)) U_CardName" & vbCrLf &
                                " From ORPC t10 " & vbCrLf &
                                " inner join JDT1 t11 on t10.TransId=t11.TransId" & vbCrLf &
                                " inner join OACT t12 on t11.Account=t12.AcctCode" & vbCrLf &
                                " left join OCRD t13 on t11.ShortName=t13.CardCode" & vbCrLf &
                                " where t10.DocDate >=@FromDate and t10.DocDate <=@ToDate" & vbCrLf &
                                " Group by t12.AcctCode,(CASE when t12.LocManTran='Y' then ShortName else '' end),t11.DebCred"

                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDt.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If
                    Else
                        ' Other object codes load the stored journal lines of this document and
                        ' code from @B2062. The original LineId is kept in U_JeLine, and single
                        ' quotes in the code are doubled inside the literal.
                        lsSQL = "Select cast(ROW_NUMBER() OVER (Order by LineId,U_VisOrd) as Int) LineId" & vbCrLf &
                                ",U_Code,U_Name,U_AcctCode,U_AcctName,U_Debit,U_Credit,U_OcrCode1,U_OcrName1" & vbCrLf &
                                ",U_OcrCode2,U_OcrName2 ,U_OcrCode3,U_OcrName3,U_OcrCode4,U_OcrName4,U_OcrCode5,U_OcrName5" & vbCrLf &
                                ",U_LineType,U_Memo,U_Ref1,U_Ref2,U_Ref3,LineId U_JeLine,U_CardCode,U_CardName" & vbCrLf &
                                "From [@B2062] where DocEntry =" & Convert.ToString(liDocEntry) &
                                " and U_Code ='" & lsCode.Replace("'", "''") & "'"
                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDt.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If
                        ' The stored source documents come from @B2065 and keep their original
                        ' LineId in U_JsLine, which the Mtx_70 double-click passes on as JeLine.
                        lsSQL = "Select cast(ROW_NUMBER() OVER (Order by LineId) as Int) LineId,LineId U_JsLine," & vbCrLf &
                                "U_TrsType,U_BsEntry,U_BsNum,U_DocDate,U_Desc,U_LineSts,U_TransId,U_Memo,U_Ref1,U_Ref2,U_Ref3,U_CardCode,U_CardName" & vbCrLf &
                                "From [@B2065] where DocEntry =" & Convert.ToString(liDocEntry) &
                                " and U_Code ='" & lsCode.Replace("'", "''") & "'"
                        ioTempSQL.ExecuteQuery(lsSQL)
                        If Not ioTempSQL.IsRowEmpty(0) Then
                            lsDtXml = ioTempSQL.SerializeAsXML(BoDataTableXmlSelect.dxs_All)
                            ioJeDtDoc.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, lsDtXml)
                        End If
                    End If
                End If
            End If
        End If
        ' Both matrices are reloaded on every path, including a negative offset, so cleared tables
        ' show as empty matrices.
        ioMtx_20.LoadFromDataSource()
        ioMtx_70.LoadFromDataSource()
    End Sub

    ''' <summary>
    ''' Restores the pane of whichever sub-folder is selected; if neither is selected, SFld_10 is
    ''' selected.
    ''' </summary>
    Private Sub ioFld_10_On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioFld_10.On_Pressed
        If Not pVal.BeforeAction Then
            If ioSFld_10.Selected Then
                MyForm.PaneLevel = 1
            ElseIf ioSFld_20.Selected Then
                MyForm.PaneLevel = 2
            Else
                ioSFld_10.Select()
            End If
        End If
    End Sub

    Private Sub ioSFld_10_On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioSFld_10.On_Pressed
        If Not pVal.BeforeAction Then
            MyForm.PaneLevel = 1
        End If
    End Sub

    Private Sub ioSFld_20_On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioSFld_20.On_Pressed
        If Not pVal.BeforeAction Then
            MyForm.PaneLevel = 2
        End If
    End Sub

    ''' <summary>
    ''' Before the click, a click on the column-title row (Row -1) is cancelled. After the click,
    ''' only a row-header click on a row other than iiSelectRow reloads anything.
    ''' </summary>
    Private Sub ioGrid_10_On_Click(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioGrid_10.On_Click
        If pVal.BeforeAction Then
            If pVal.Row = -1 Then
                BubbleEvent = False
            End If
        Else
            If pVal.Row <> iiSelectRow Then
                If pVal.Row >= 0 And pVal.ColUID = "RowsHeader" Then
                    MyForm.Freeze(True)
                    Try
                        Dim loSelRows As SelectedRows
                        loSelRows = ioGrid_10.Rows.SelectedRows
                        Dim liSelRow, liRowIndex As Integer
                        ' The first selected grid row in row order is taken as the clicked row.
                        liSelRow = ioGrid_10.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)
                        ' A leaf row maps to a data-table row of ioDocTypeDt, and its U_Index is
                        ' recorded in iiIndex.
                        If ioGrid_10.Rows.IsLeaf(liSelRow) Then
                            If liSelRow > 0 Then
                                liRowIndex = ioGrid_10.GetDataTableRowIndex(liSelRow)
                                If liRowIndex >= 0 Then
                                    Dim liIndex As Integer = ioDocTypeDt.GetValue("U_Index", liRowIndex)
                                    iiIndex = liIndex
                                End If
                            End If
                            ' The clicked row is recorded so a repeat click on it is ignored.
                            iiSelectRow = pVal.Row
                        Else
                            ' Selecting a group title resets the selection state, and loadJeDt(-1)
                            ' clears the journal lines and source documents.
                            liRowIndex = -1
                            loSelRows.Clear()
                            iiIndex = -1
                            iiSelectRow = -1
                        End If
                        ' Receives a data-table index, or -1 after a group title, which clears
                        ' both matrices.
                        loadJeDt(liRowIndex)
                        ' The first journal line is selected after a reload, when any lines exist.
                        If ioMtx_20.VisualRowCount > 0 Then
                            ioMtx_20.SelectRow(1, True, False)
                        End If
                    Catch ex As Exception
                        ' Any failure is shown in the status bar, and Finally always unfreezes the
                        ' form.
                        MyApplication.SetStatusBarMessage(ex.ToString)
                    Finally
                        MyForm.Freeze(False)
                    End Try

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only after the click, on the LineId column, and never on the column title row. Opens
    ''' modal form B2063 for the clicked source document.
    ''' </summary>
    Private Sub ioMtx_70_On_DoubleClick(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_70.On_DoubleClick
        If Not pVal.BeforeAction And pVal.ColUID = "LineId" And pVal.Row <> 0 Then
            Dim liJeLine, liDocEntry As Integer
            ' Non-numeric values become 0 through TryParse; rows from the live object 13/14/18/19
            ' queries always carry U_JsLine 0.
            Integer.TryParse(ioMtx_70.GetValue("U_JsLine", pVal.Row), liJeLine)
            Integer.TryParse(ioMtx_70.GetValue("U_BsEntry", pVal.Row), liDocEntry)

            Dim lsDoc As String = ioMtx_70.GetValue("U_TrsType", pVal.Row)
            ' The header DocEntry is passed as text from the first @B2060 row, while Doc is the
            ' document's own U_BsEntry.
            Dim lsId As String = iodbds_B2060.GetValue("DocEntry", 0)
            Dim aoParams As FormCreationParams = MyApplication.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
            aoParams.FormType = "B2063"
            aoParams.Params.Add("JeLine", liJeLine, BoParamPermission.bpp_Update)
            aoParams.Params.Add("DocEntry", lsId, BoParamPermission.bpp_Update)
            aoParams.Params.Add("Doc", liDocEntry, BoParamPermission.bpp_Update)
            aoParams.Params.Add("DocType", lsDoc, BoParamPermission.bpp_Update)
            aoParams.Modal = True

            MyApplication.Forms.AddEx(aoParams)

        End If
    End Sub

    ''' <summary>
    ''' Relayout runs after each resize; FormResize is called from nowhere else in this class.
    ''' </summary>
    Private Sub C2123_On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        If Not pVal.BeforeAction Then
            FormResize()
        End If
    End Sub
End Class
