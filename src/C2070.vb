' Keeps the U_Factor fields of a @C2070 record as on/off switches, shown as rows of the DTL
' matrix. The menu handler fills DTL with the active lines of @C2091. After a record loads,
' LoadFactor copies each U_FactorN header value into the DTL row whose LineId is N. Before add or
' update, SaveFactor copies the row values back. Rows and header fields are matched only through
' LineId; with an empty DTL, both loops do nothing.
Imports boUIExt
''' <summary>
''' 约当因子开关
''' </summary>
Public NotInheritable Class C2070
    Inherits FormExt
    Private ioRec_01 As Rectangle
    Private WithEvents ioMtx_20 As Matrix

    Private WithEvents ioMenu_New As MenuItem

    Private ioBtn_OK As Button

    Private ioDs_C2070 As DBDataSource
    Private ioDt_Exec As DataTable

    Private ioDtDtl As DataTable


    Private Sub C2070_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If Not BeforeAction Then
            ioRec_01 = GetItemSpecific("13")

            ioBtn_OK = GetItemSpecific("1")
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)

            ioMenu_New = MyForm.LinkSystemMenu("1282")

            ' TempSQL only carries query results; the menu handler passes them on to DTL as
            ' data-only XML.
            ioDt_Exec = MyForm.DataSources.DataTables.Add("TempSQL")
            ioDtDtl = MyForm.DataSources.DataTables.Item("DTL")
            ioDs_C2070 = MyForm.DataSources.DBDataSources.Item("@C2070")


            ioMtx_20.LoadFromDataSource()

            GetItemSpecific("Fld1").SetPane(1, True)
            GetItemSpecific("Fld2").SetPane(2, True)
            GetItemSpecific("Fld1").Select()

        End If


    End Sub

    Private Sub ioMenu_New_On_Click(ByVal pVal As MenuEvent, ByRef BubbleEvent As Boolean) Handles ioMenu_New.On_Click

        If Not pVal.BeforeAction Then

            ' DTL is emptied first so that rows from an earlier fill are not kept; the new rows
            ' arrive with U_Active 'Y' because of the query's filter.
            ioDtDtl.Rows.Clear()
            Dim strSQL = "Select LineId,U_Name,U_Active from [@C2091] where U_Active='Y'"

            ioDt_Exec.ExecuteQuery(strSQL)
            Dim strXML As String = ioDt_Exec.SerializeAsXML(BoDataTableXmlSelect.dxs_DataOnly)
            ioDtDtl.LoadSerializedXML(BoDataTableXmlSelect.dxs_DataOnly, strXML)

            ioMtx_20.LoadFromDataSource()
        End If
    End Sub

    Private Sub C2070_On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        If Not pVal.BeforeAction Then

            ' Only the rectangle follows the matrix, 20 larger in each direction; the matrix keeps
            ' its designed size.
            ioRec_01.Item.Width = ioMtx_20.Item.Width + 20
            ioRec_01.Item.Height = ioMtx_20.Item.Height + 20
        End If
    End Sub

    ''' <summary>
    ''' Matrix rows are 1-based while DTL rows are 0-based, hence i + 1. Example: a row with LineId
    ''' 3 reads header field U_Factor3, and an empty value is shown as "N". A LineId that fails to
    ''' parse makes TryParse yield 0, which gives U_Factor0.
    ''' </summary>
    Private Sub LoadFactor()
        Dim iLineID As Integer
        Dim strFac As String
        Dim strVal As String
        For i As Integer = 0 To ioDtDtl.Rows.Count - 1
            Integer.TryParse(ioDtDtl.GetValue("LineId", i), iLineID)
            strFac = "U_Factor" & Convert.ToString(iLineID)

            strVal = ioDs_C2070.GetValue(strFac, 0)
            If String.IsNullOrEmpty(strVal) Then
                strVal = "N"
            End If
            ' Offset points DTL at row i, so GetLineData and SetLineData move that row between the
            ' matrix and the table around the change to U_Active.
            ioDtDtl.Rows.Offset = i
            ioMtx_20.GetLineData(i + 1)
            ioDtDtl.SetValue("U_Active", strVal)
            ioMtx_20.SetLineData(i + 1)
        Next
    End Sub

    ''' <summary>
    ''' The reverse of LoadFactor. It runs before add and update so the header fields are set before
    ''' the record is written. Fields with no row in DTL keep their value.
    ''' </summary>
    Private Sub SaveFactor()
        Dim iLineID As Integer
        Dim strFac As String
        Dim strVal As String
        ' Pushes the user's matrix edits into DTL first; without this, the loop would save the
        ' values as they were last loaded.
        ioMtx_20.FlushToDataSource()
        For i As Integer = 0 To ioDtDtl.Rows.Count - 1
            Integer.TryParse(ioDtDtl.GetValue("LineId", i), iLineID)
            strFac = "U_Factor" & Convert.ToString(iLineID)

            strVal = ioDtDtl.GetValue("U_Active", i)
            If String.IsNullOrEmpty(strVal) Then
                strVal = "N"
            End If
            ioDs_C2070.SetValue(strFac, 0, strVal)
        Next
    End Sub
    Private Sub C2070_On_FormData_Add(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Add
        If pVal.BeforeAction Then
            SaveFactor()
        End If
    End Sub

    ''' <summary>
    ''' Runs after the load, so the header fields that LoadFactor reads already hold the loaded
    ''' record.
    ''' </summary>
    Private Sub C2070_On_FormData_Load(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If Not pVal.BeforeAction Then
            LoadFactor()
        End If
    End Sub

    Private Sub C2070_On_FormData_Update(ByVal pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Update
        If pVal.BeforeAction Then
            SaveFactor()
        End If
    End Sub

End Class
