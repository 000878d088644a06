'测试辅助：以桩客户端扮演客户端。插件经启动代码的 Start.Run（试用期检查之后的部分）启动一次。
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Client
    Private oApp As SAPbouiCOM.Application

    Public Function App() As SAPbouiCOM.Application
        ' The connection, login fields and Start.Run run only on the first call. Later calls reuse
        ' the same application, so the add-on starts once for the whole run. This relies on the
        ' assembly attribute that turns off parallel tests.
        If oApp Is Nothing Then
            Dim oGui As New SAPbouiCOM.SboGuiApi
            oGui.Connect("0030002C0030002C00530041005000420044005F")
            oApp = oGui.GetApplication()
            oApp.Company.UserName = "manager"
            oApp.Company.DatabaseName = "SBODEMO"
            '启动代码在试用期检查 (CodeInit) 时保存的登录信息，取自同一设置
            Dim oCon As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("CompanyDB").ConnectionString}
            ' The four login globals come from the CompanyDB connection string's Data Source,
            ' Initial Catalog, User ID and Password keys.
            sServer = oCon("Data Source") : sDatabase = oCon("Initial Catalog") : sUserName = oCon("User ID") : sUserPassword = oCon("Password")
            Start.Run(oApp)
        End If
        ' Every call clears message boxes and the status bar, so each test's assertions see only
        ' what its own actions produced.
        oApp.MessageBoxes.Clear()
        oApp.StatusBarText = "" : oApp.StatusBarIsError = False
        ' Answer 1 is preset for every message box. A test sets another answer before a click to
        ' take a different branch, as the full update test does with 2.
        oApp.MessageBoxAnswer = 1
        Return oApp
    End Function

    '点击插件菜单打开窗体，返回新打开的窗体
    Public Function OpenScreen(ByVal sMenuUID As String) As SAPbouiCOM.Form
        App().ClickMenu(sMenuUID)
        Return oApp.Forms.ActiveForm
    End Function

    '状态栏现在显示的内容（App() 会先清空它）
    Public Function StatusBarText() As String
        ' This reads oApp directly, so App() must already have run in this process or oApp is
        ' still Nothing.
        Return oApp.StatusBarText
    End Function

    Public Function StatusBarIsError() As Boolean
        Return oApp.StatusBarIsError
    End Function

    '该窗体当前由哪个类处理
    Public Function ClassOf(ByVal sFormUID As String) As Object
        ' This returns the first entry Start.FormClasses keeps under the form UID.
        Return Start.FormClasses(sFormUID)(0)
    End Function
End Module
