Imports System.Reflection
Imports System.Xml

Namespace MMS
''' <summary>
''' 插件启动：连接客户端、试用期检查、加载设置、创建菜单，并把客户端事件分派到各窗体类。
''' 菜单来自嵌入资源 MMS.Authorization.xml；窗体由哪个类处理取自布局 XML 的 FormType，
''' 客户端自身窗体由 MMS.SysForms.xml 中的 FormType 指定挂接类。
''' </summary>
Public Module Start
    ''' <summary>
    ''' Shared MMS_INIT instance: Main creates it for the trial check, and Run reuses it, creating
    ''' one only when Run is reached without Main.
    ''' </summary>
    Public oInit As MMS_INIT
    '菜单ID(=类名) -> 布局资源名
    Public ScreenMenus As New Dictionary(Of String, String)
    '窗体UID -> 处理该窗体的类实例
    Public FormClasses As New Dictionary(Of String, List(Of Object))
    '客户端窗体类型 -> 挂接类名
    Private SysForms As New Dictionary(Of String, List(Of String))
    '正在打开的窗体菜单的类实例；bOpening：其 MenuEvent_FormCreate 正在运行
    Private oMenuClass As Object
    ''' <summary>
    ''' While True, GetClasses gives a newly created form whose type equals the menu class name the
    ''' oMenuClass instance, and does not build a second one; OnMenuEvent sets it only around the
    ''' MenuEvent_FormCreate call.
    ''' </summary>
    Private bOpening As Boolean

    ''' <summary>
    ''' Connects to the running client with the connection string passed as the first argument, or
    ''' an empty string when none is given; on failure it writes the error to the console and ends.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim oGui As New SAPbouiCOM.SboGuiApi
        ' Read before connecting, so a configuration without a CompanyDB connection string fails
        ' here, outside the Try.
        Dim oCon As Common.DbConnectionStringBuilder = CompanyDB()
        Try
            oGui.Connect(If(args.Length > 0, args(0), ""))
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Sub
        End Try
        Dim oApp As SAPbouiCOM.Application = oGui.GetApplication()
        oInit = New MMS_INIT
        '本产品在此没有许可来源，bLogin 为 False：返回的试用截止日期一旦过去即停止运行
        Dim sEndDate As String = oInit.CodeInit(oApp, False, oCon("Data Source"), oCon("Initial Catalog"), oCon("User ID"), If(oCon.ContainsKey("Password"), oCon("Password"), ""))
        ' An empty end date skips the check; otherwise it must be exactly yyyy.MM.dd or ParseExact
        ' throws, and a date before today stops the add-on before any menu or handler exists.
        If sEndDate <> "" AndAlso Date.ParseExact(sEndDate, "yyyy.MM.dd", Nothing) < Date.Today Then
            oApp.MessageBox("MMS 试用期已于 " & sEndDate & " 结束，插件停止运行。")
            Exit Sub
        End If
        Run(oApp)
        ' Runs a message loop with no form so the client's COM events keep arriving; it returns
        ' only after OnAppEvent calls Application.Exit on shutdown.
        System.Windows.Forms.Application.Run()
    End Sub

    ''' <summary>试用期检查通过后的启动：连接数据库、加载设置、创建菜单、挂接事件。</summary>
    Public Sub Run(ByVal oApp As SAPbouiCOM.Application)
        SboApplication = oApp
        sSysUserName = oApp.Company.UserName
        SBOLanguage = oApp.Language
        Try
            ' A failed open is only shown on the status bar; startup goes on, so code using
            ' Connection may meet a closed connection.
            Connection = New OleDb.OleDbConnection(CompanyDB().ConnectionString)
            Connection.Open()
        Catch ex As Exception
            oApp.SetStatusBarMessage("无法连接公司数据库：" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        If oInit Is Nothing Then oInit = New MMS_INIT
        oInit.CheckDB(oApp, False, sServer, sDatabase, sUserName, sUserPassword)
        CreateMenus(oApp)
        ' Several Form nodes may name the same FormType; their classes accumulate in file order,
        ' and every one of them is called for that client form.
        For Each oNode As XmlNode In LoadXml("MMS.SysForms.xml").SelectNodes("SysForms/Form")
            If Not SysForms.ContainsKey(oNode.Attributes("FormType").Value) Then SysForms(oNode.Attributes("FormType").Value) = New List(Of String)
            SysForms(oNode.Attributes("FormType").Value).Add(oNode.Attributes("Class").Value)
        Next
        ' Handlers are attached last, so ScreenMenus and SysForms are filled before the first
        ' event is dispatched.
        AddHandler oApp.ItemEvent, AddressOf OnItemEvent
        AddHandler oApp.MenuEvent, AddressOf OnMenuEvent
        AddHandler oApp.FormDataEvent, AddressOf OnFormDataEvent
        AddHandler oApp.LayoutKeyEvent, AddressOf OnLayoutKeyEvent
        AddHandler oApp.RightClickEvent, AddressOf OnRightClickEvent
        AddHandler oApp.AppEvent, AddressOf OnAppEvent
    End Sub

    '公司数据库的连接取自设置（App.config 的 CompanyDB），代码中不写地址
    Private Function CompanyDB() As Common.DbConnectionStringBuilder
        Return New Common.DbConnectionStringBuilder() With {.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("CompanyDB").ConnectionString}
    End Function

    Private Function LoadXml(ByVal sName As String) As XmlDocument
        Dim oDoc As New XmlDocument
        ' The name must match an embedded resource exactly, and the bytes are decoded as GB2312.
        Using oReader As New IO.StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream(sName), Text.Encoding.GetEncoding("GB2312"))
            oDoc.LoadXml(oReader.ReadToEnd())
        End Using
        Return oDoc
    End Function

    '按授权文件创建菜单：无 FormType 的节点为弹出菜单，其余为窗体菜单（菜单ID = FormType = 类名）
    Private Sub CreateMenus(ByVal oApp As SAPbouiCOM.Application)
        ' Every AuthorID element needs FormType, FatherID and desc attributes, and a parent must
        ' come earlier in the file than its children, because Menus.Item(sFather) must already
        ' exist.
        For Each oNode As XmlNode In LoadXml("MMS.Authorization.xml").GetElementsByTagName("AuthorID")
            Dim sFormType As String = oNode.Attributes("FormType").Value
            Dim sFather As String = oNode.Attributes("FatherID").Value
            Dim oParams As SAPbouiCOM.MenuCreationParams = oApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
            oParams.UniqueID = If(sFormType = "", oNode.InnerText, sFormType)
            oParams.String = oNode.Attributes("desc").Value
            oParams.Type = If(sFormType = "", SAPbouiCOM.BoMenuType.mt_POPUP, SAPbouiCOM.BoMenuType.mt_STRING)
            oParams.Enabled = True
            ' Removing an existing entry first lets the menus be rebuilt on every start without a
            ' duplicate-ID error.
            If oApp.Menus.Exists(oParams.UniqueID) Then oApp.Menus.RemoveEx(oParams.UniqueID)
            ' Entries with no FatherID are added under menu 43520.
            oApp.Menus.Item(If(sFather = "", "43520", sFather)).SubMenus.AddEx(oParams)
            ' Without a FormXml attribute the layout resource is derived from the type: FormType
            ' ABC gives "MMS.ABC.xml".
            If sFormType <> "" Then ScreenMenus(sFormType) = If(oNode.Attributes("FormXml") Is Nothing, "MMS." & sFormType & ".xml", oNode.Attributes("FormXml").Value)
        Next
    End Sub

    '取窗体的处理类：已登记的实例，或按窗体 FormType（自有窗体为类名，客户端窗体查 SysForms）新建
    Private Function GetClasses(ByVal sFormUID As String) As List(Of Object)
        If FormClasses.ContainsKey(sFormUID) Then Return FormClasses(sFormUID)
        Dim oList As New List(Of Object)
        Dim sFormType As String
        Try
            ' A form that can no longer be read yields an empty list that is not cached, so a
            ' later event tries again.
            sFormType = SboApplication.Forms.Item(sFormUID).TypeEx
        Catch ex As Exception
            Return oList
        End Try
        Dim oNames As New List(Of String)
        If SysForms.ContainsKey(sFormType) Then oNames.AddRange(SysForms(sFormType)) Else oNames.Add(sFormType)
        ' The menu instance replaces all other candidates (oNames is cleared), so the class that
        ' built the form also receives its events.
        If bOpening AndAlso oMenuClass.GetType().Name = sFormType Then oList.Add(oMenuClass) : oNames.Clear()
        For Each sName As String In oNames
            ' Names with no matching class are skipped silently; the list is cached even when
            ' empty, so such a form gets no handler until it unloads.
            Dim oType As Type = FindClass(sName)
            If Not oType Is Nothing Then oList.Add(Activator.CreateInstance(oType))
        Next
        FormClasses(sFormUID) = oList
        Return oList
    End Function

    Private Function FindClass(ByVal sName As String) As Type
        For Each oType As Type In Assembly.GetExecutingAssembly().GetTypes()
            ' Matches the simple type name only, so the first class with that name in GetTypes
            ' order wins, whatever its namespace.
            If oType.Name = sName AndAlso oType.IsClass AndAlso Not oType.IsAbstract Then Return oType
        Next
        Return Nothing
    End Function

    '后期绑定调用类中声明的事件方法（无 Overrides 的方法也可达）；返回 BubbleEvent
    Private Function CallEvent(ByVal oClass As Object, ByVal sMethod As String, ByVal args() As Object) As Boolean
        ' Only public methods are searched, and the first one whose name and parameter count match
        ' is invoked; no match returns True, so a class without that handler never cancels the
        ' event.
        For Each oMethod As MethodInfo In oClass.GetType().GetMethods()
            If oMethod.Name = sMethod AndAlso oMethod.GetParameters().Length = args.Length Then
                Try
                    ' Invoke writes ByRef parameters back into args, which is how the handler's
                    ' BubbleEvent reaches the caller.
                    oMethod.Invoke(oClass, args)
                Catch ex As TargetInvocationException
                    ' An exception inside a handler goes to the status bar instead of out of the
                    ' event.
                    SboApplication.SetStatusBarMessage(ex.InnerException.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
                'BubbleEvent 是按引用传递的 Boolean 参数
                For i As Integer = args.Length - 1 To 0 Step -1
                    If oMethod.GetParameters()(i).ParameterType Is GetType(Boolean).MakeByRefType() Then Return args(i)
                Next
            End If
        Next
        Return True
    End Function

    Private Sub OnItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        For Each oClass As Object In GetClasses(FormUID).ToArray()
            ' Every class is called even after one cancels; And-ing with the earlier value keeps a
            ' False from any of them. ToArray iterates over a copy of the list.
            BubbleEvent = CallEvent(oClass, "ItemEvent", New Object() {FormUID, pVal, BubbleEvent}) And BubbleEvent
        Next
        ' Dropping the entry after the unload lets a reused UID get fresh class instances.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD AndAlso Not pVal.BeforeAction Then FormClasses.Remove(FormUID)
    End Sub

    Private Sub OnMenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If ScreenMenus.ContainsKey(pVal.MenuUID) Then
            '菜单事件前新建窗体类，事件前后都交给它的 MenuEvent_FormCreate（由类决定在哪一步建窗体）
            Dim oType As Type = FindClass(pVal.MenuUID)
            ' The instance is made only in the before-action, and the after-action call goes to
            ' that same object, so state kept between the two steps survives.
            If pVal.BeforeAction Then oMenuClass = Activator.CreateInstance(oType)
            Dim oClass As Object = oMenuClass
            ' Records the UIDs already open so forms created by the call can be found afterwards.
            Dim oBefore As New List(Of String)
            For i As Integer = 0 To SboApplication.Forms.Count - 1
                oBefore.Add(SboApplication.Forms.Item(i).UniqueID)
            Next
            DocFormTypeID = pVal.MenuUID : CurrentSBOFormID = pVal.MenuUID   '正在打开的窗体的权限ID
            bOpening = True
            BubbleEvent = CallEvent(oClass, "MenuEvent_FormCreate", New Object() {pVal, BubbleEvent, ScreenMenus(pVal.MenuUID), False})
            bOpening = False
            For i As Integer = 0 To SboApplication.Forms.Count - 1
                Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(i)
                ' Each new form of the class's type is bound to this instance alone, whatever
                ' GetClasses cached during the call.
                If Not oBefore.Contains(oForm.UniqueID) AndAlso oForm.TypeEx = oType.Name Then FormClasses(oForm.UniqueID) = New List(Of Object) From {oClass}
            Next
        ElseIf Not SboApplication.Forms.ActiveForm Is Nothing Then
            '标准菜单（查找、添加、导航、增删行等）及右键菜单交给当前活动窗体的类
            For Each oClass As Object In GetClasses(SboApplication.Forms.ActiveForm.UniqueID).ToArray()
                BubbleEvent = CallEvent(oClass, "MenuEvent", New Object() {pVal, BubbleEvent}) And BubbleEvent
            Next
        End If
    End Sub

    Private Sub OnFormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        For Each oClass As Object In GetClasses(BusinessObjectInfo.FormUID).ToArray()
            BubbleEvent = CallEvent(oClass, "FormDataEvent", New Object() {BusinessObjectInfo, BubbleEvent}) And BubbleEvent
        Next
    End Sub

    Private Sub OnLayoutKeyEvent(ByRef eventInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        For Each oClass As Object In GetClasses(eventInfo.FormUID).ToArray()
            ' Handler classes must name this method LayoutKeyInfo, since that is the name looked
            ' up.
            BubbleEvent = CallEvent(oClass, "LayoutKeyInfo", New Object() {eventInfo, BubbleEvent}) And BubbleEvent
        Next
    End Sub

    Private Sub OnRightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        For Each oClass As Object In GetClasses(eventInfo.FormUID).ToArray()
            BubbleEvent = CallEvent(oClass, "RightClickEvent", New Object() {eventInfo, BubbleEvent}) And BubbleEvent
        Next
    End Sub

    Private Sub OnAppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)
        ' Ends the message loop started in Main, letting the process exit.
        If EventType = SAPbouiCOM.BoAppEventTypes.aet_ShutDown Then System.Windows.Forms.Application.Exit()
    End Sub
End Module
End Namespace
