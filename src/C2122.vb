' Shows, in a single-select matrix, the rows of a .NET DataTable passed in through the form
' parameters whose U_Type equals the form's type parameter. On creation, the handler binds the
' matrix and the "JCSZ" form table and reads both parameters. It then relabels and shows or hides
' the code and name columns according to the type, and calls LoadDt. LoadDt copies the matching
' rows into "JCSZ", numbering LineId from 1, and refreshes the matrix from that table even when
' copying fails.
Imports boUIExt

Public NotInheritable Class C2122
    Inherits FormExt

    Private WithEvents ioMtx_10 As Matrix
    Private ioDtDoc As boUIExt.DataTable
    Dim ioNetDt As System.Data.DataTable
    ''' <summary>
    ''' Holds the U_Type parameter as text; it picks the column layout and is also the literal used
    ''' in the row filter.
    ''' </summary>
    Dim isType As String

    Private Sub C2122_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        ' All setup runs in the after-action pass; the before pass does nothing and leaves
        ' BubbleEvent as it came.
        If Not BeforeAction Then
            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ioMtx_10.SynchronizeDatasource = True

            ' LoadDt writes into this form table, so "JCSZ" must exist on the form.
            ioDtDoc = MyForm.DataSources.DataTables.Item("JCSZ")

            isType = MyForm.Params.Item("U_Type").Value
            ' The parameter's value is assigned straight to a System.Data.DataTable, so any other
            ' object type fails here.
            ioNetDt = MyForm.Params.Item("NetDt").Value

            Dim ioCol_AcctCode = ioMtx_10.Columns.Item("AcctCode")
            Dim ioCol_AcctName = ioMtx_10.Columns.Item("AcctName")
            Dim ioCol_ItemCode = ioMtx_10.Columns.Item("ItemCode")
            Dim ioCol_ItemName = ioMtx_10.Columns.Item("ItemName")
            ' Only type "6" shows the ItemCode and ItemName columns. Types 1 and 2 get the same
            ' captions, as do 3, 5 and 6 for the first pair, and 9 and 10. Any value matching no
            ' Case, including an empty one, leaves the columns as designed.
            Select Case isType
                Case "1"
                    ioCol_AcctCode.TitleObject.Caption = "基础设置代码"
                    ioCol_AcctName.TitleObject.Caption = "基础设置名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "2"
                    ioCol_AcctCode.TitleObject.Caption = "基础设置代码"
                    ioCol_AcctName.TitleObject.Caption = "基础设置名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "3"
                    ioCol_AcctCode.TitleObject.Caption = "仓库代码"
                    ioCol_AcctName.TitleObject.Caption = "仓库名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "4"
                    ioCol_AcctCode.TitleObject.Caption = "物料组代码"
                    ioCol_AcctName.TitleObject.Caption = "物料组名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "5"
                    ioCol_AcctCode.TitleObject.Caption = "仓库代码"
                    ioCol_AcctName.TitleObject.Caption = "仓库名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "6"
                    ioCol_AcctCode.TitleObject.Caption = "仓库代码"
                    ioCol_AcctName.TitleObject.Caption = "仓库名称"
                    ioCol_ItemCode.TitleObject.Caption = "物料代码"
                    ioCol_ItemName.TitleObject.Caption = "物料名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = True
                    ioCol_ItemName.Visible = True
                Case "7"
                    ioCol_AcctCode.TitleObject.Caption = "客户组代码"
                    ioCol_AcctName.TitleObject.Caption = "客户组名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "8"
                    ioCol_AcctCode.TitleObject.Caption = "客户代码"
                    ioCol_AcctName.TitleObject.Caption = "客户名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "9"
                    ioCol_AcctCode.TitleObject.Caption = "科目代码"
                    ioCol_AcctName.TitleObject.Caption = "科目名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
                Case "10"
                    ioCol_AcctCode.TitleObject.Caption = "科目代码"
                    ioCol_AcctName.TitleObject.Caption = "科目名称"
                    ioCol_AcctCode.Visible = True
                    ioCol_AcctName.Visible = True
                    ioCol_ItemCode.Visible = False
                    ioCol_ItemName.Visible = False
            End Select
            LoadDt()
        End If
    End Sub

    Private Sub LoadDt()

        ' Clearing first makes each load replace the table's rows instead of appending to them.
        ioDtDoc.Rows.Clear()
        Try
            ' The type is quoted into a filter string, so type "6" gives U_Type='6'. A quote
            ' inside the type breaks the expression and ends in the Catch.
            Dim expression = "U_Type='" & isType & "'"
            ' If no rows match, the array is empty, the loop is skipped, and the matrix shows no
            ' lines.
            Dim foundRows = ioNetDt.Select(expression)
            Dim iAcctCode As String
            Dim iAcctName As String
            Dim iItemCode As String
            Dim iItemName As String
            Dim iU_Name As String
            Dim iU_Status As String
            Dim iU_Message As String
            Dim iU_Type As String
            ' LineId is a running count from 1 over the matched rows, not a value taken from the
            ' source table.
            Dim i As Integer = 1

            For Each row As DataRow In foundRows

                ' Each cell is converted implicitly to String. A DBNull value throws, which stops
                ' the loop and keeps the rows already copied.
                iAcctCode = row.Item("AcctCode")
                iAcctName = row.Item("AcctName")
                iItemCode = row.Item("ItemCode")
                iItemName = row.Item("ItemName")

                iU_Name = row.Item("U_Name")
                iU_Status = row.Item("U_Status")
                iU_Message = row.Item("U_Message")
                iU_Type = row.Item("U_Type")

                ' Adds one row and points Offset at it so the SetValue calls below fill that row;
                ' after the third Add, Count is 3 and Offset 2.
                ioDtDoc.Rows.Add(1)
                ioDtDoc.Rows.Offset = ioDtDoc.Rows.Count - 1

                ioDtDoc.SetValue("LineId", Convert.ToString(i))
                ioDtDoc.SetValue("U_Type", iU_Type)
                ioDtDoc.SetValue("U_Name", iU_Name)
                ioDtDoc.SetValue("AcctCode", iAcctCode)
                ioDtDoc.SetValue("AcctName", iAcctName)
                ioDtDoc.SetValue("ItemCode", iItemCode)
                ioDtDoc.SetValue("ItemName", iItemName)
                ioDtDoc.SetValue("U_Status", iU_Status)
                ioDtDoc.SetValue("U_Message", iU_Message)
                i = i + 1

            Next
        Catch ex As Exception
            ' The full exception text goes to the status bar and is not rethrown.
            MyApplication.SetStatusBarMessage(ex.ToString)
        Finally
            ' Runs on success and failure alike, so the matrix always reflects whatever "JCSZ"
            ' holds, including a partial load.
            ioMtx_10.LoadFromDataSource()
        End Try

    End Sub


End Class
