''' <summary>
''' The add-on's start: connects to the client, adds the module's menu entries and hands over to
''' the client, which then takes the user's commands.
''' </summary>
Public Module Start
    <STAThread>
    Public Sub Main()
        Connect().Host.Run(Console.In, Console.Out)
    End Sub

    Public Function Connect() As boUIExt.Application
        Dim loApp = boUIExt.Application.Connect(GetType(Start).Assembly)
        loApp.AddMenu("C2010", "费用项目")
        loApp.AddMenu("C2020", "视图结构")
        loApp.AddMenu("C2060", "参数设置")
        loApp.AddMenu("C2070", "约当因子开关")
        loApp.AddMenu("C2080", "约当因子值")
        loApp.AddMenu("C2090", "约当因子定义")
        loApp.AddMenu("C2120", "产品成本期初")
        loApp.AddMenu("C2121", "成本核算设置检查")
        Return loApp
    End Function
End Module
