' Stand-in for the ERP client's application object, its forms collection and its event arguments.
' Not the real client: forms are built in memory from the add-on's XML definitions.

Public Enum BoCreatableObjectType
    cot_FormCreationParams = 4
    cot_Conditions = 5
End Enum

Public Enum BoParamPermission
    ptp_None = 0
    bpp_Update = 1
    bopp_FindOnly = 2
    bopp_All = 3
End Enum

Public Enum BoStatusBarMessageType
    smt_Error = 2
    smt_Success = 3
End Enum

Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_GOT_FOCUS = 3
    et_CLICK = 6
    et_DOUBLE_CLICK = 7
    et_MATRIX_ROW_CHANGE = 8
    et_VALIDATE = 10
    et_ROW_VALIDATE = 11
    et_ROW_DELETE = 12
    et_CHOOSE_FROM_LIST = 27
    et_FORM_RESIZE = 20
End Enum

Public Class ItemEvent
    Public Property ItemUID As String
    Public Property ColUID As String = ""
    Public Property Row As Integer
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean
    Public Property ItemChanged As Boolean
    Public Property EventType As BoEventTypes
End Class

Public Class ChooseFromListEvent
    Inherits ItemEvent
    Public Property SelectedObjects As DataTable
End Class

Public Class MenuEvent
    Public Property BeforeAction As Boolean
End Class

Public Class BusinessObjectInfo
    Public Property BeforeAction As Boolean
End Class

''' <summary>A menu entry of the client; On_Click fires before and after its action.</summary>
Public Class MenuItem
    Public Event On_Click(ByVal pVal As MenuEvent, ByRef BubbleEvent As Boolean)

    Friend Function Fire(ByVal pbBefore As Boolean) As Boolean
        Dim lbBubble = True
        RaiseEvent On_Click(New MenuEvent With {.BeforeAction = pbBefore}, lbBubble)
        Return lbBubble
    End Function
End Class

Public Class FormParam
    Public Property Value As Object
End Class

Public Class FormParams
    Private ReadOnly ioParams As New Dictionary(Of String, FormParam)

    Public Sub Add(ByVal psName As String, ByVal poValue As Object, ByVal pePermission As BoParamPermission)
        ioParams(psName) = New FormParam With {.Value = poValue}
    End Sub

    Public Function Item(ByVal psName As String) As FormParam
        Return ioParams(psName)
    End Function
End Class

Public Class FormCreationParams
    Public Property FormType As String
    Public Property Modal As Boolean
    Public Property XmlData As String
    Public ReadOnly Params As New FormParams

    Public Shared Function GetFormCreationParams() As FormCreationParams
        Return New FormCreationParams
    End Function
End Class

Public Class Forms
    Inherits List(Of Form)
    Private ReadOnly ioApp As Application

    Friend Sub New(ByVal poApp As Application)
        ioApp = poApp
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal psUid As String) As Form
        Get
            Dim loForm = Find(Function(f) f.UniqueID = psUid)
            If loForm Is Nothing Then Throw New ArgumentException("No open form " & psUid)
            Return loForm
        End Get
    End Property

    Public ReadOnly Property ActiveForm As Form
        Get
            Return If(Count = 0, Nothing, Last())
        End Get
    End Property

    ''' <summary>Opens a form of FormType: its add-on class (if any) and its XML definition (if any).</summary>
    Public Function AddEx(ByVal poParams As FormCreationParams) As Form
        Return ioApp.OpenForm(poParams)
    End Function
End Class

