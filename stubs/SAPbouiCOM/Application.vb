' Stand-in for the ERP client's UI API (the COM library SAPbouiCOM): the client application with its forms,
' menus, status bar, message boxes and events, all in memory. There is no company database behind it: what
' needs one fails plainly. Besides the members the add-on calls, Application has the calls that play the
' user's part (ClickMenu, ClickItem, TypeValue, ...).
Imports System.Collections.Generic

Public Class SboGuiApi
    Private oApp As Application

    Public Sub Connect(ByVal connectionString As String)
        ' Any non-empty string connects here and creates a fresh in-memory Application; the UI API
        ' instead uses the string to attach to a running client and fails when it cannot.
        If String.IsNullOrEmpty(connectionString) Then Throw New ArgumentException("No connection string: the add-on is started by the client with one.")
        oApp = New Application
    End Sub

    Public Function GetApplication(Optional ByVal id As Integer = -1) As Application
        If oApp Is Nothing Then Throw New InvalidOperationException("Not connected to the client.")
        Return oApp
    End Function
End Class

Public Class Company
    Public Property UserName As String = ""
    Public Property DatabaseName As String = ""
    Public Property Name As String = ""
End Class

Public Class Application
    Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event LayoutKeyEvent(ByRef eventInfo As LayoutKeyInfo, ByRef BubbleEvent As Boolean)
    Public Event RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
    Public Event AppEvent(ByVal EventType As BoAppEventTypes)

    Public ReadOnly Property Company As SAPbouiCOM.Company = New SAPbouiCOM.Company
    Public ReadOnly Property Forms As SAPbouiCOM.Forms = New SAPbouiCOM.Forms
    Public ReadOnly Property Menus As SAPbouiCOM.Menus
    Public ReadOnly Property StatusBar As SAPbouiCOM.StatusBar
    Public Property Language As String = "ln_Chinese"
    'what the client showed, read by tests; MessageBoxAnswer is the button (1-based) the user will press
    Public ReadOnly Property MessageBoxes As List(Of String) = New List(Of String)
    Public Property MessageBoxAnswer As Integer = 1
    Public Property StatusBarText As String = ""
    Public Property StatusBarIsError As Boolean
    Public Property Running As Boolean = True
    Friend AllMenus As New Dictionary(Of String, MenuItem)
    Private iSystemForms As Integer

    Public Sub New()
        Menus = New SAPbouiCOM.Menus(Me)
        StatusBar = New SAPbouiCOM.StatusBar(Me)
        'the client's own menus the add-on refers to (modules, data, find, add, navigation, rows, refresh, ...)
        For Each sUID As String In "43520 1280 1281 1282 1284 1286 1288 1289 1290 1291 1292 1293 1299 1304 519 520 3079 4369 4370 4371 4870 6405 6913 7425".Split(" "c)
            Dim oParams As New MenuCreationParams With {.UniqueID = sUID, .String = sUID, .Type = If(sUID = "43520" Or sUID = "1280", BoMenuType.mt_POPUP, BoMenuType.mt_STRING)}
            Menus.AddEx(oParams)
        Next
    End Sub

    '---- UI API members the add-on calls ----
    Public Function MessageBox(ByVal text As String, Optional ByVal defaultButton As Integer = 1, Optional ByVal button1 As String = "Ok", Optional ByVal button2 As String = "", Optional ByVal button3 As String = "") As Integer
        ' Nothing is shown and nobody is asked: the text is recorded and the preset
        ' MessageBoxAnswer is returned whatever buttons were given, while the UI API shows a modal
        ' box and returns the number of the button the user pressed.
        MessageBoxes.Add(text)
        Console.WriteLine("[MessageBox] " & text)
        Return MessageBoxAnswer
    End Function

    Public Sub SetStatusBarMessage(ByVal text As String, Optional ByVal seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal isError As Boolean = True)
        StatusBarText = text
        StatusBarIsError = isError
        Console.WriteLine(If(isError, "[StatusBar error] ", "[StatusBar] ") & text)
    End Sub

    Public Function CreateObject(ByVal type As BoCreatableObjectType) As Object
        ' Only MenuCreationParams can be created in this stub, and every other type throws
        ' NotSupportedException; the UI API's CreateObject also makes the other creatable types.
        If type <> BoCreatableObjectType.cot_MenuCreationParams Then Throw New NotSupportedException("CreateObject: " & type.ToString())
        Return New MenuCreationParams
    End Function

    Public Sub LoadBatchActions(ByVal xml As String)
        BatchXml.Load(Me, xml)
    End Sub

    Public Sub ActivateMenuItem(ByVal menuUID As String)
        If Not MenuUsable(Menus.Item(menuUID)) Then Throw New InvalidOperationException("Menu " & menuUID & " is disabled.")
        DoMenu(menuUID, True)
    End Sub

    Public Sub OpenForm(ByVal type As BoFormObjectEnum, ByVal objectId As String, ByVal key As String)
        ' Always throws in this stub, whereas the UI API opens the form of the given object with
        ' the record of that key.
        Throw NoDatabase("opening document " & key & " of object " & objectId)
    End Sub

    Public Sub RemoveWindowsMessage(ByVal type As BoWindowsMessageType, ByVal remove As Boolean)
    End Sub

    '---- playing the user's part ----
    Public Function ClickMenu(ByVal menuUID As String) As Boolean
        If Not MenuUsable(Menus.Item(menuUID)) Then Return False
        Return DoMenu(menuUID, False)
    End Function

    Public Function ClickItem(ByVal formUID As String, ByVal itemUID As String, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Dim oItem As Item = UserTarget(formUID, itemUID, row, colUID, False)
        Return Click(oItem, row, colUID, False)
    End Function

    Public Function DoubleClickItem(ByVal formUID As String, ByVal itemUID As String, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Return Play(Ev(UserTarget(formUID, itemUID, row, colUID, False), BoEventTypes.et_DOUBLE_CLICK, row, colUID))
    End Function

    Public Function TypeValue(ByVal formUID As String, ByVal itemUID As String, ByVal value As String, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Dim oItem As Item = UserTarget(formUID, itemUID, row, colUID, True)
        Dim oStore As Store = oItem.StoreAt(row, colUID)
        Dim e As SAPbouiCOM.ItemEvent = Ev(oItem, BoEventTypes.et_VALIDATE, row, colUID)
        e.ItemChanged = CStr(oStore.Value) <> value
        oStore.Value = value
        If e.ItemChanged Then oItem.Changed()
        If Not Play(e) Then Return False
        Return Play(Ev(oItem, BoEventTypes.et_LOST_FOCUS, row, colUID))
    End Function

    Public Function SelectCombo(ByVal formUID As String, ByVal itemUID As String, ByVal value As String, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Dim oItem As Item = UserTarget(formUID, itemUID, row, colUID, True)
        Dim e As SAPbouiCOM.ItemEvent = Ev(oItem, BoEventTypes.et_COMBO_SELECT, row, colUID)
        e.ItemChanged = True
        Return Play(e, Function()
                           oItem.ComboAt(row, colUID).Select(value, BoSearchKey.psk_ByValue)
                           oItem.Changed()
                           Return True
                       End Function)
    End Function

    Public Function PressKey(ByVal formUID As String, ByVal itemUID As String, ByVal charCode As Integer, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Dim e As SAPbouiCOM.ItemEvent = Ev(UserTarget(formUID, itemUID, row, colUID, False), BoEventTypes.et_KEY_DOWN, row, colUID)
        e.CharPressed = charCode
        Return Play(e)
    End Function

    Public Function ChooseFromList(ByVal formUID As String, ByVal itemUID As String, ByVal chosen As DataTable, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Dim oItem As Item = UserTarget(formUID, itemUID, row, colUID, True)
        Dim e As SAPbouiCOM.ItemEvent = Ev(oItem, BoEventTypes.et_CHOOSE_FROM_LIST, row, colUID)
        e.ChooseFromListUID = oItem.CflAt(colUID)
        e.Chosen = chosen
        Return Play(e)
    End Function

    Public Function LinkPressed(ByVal formUID As String, ByVal itemUID As String, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Return Play(Ev(UserTarget(formUID, itemUID, row, colUID, False), BoEventTypes.et_MATRIX_LINK_PRESSED, row, colUID))
    End Function

    Public Function RaiseFormData(ByVal formUID As String, ByVal eventType As BoEventTypes) As Boolean
        Dim oForm As Form = Forms.Item(formUID)
        If Not FireData(oForm, eventType, True) Then Return False
        FireData(oForm, eventType, False)
        Return True
    End Function

    Public Function RightClick(ByVal formUID As String, ByVal itemUID As String, Optional ByVal row As Integer = -1, Optional ByVal colUID As String = "") As Boolean
        Dim oItem As Item = Forms.Item(formUID).Items.Item(itemUID)
        Dim bBubble As Boolean = True
        For Each bBefore As Boolean In {True, False}
            Dim e As New ContextMenuInfo With {.FormUID = formUID, .ItemUID = itemUID, .Row = row, .ColUID = colUID, .BeforeAction = bBefore, .ActionSuccess = Not bBefore, .EventType = BoEventTypes.et_RIGHT_CLICK}
            RaiseEvent RightClickEvent(e, bBubble)
            If Not bBubble Then Return False
        Next
        Return True
    End Function

    Public Function LayoutKey(ByVal formUID As String) As String
        Dim e As New LayoutKeyInfo With {.FormUID = Forms.Item(formUID).UniqueID, .BeforeAction = True}
        RaiseEvent LayoutKeyEvent(e, True)
        Return e.LayoutKey
    End Function

    Public Function CloseForm(ByVal formUID As String) As Boolean
        Return Close(Forms.Item(formUID))
    End Function

    'a client's own form: empty, of the given type; hook classes add their items on et_FORM_LOAD
    Public Function OpenSystemForm(ByVal formType As String, Optional ByVal uid As String = "") As Form
        Return OpenClientForm(formType, uid)
    End Function

    'the client's form, with the client's own buttons already on it when the hooks see it load
    Private Function OpenClientForm(ByVal formType As String, ByVal uid As String, ByVal ParamArray buttonUIDs() As String) As Form
        iSystemForms += 1
        Dim oForm As New Form(Me, If(uid = "", formType & "_" & iSystemForms, uid), formType)
        Forms.Add(oForm)
        For Each sUID As String In buttonUIDs
            oForm.Items.Add(sUID, BoFormItemTypes.it_BUTTON)
        Next
        Loaded(oForm)
        Return oForm
    End Function

    'the user brings a form to the front: et_FORM_ACTIVATE before/after
    Public Function ActivateForm(ByVal formUID As String) As Boolean
        Dim oForm As Form = Forms.Item(formUID)
        oForm.Select()
        Return Play(New SAPbouiCOM.ItemEvent With {.FormUID = oForm.UniqueID, .FormTypeEx = oForm.TypeEx, .FormType = oForm.Type, .ItemUID = "", .ColUID = "", .Row = -1, .EventType = BoEventTypes.et_FORM_ACTIVATE})
    End Function

    Public Sub ShutDown()
        Running = False
        RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)
    End Sub

    '---- the client's behaviour ----
    Friend Shared Function NoDatabase(ByVal what As String) As Exception
        Return New InvalidOperationException("The company database is not available here: " & what & " needs it.")
    End Function

    Private Function MenuUsable(ByVal oMenu As MenuItem) As Boolean
        Dim oForm As Form = Forms.ActiveForm
        If Not oMenu.Enabled Then Return False
        If oForm Is Nothing Then Return True
        If oForm.MenuEnabled.ContainsKey(oMenu.UID) AndAlso Not oForm.MenuEnabled(oMenu.UID) Then Return False
        If oMenu.UID = "1281" Then Return oForm.Supports(BoFormMode.fm_FIND_MODE)
        If oMenu.UID = "1282" Then Return oForm.Supports(BoFormMode.fm_ADD_MODE)
        Return True
    End Function

    Private Function DoMenu(ByVal menuUID As String, ByVal bInner As Boolean) As Boolean
        Dim bBubble As Boolean = True
        Dim e As New SAPbouiCOM.MenuEvent With {.MenuUID = menuUID, .BeforeAction = True, .InnerEvent = bInner}
        RaiseEvent MenuEvent(e, bBubble)
        If Not bBubble Then Return False
        Dim oForm As Form = Forms.ActiveForm
        Select Case menuUID
            Case "1281" : If oForm IsNot Nothing Then oForm.Mode = BoFormMode.fm_FIND_MODE
            Case "1282" : If oForm IsNot Nothing Then oForm.Mode = BoFormMode.fm_ADD_MODE
            Case "3079" 'issue for production: the client opens its form of type 65213, with its buttons OK (1) and Cancel (2)
                OpenClientForm("65213", "", "1", "2")
            Case "6913" 'the user-defined fields side form (type "-" & the form's type), the form stays active
                If oForm IsNot Nothing AndAlso oForm.UDFFormUID = "" Then oForm.UDFForm = OpenSystemForm("-" & oForm.TypeEx).UniqueID : oForm.Select()
            Case "1288", "1289", "1290", "1291"
                ' On a form with a business object, moving to another record only fails with a
                ' status bar error here, while the client loads that record from the company
                ' database.
                If oForm IsNot Nothing AndAlso oForm.BusinessObject.Type <> "" Then Return Failed("moving to another record")
        End Select
        e = New SAPbouiCOM.MenuEvent With {.MenuUID = menuUID, .InnerEvent = bInner}
        RaiseEvent MenuEvent(e, bBubble)
        Return True
    End Function

    Private Function Failed(ByVal what As String) As Boolean
        SetStatusBarMessage(NoDatabase(what).Message, BoMessageTime.bmt_Short, True)
        Return False
    End Function

    'the item a user acts on: it must be shown, and enabled (cell editable) when he changes a value or presses it
    Private Function UserTarget(ByVal formUID As String, ByVal itemUID As String, ByVal row As Integer, ByVal colUID As String, ByVal bChange As Boolean) As Item
        Dim oItem As Item = Forms.Item(formUID).Items.Item(itemUID)
        If Not oItem.Shown Then Throw New InvalidOperationException("Item " & itemUID & " is not shown.")
        Dim bPress As Boolean = colUID = "" AndAlso Array.IndexOf(Item.Pressable, oItem.Type) >= 0
        If (bChange Or bPress) AndAlso Not oItem.Enabled Then Throw New InvalidOperationException("Item " & itemUID & " is not enabled.")
        If bChange AndAlso colUID <> "" AndAlso Not oItem.CellEditable(row, colUID) Then Throw New InvalidOperationException("Cell " & colUID & "/" & row & " of " & itemUID & " is not editable.")
        Return oItem
    End Function

    Friend Function Ev(ByVal oItem As Item, ByVal type As BoEventTypes, ByVal row As Integer, ByVal colUID As String) As SAPbouiCOM.ItemEvent
        Dim oForm As Form = oItem.Form
        Return New SAPbouiCOM.ItemEvent With {.FormUID = oForm.UniqueID, .FormTypeEx = oForm.TypeEx, .FormType = oForm.Type, .ItemUID = oItem.UniqueID, .Row = row, .ColUID = colUID, .EventType = type}
    End Function

    'raises the before-event; when every handler left BubbleEvent True, does the action and raises the after-event
    Friend Function Play(ByVal e As SAPbouiCOM.ItemEvent, Optional ByVal action As Func(Of Boolean) = Nothing) As Boolean
        If Not Fire(e, True) Then Return False
        If action IsNot Nothing AndAlso Not action() Then Return False
        If Forms.Contains(e.FormUID) Then Fire(e, False)
        Return True
    End Function

    Friend Function Fire(ByVal e As SAPbouiCOM.ItemEvent, ByVal bBefore As Boolean) As Boolean
        Dim p As SAPbouiCOM.ItemEvent = e.Copy(bBefore)
        Dim bBubble As Boolean = True
        RaiseEvent ItemEvent(p.FormUID, p, bBubble)
        Return bBubble
    End Function

    Friend Function FireData(ByVal oForm As Form, ByVal type As BoEventTypes, ByVal bBefore As Boolean) As Boolean
        Dim e As New BusinessObjectInfo With {.FormUID = oForm.UniqueID, .FormTypeEx = oForm.TypeEx, .Type = oForm.BusinessObject.Type, .EventType = type, .BeforeAction = bBefore, .ActionSuccess = Not bBefore}
        Dim bBubble As Boolean = True
        RaiseEvent FormDataEvent(e, bBubble)
        Return bBubble
    End Function

    Friend Sub Loaded(ByVal oForm As Form)
        oForm.Select()
        Dim e As SAPbouiCOM.ItemEvent = New SAPbouiCOM.ItemEvent With {.FormUID = oForm.UniqueID, .FormTypeEx = oForm.TypeEx, .FormType = oForm.Type, .ItemUID = "", .ColUID = "", .Row = -1, .EventType = BoEventTypes.et_FORM_LOAD}
        Fire(e, True)
        Fire(e, False)
    End Sub

    'a click: et_CLICK, then for what can be pressed et_ITEM_PRESSED around the press itself
    Friend Function Click(ByVal oItem As Item, ByVal row As Integer, ByVal colUID As String, ByVal bInner As Boolean) As Boolean
        Dim oForm As Form = oItem.Form
        oForm.Select()
        Dim e As SAPbouiCOM.ItemEvent = Ev(oItem, BoEventTypes.et_CLICK, row, colUID)
        e.InnerEvent = bInner
        If Not Play(e, Function() oItem.Focus(row, colUID)) Then Return False
        If Not Forms.Contains(oForm.UniqueID) OrElse Not oItem.Presses(row, colUID) Then Return True
        Dim bCloses As Boolean = oItem.UniqueID = "2" OrElse (oItem.UniqueID = "1" AndAlso oForm.Mode = BoFormMode.fm_OK_MODE)
        If oItem.Type <> BoFormItemTypes.it_BUTTON AndAlso oItem.Type <> BoFormItemTypes.it_BUTTON_COMBO Then bCloses = False
        e = Ev(oItem, BoEventTypes.et_ITEM_PRESSED, row, colUID)
        e.InnerEvent = bInner
        If Not Play(e, Function() Press(oItem, row, colUID)) Then Return False
        If bCloses AndAlso Forms.Contains(oForm.UniqueID) Then Return Close(oForm)
        Return True
    End Function

    'button "1" adds, updates or finds the form's business object: that needs the company database
    Private Function Press(ByVal oItem As Item, ByVal row As Integer, ByVal colUID As String) As Boolean
        Dim oForm As Form = oItem.Form
        If oItem.UniqueID <> "1" OrElse oForm.BusinessObject.Type = "" OrElse oItem.Type <> BoFormItemTypes.it_BUTTON Then Return oItem.Press(row, colUID)
        Select Case oForm.Mode
            Case BoFormMode.fm_FIND_MODE
                ' Button 1 on a form with a business object never reaches a database in this stub:
                ' find mode throws, and add or update mode raise only the before data event and
                ' then fail with a status bar error, while the client finds, adds or updates the
                ' record and raises the after event as well.
                Throw NoDatabase("finding a record of " & oForm.BusinessObject.Type)
            Case BoFormMode.fm_ADD_MODE
                If Not FireData(oForm, BoEventTypes.et_FORM_DATA_ADD, True) Then Return False
                Return Failed("adding " & oForm.BusinessObject.Type)
            Case BoFormMode.fm_UPDATE_MODE
                If Not FireData(oForm, BoEventTypes.et_FORM_DATA_UPDATE, True) Then Return False
                Return Failed("updating " & oForm.BusinessObject.Type)
        End Select
        Return True
    End Function

    Friend Function Close(ByVal oForm As Form) As Boolean
        If oForm.Closing Then Return True
        oForm.Closing = True
        Try
            Dim e As SAPbouiCOM.ItemEvent = New SAPbouiCOM.ItemEvent With {.FormUID = oForm.UniqueID, .FormTypeEx = oForm.TypeEx, .FormType = oForm.Type, .ItemUID = "", .ColUID = "", .Row = -1, .EventType = BoEventTypes.et_FORM_CLOSE}
            If Not Play(e) Then Return False
            e.EventType = BoEventTypes.et_FORM_UNLOAD
            Play(e)
            Forms.Remove(oForm)
            Return True
        Finally
            oForm.Closing = False
        End Try
    End Function
End Class

Public Class Forms
    Private ReadOnly oList As New List(Of Form)
    Private oActive As Form

    Default Public ReadOnly Property Item(ByVal index As Object) As Form
        Get
            If TypeOf index Is String Then
                For Each oForm As Form In oList
                    If oForm.UniqueID = CStr(index) Then Return oForm
                Next
                Throw New ArgumentException("Form - Invalid Form: " & CStr(index))
            End If
            Return oList(CInt(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return oList.Count
        End Get
    End Property

    Public ReadOnly Property ActiveForm As Form
        Get
            Return oActive
        End Get
    End Property

    Friend Function Contains(ByVal uid As String) As Boolean
        Return oList.Exists(Function(f) f.UniqueID = uid)
    End Function

    Friend Sub Add(ByVal oForm As Form)
        If Contains(oForm.UniqueID) Then Throw New ArgumentException("Form - Already exists: " & oForm.UniqueID)
        oList.Add(oForm)
    End Sub

    Friend Sub Remove(ByVal oForm As Form)
        oList.Remove(oForm)
        If oActive Is oForm Then oActive = If(oList.Count > 0, oList(oList.Count - 1), Nothing)
    End Sub

    Friend Sub Activate(ByVal oForm As Form)
        oActive = oForm
    End Sub
End Class

Public Class StatusBar
    Private ReadOnly oApp As Application

    Friend Sub New(ByVal app As Application)
        oApp = app
    End Sub

    Public Sub SetText(ByVal text As String, Optional ByVal seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        oApp.SetStatusBarMessage(text, seconds, type = BoStatusBarMessageType.smt_Error)
    End Sub
End Class

Public Class MenuCreationParams
    Public Property Type As BoMenuType
    Public Property UniqueID As String = ""
    Public Property [String] As String = ""
    Public Property Enabled As Boolean = True
    Public Property Checked As Boolean
    Public Property Position As Integer = -1
End Class

Public Class MenuItem
    Private ReadOnly oApp As Application
    Friend Parent As Menus
    Public ReadOnly Property UID As String
    Public ReadOnly Property Type As BoMenuType
    Public Property [String] As String
    Public Property Enabled As Boolean
    Public Property Checked As Boolean
    Public ReadOnly Property SubMenus As Menus

    Friend Sub New(ByVal app As Application, ByVal p As MenuCreationParams)
        oApp = app
        UID = p.UniqueID : Type = p.Type : [String] = p.String : Enabled = p.Enabled : Checked = p.Checked
        SubMenus = New Menus(app)
    End Sub

    Public Sub Activate()
        oApp.ActivateMenuItem(UID)
    End Sub
End Class

'one level of the menu tree; Item, Exists and RemoveEx find a menu by its uid anywhere in the client
Public Class Menus
    Private ReadOnly oApp As Application
    Friend ReadOnly List As New List(Of MenuItem)

    Friend Sub New(ByVal app As Application)
        oApp = app
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As MenuItem
        Get
            If Not TypeOf index Is String Then Return List(CInt(index))
            If Not Exists(CStr(index)) Then Throw New ArgumentException("Menu - Not found: " & CStr(index))
            Return oApp.AllMenus(CStr(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Exists(ByVal uid As String) As Boolean
        Return oApp.AllMenus.ContainsKey(uid)
    End Function

    Public Function AddEx(ByVal params As MenuCreationParams) As MenuItem
        If Exists(params.UniqueID) Then Throw New ArgumentException("Menu - Already exists: " & params.UniqueID)
        Dim oMenu As New MenuItem(oApp, params) With {.Parent = Me}
        List.Insert(If(params.Position < 0 OrElse params.Position > List.Count, List.Count, params.Position), oMenu)
        oApp.AllMenus(oMenu.UID) = oMenu
        Return oMenu
    End Function

    Public Sub RemoveEx(ByVal uid As String)
        Dim oMenu As MenuItem = Item(uid)
        For Each oSub As MenuItem In oMenu.SubMenus.List.ToArray()
            oMenu.SubMenus.RemoveEx(oSub.UID)
        Next
        oMenu.Parent.List.Remove(oMenu)
        oApp.AllMenus.Remove(uid)
    End Sub
End Class

'---- event arguments ----
Public Class IItemEvent
    Public Property FormUID As String
    Public Property FormTypeEx As String
    Public Property FormType As Integer
    Public Property ItemUID As String
    Public Property ColUID As String
    Public Property Row As Integer
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean
    Public Property ItemChanged As Boolean
    Public Property InnerEvent As Boolean
    Public Property CharPressed As Integer

    Public ReadOnly Property Before_Action As Boolean
        Get
            Return BeforeAction
        End Get
    End Property
End Class

Public Class IChooseFromListEvent
    Inherits IItemEvent
    Public Property ChooseFromListUID As String = ""
    'the rows the user chose: given with the after-event only
    Public Property SelectedObjects As DataTable
    Friend Chosen As DataTable
End Class

Public Class ItemEvent
    Inherits IChooseFromListEvent

    Friend Function Copy(ByVal bBefore As Boolean) As ItemEvent
        Dim p As ItemEvent = CType(MemberwiseClone(), ItemEvent)
        p.BeforeAction = bBefore
        p.ActionSuccess = Not bBefore
        p.SelectedObjects = If(bBefore, Nothing, Chosen)
        Return p
    End Function
End Class

Public Class IMenuEvent
    Public Property MenuUID As String
    Public Property BeforeAction As Boolean
    Public Property InnerEvent As Boolean
End Class

Public Class MenuEvent
    Inherits IMenuEvent
End Class

Public Class BusinessObjectInfo
    Public Property FormUID As String
    Public Property FormTypeEx As String
    Public Property Type As String
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean
End Class

Public Class LayoutKeyInfo
    Public Property FormUID As String
    Public Property BeforeAction As Boolean
    Public Property LayoutKey As String = ""
End Class

Public Class ContextMenuInfo
    Public Property FormUID As String
    Public Property ItemUID As String
    Public Property ColUID As String
    Public Property Row As Integer
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean
End Class

'declared by the add-on, not used further
Public Class EventFilters
End Class

''' <summary>
''' This class and EventFilters have no members in this stub, unlike the UI API classes, which list
''' the event types and forms an add-on receives events for.
''' </summary>
Public Class EventFilter
End Class
