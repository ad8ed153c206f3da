' Opens a settings form on the single record with Code C2 in @C2090 and its lines in @C2091. If
' the record exists, the form is put in OK mode and both sources are queried. Otherwise the form
' goes to add mode, five default factor lines are seeded, the OK button is clicked to submit them,
' and the record is queried back. In both cases the matrix, which allows no adding, copying or
' deleting of rows, is filled from @C2091 at the end.
Imports boUIExt


Public NotInheritable Class C2090
    Inherits FormExt

    Private ioDs_C2090 As DBDataSource
    Private ioDs_C2091 As DBDataSource
    Private ioBtn_OK As Button
    Private ioMtx_10 As Matrix


    Private Sub C2090_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If (Not BeforeAction) Then
            ioBtn_OK = Me.GetItemSpecific("1")
            ioDs_C2090 = Me.MyForm.DataSources.DBDataSources.Item("@C2090")
            ioDs_C2091 = Me.MyForm.DataSources.DBDataSources.Item("@C2091")
            ioMtx_10 = Me.GetItemSpecific("Mtx_10")
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.CanDeleteRow = False
            ioMtx_10.CanCopyRow = False
            ioMtx_10.CanAddRow = False


            ' Clearing first means Size below reflects only this query's result.
            ioDs_C2090.Clear()
            Dim cFC As Conditions = Me.MyApplication.CreateObject(BoCreatableObjectType.cot_Conditions)
            Dim cF As Condition
            cF = cFC.Add()
            cF.Alias = "Code"
            cF.Operation = BoConditionOperation.co_EQUAL
            ' The same condition is reused for @C2091, so its lines are also fetched by Code C2.
            cF.CondVal = "C2"
            ioDs_C2090.Query(cFC)
            ' A Size above zero means the C2 header already exists.
            If ioDs_C2090.Size > 0 Then
                Me.MyForm.Mode = BoFormMode.fm_OK_MODE
                ioDs_C2090.Query(cFC)
                ioDs_C2091.Query(cFC)
            Else
                If Me.MyForm.Mode <> BoFormMode.fm_ADD_MODE Then
                    Me.MyForm.Mode = BoFormMode.fm_ADD_MODE
                End If
                ioDs_C2090.SetValue("Code", 0, "C2")
                ioDs_C2091.Clear()
                ' InsertRecord at Size appends a row. Setting Offset to Size - 1 makes the
                ' following index-less SetValue calls write to that new row. Each block repeats
                ' this for LineIds 1 to 5, with 1 and 2 active and 3 to 5 inactive.
                ioDs_C2091.InsertRecord(ioDs_C2091.Size)
                ioDs_C2091.Offset = ioDs_C2091.Size - 1
                ioDs_C2091.SetValue("LineId", "1")
                ioDs_C2091.SetValue("U_Name", "领料比例")
                ioDs_C2091.SetValue("U_Active", "Y")

                ioDs_C2091.InsertRecord(ioDs_C2091.Size)
                ioDs_C2091.Offset = ioDs_C2091.Size - 1
                ioDs_C2091.SetValue("LineId", "2")
                ioDs_C2091.SetValue("U_Name", "完工程度")
                ioDs_C2091.SetValue("U_Active", "Y")

                ioDs_C2091.InsertRecord(ioDs_C2091.Size)
                ioDs_C2091.Offset = ioDs_C2091.Size - 1
                ioDs_C2091.SetValue("LineId", "3")
                ioDs_C2091.SetValue("U_Name", "约当计算因子3")
                ioDs_C2091.SetValue("U_Active", "N")


                ioDs_C2091.InsertRecord(ioDs_C2091.Size)
                ioDs_C2091.Offset = ioDs_C2091.Size - 1
                ioDs_C2091.SetValue("LineId", "4")
                ioDs_C2091.SetValue("U_Name", "约当计算因子4")
                ioDs_C2091.SetValue("U_Active", "N")


                ioDs_C2091.InsertRecord(ioDs_C2091.Size)
                ioDs_C2091.Offset = ioDs_C2091.Size - 1
                ioDs_C2091.SetValue("LineId", "5")
                ioDs_C2091.SetValue("U_Name", "约当计算因子5")
                ioDs_C2091.SetValue("U_Active", "N")

                ' The seeded rows are copied into the matrix before the OK click, so the form
                ' holds them when it is submitted.
                ioMtx_10.LoadFromDataSource()
                ioBtn_OK.Item.Click(BoCellClickType.ct_Regular)
                Me.MyForm.Mode = BoFormMode.fm_OK_MODE
                ' Queried again after the switch to OK mode, so the sources hold the stored C2
                ' record.
                ioDs_C2090.Query(cFC)
                ioDs_C2091.Query(cFC)
            End If
            ioMtx_10.LoadFromDataSource()
        End If
    End Sub


End Class