''' <summary>The client as the add-on sees it: forms, status bar, message boxes, menus.</summary>
Public Class Application
    Public ReadOnly Forms As Forms
    ''' <summary>Every status bar message, kept in order.</summary>
    Public ReadOnly StatusBar As New List(Of String)
    ''' <summary>Every message box text, kept in order.</summary>
    Public ReadOnly MessageBoxes As New List(Of String)
    ''' <summary>Answers (button numbers) queued by a test for the next message boxes.</summary>
    Public ReadOnly Answers As New Queue(Of Integer)
    ''' <summary>Menu entries the add-on added: form type and caption.</summary>
    Public ReadOnly Menus As New Dictionary(Of String, String)
    Public ReadOnly Host As Host
    Friend AddOn As Reflection.Assembly
    Friend FormsPath As String
    ''' <summary>Reads the user's answer to a message box; Nothing answers with the default.</summary>
    Friend AskUser As Func(Of String, String)

    Private Sub New(ByVal poAddOn As Reflection.Assembly)
        AddOn = poAddOn
        FormsPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Forms")
        Forms = New Forms(Me)
        Host = New Host(Me)
    End Sub

    ''' <summary>Connects the add-on (its assembly holds the FormExt classes) to the client.</summary>
    Public Shared Function Connect(ByVal poAddOn As Reflection.Assembly) As Application
        Db.Connection()
        Return New Application(poAddOn)
    End Function

    Public Sub AddMenu(ByVal psFormType As String, ByVal psCaption As String)
        Menus(psFormType) = psCaption
    End Sub

    Public Sub SetStatusBarMessage(ByVal psText As String)
        StatusBar.Add(psText)
        Host.Print("status: " & psText)
    End Sub

    ''' <summary>Shows the text; with two or more buttons the user picks one (1-based).</summary>
    Public Function MessageBox(ByVal psText As String, Optional ByVal piDefault As Integer = 1, Optional ByVal psBtn1 As String = "确定", Optional ByVal psBtn2 As String = "", Optional ByVal psBtn3 As String = "") As Integer
        MessageBoxes.Add(psText)
        Dim laButtons = {psBtn1, psBtn2, psBtn3}.Where(Function(b) Not String.IsNullOrEmpty(b)).ToList()
        Host.Print("message: " & psText & If(laButtons.Count > 1, " [" & String.Join(" / ", laButtons.Select(Function(b, i) (i + 1) & "=" & b)) & "]", ""))
        If laButtons.Count < 2 Then Return 1
        If Answers.Count > 0 Then Return Answers.Dequeue()
        Dim lsAnswer = If(AskUser Is Nothing, Nothing, AskUser("answer> "))
        If lsAnswer Is Nothing Then Return piDefault
        Dim liIndex = laButtons.IndexOf(lsAnswer.Trim)
        Return If(liIndex >= 0, liIndex + 1, CInt(Val(lsAnswer)))
    End Function

    Public Function CreateObject(ByVal peType As BoCreatableObjectType) As Object
        If peType = BoCreatableObjectType.cot_Conditions Then Return New Conditions
        Return New FormCreationParams
    End Function

    ''' <summary>Only Ctrl+V: pastes the clipboard text into the focused item.</summary>
    Public Sub SendKeys(ByVal psKeys As String)
        If psKeys.ToUpper = "^V" Then Host.Paste(System.Windows.Forms.Clipboard.GetText())
    End Sub

    Friend Function OpenForm(ByVal poParams As FormCreationParams) As Form
        Dim lsFile = IO.Path.Combine(FormsPath, poParams.FormType & ".xml")
        poParams.XmlData = If(IO.File.Exists(lsFile), IO.File.ReadAllText(lsFile), "<form type=""" & poParams.FormType & """/>")
        Dim lsUid = poParams.FormType
        Dim liNo = 1
        While Forms.Exists(Function(f) f.UniqueID = lsUid)
            liNo += 1 : lsUid = poParams.FormType & "_" & liNo
        End While
        Dim loForm As New Form(Me, lsUid, poParams)
        Dim loType = AddOn.GetTypes().FirstOrDefault(Function(t) t.Name = poParams.FormType AndAlso GetType(FormExt).IsAssignableFrom(t))
        If loType IsNot Nothing Then
            loForm.Ext = CType(Activator.CreateInstance(loType), FormExt)
            loForm.Ext.MyForm = loForm
            loForm.Ext.MyApplication = Me
        End If
        Dim lbBubble = True
        If loForm.Ext IsNot Nothing Then loForm.Ext.FireCreate(True, poParams, lbBubble)
        If Not lbBubble Then Return Nothing
        Forms.Add(loForm)
        loForm.Build(XElement.Parse(poParams.XmlData))
        If loForm.Ext IsNot Nothing Then loForm.Ext.FireCreate(False, poParams, lbBubble)
        If Not lbBubble Then
            Forms.Remove(loForm)
            Host.Print("form " & lsUid & " refused")
            Return Nothing
        End If
        Host.Print("form " & lsUid & " opened")
        Return loForm
    End Function
End Class
