' Sets up a configuration form once it has been created: it binds the form's items, a system menu
' link and the data sources. It then reads every row of @C2091 into a temporary data table and
' uses each row to caption and show or hide a matching Factor column of the matrix. That table is
' shared between the loading and applying steps. On resize, the rectangle follows the matrix size.
Imports boUIExt

Public NotInheritable Class C2080
    Inherits FormExt


    Private ioRec_01 As Rectangle
    Private WithEvents ioMtx_20 As Matrix
    Private WithEvents ioMenu_New As MenuItem
    Private ioBtn_OK As Button
    Private ioDs_C2080 As DBDataSource
    Private ioDt_Exec As DataTable


    Private Sub C2080_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If (Not BeforeAction) Then
            ioRec_01 = Me.GetItemSpecific("13")
            ioBtn_OK = Me.GetItemSpecific("1")
            ioMtx_20 = Me.GetItemSpecific("Mtx_20")
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
            ioMtx_20.SetAutoAddRow("Code", True)
            ioMenu_New = Me.MyForm.LinkSystemMenu(1282)
            ioDt_Exec = Me.MyForm.DataSources.DataTables.Add("TempSQL")
            ioDs_C2080 = Me.MyForm.DataSources.DBDataSources.Item("@C2080")
            Me.GetItemSpecific("Fld1").SetPane(1, True)
            Me.GetItemSpecific("Fld2").SetPane(2, True)
            Me.GetItemSpecific("Fld1").Select()
            ' FillFactor must run before InitFactor, because InitFactor reads the rows that FillFactor
            ' loads into ioDt_Exec.
            FillFactor()
            InitFactor()
        End If
    End Sub
    Private Sub FillFactor()
        Try
            ' There is no WHERE clause, so the rows of every record in @C2091 are loaded, not only
            ' the lines of one Code.
            Dim strSQL As String = " Select LineId,U_Active,U_Name  from [@C2091] "
            ioDt_Exec.ExecuteQuery(strSQL)

        Catch ex As Exception
            Me.MyApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub
    Private Sub InitFactor()
        Try
            ' An empty first row means the query returned nothing, so no column is touched and the
            ' Factor columns keep their current captions and visibility.
            If ioDt_Exec.IsRowEmpty(0) Then
                Return
            Else
                Dim strLineId As String
                Dim strActive As String
                Dim strName As String
                Dim strCol As String
                Dim ioCol As Column
                For i As Integer = 0 To ioDt_Exec.Rows.Count - 1
                    strLineId = ioDt_Exec.GetValue("LineId", i)
                    strActive = ioDt_Exec.GetValue("U_Active", i)
                    strName = ioDt_Exec.GetValue("U_Name", i)
                    ' Example: a row with LineId 3 targets column Factor3. If the matrix has no
                    ' such column, Item throws, the catch shows it on the status bar and the
                    ' remaining rows are skipped.
                    strCol = "Factor" + strLineId
                    ioCol = ioMtx_20.Columns.Item(strCol)
                    ioCol.TitleObject.Caption = strName
                    ' Only the exact value Y shows the column; N, blank or any other value hides
                    ' it.
                    If strActive = "Y" Then
                        ioCol.Visible = True
                    Else
                        ioCol.Visible = False
                    End If
                Next

            End If
        Catch ex As Exception
            Me.MyApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub

    Private Sub ioMenu_New_On_Click(ByVal pVal As MenuEvent, ByRef BubbleEvent As Boolean) Handles ioMenu_New.On_Click
        If pVal.BeforeAction Then
            Return
        End If
    End Sub

    Private Sub C2080_On_Form_Resize(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        If pVal.BeforeAction Then
            Return
        End If
        ' Example: a matrix 500 wide and 300 high gives a rectangle 520 by 320. This runs only
        ' after the resize has taken place.
        ioRec_01.Item.Width = ioMtx_20.Item.Width + 20
        ioRec_01.Item.Height = ioMtx_20.Item.Height + 20
    End Sub

End Class
