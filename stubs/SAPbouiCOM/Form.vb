' Stand-in for the ERP client's UI API (the COM library SAPbouiCOM): forms, their items and data sources,
' held in memory, and the client's batch XML (LoadBatchActions) that builds them.
Imports System.Collections.Generic
Imports System.Xml

Public Class Form
    Friend ReadOnly App As Application
    Private iMode As BoFormMode = BoFormMode.fm_OK_MODE
    Friend MenuEnabled As New Dictionary(Of String, Boolean)
    Friend ActiveItem As String = ""
    Friend Closing As Boolean

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property TypeEx As String
    Public Property Title As String = ""
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Visible As Boolean
    Public Property PaneLevel As Integer
    Public Property AutoManaged As Boolean
    Public Property SupportedModes As Integer = BoAutoFormMode.afm_All
    Public Property DefButton As String = ""
    Public Property ReportType As String = ""
    Public ReadOnly Property Items As SAPbouiCOM.Items
    Public ReadOnly Property DataSources As SAPbouiCOM.DataSources = New SAPbouiCOM.DataSources
    Public ReadOnly Property Settings As FormSettings = New FormSettings
    Public ReadOnly Property BusinessObject As SAPbouiCOM.BusinessObject = New SAPbouiCOM.BusinessObject
    Public ReadOnly Property ChooseFromLists As ChooseFromListCollection = New ChooseFromListCollection

    Friend Sub New(ByVal app As Application, ByVal uid As String, ByVal formType As String)
        Me.App = app
        UniqueID = uid
        TypeEx = formType
        Items = New SAPbouiCOM.Items(Me)
    End Sub

    'the form type as a number (the client's own forms); 0 for the add-on's forms, whose type is a class name
    Public ReadOnly Property Type As Integer
        Get
            Dim i As Integer
            Integer.TryParse(TypeEx, i)
            Return i
        End Get
    End Property

    'the user-defined fields side form, shown by menu 6913 ("" while it is not shown)
    Friend UDFForm As String = ""
    Public ReadOnly Property UDFFormUID As String
        Get
            Return If(App.Forms.Contains(UDFForm), UDFForm, "")
        End Get
    End Property

    'going to add or find mode empties the form's data
    Public Property Mode As BoFormMode
        Get
            Return iMode
        End Get
        Set(ByVal value As BoFormMode)
            If value <> iMode AndAlso (value = BoFormMode.fm_ADD_MODE OrElse value = BoFormMode.fm_FIND_MODE) Then ClearData()
            iMode = value
        End Set
    End Property

    Friend Sub SetMode(ByVal value As BoFormMode)
        iMode = value
    End Sub

    Private Sub ClearData()
        For Each oDS As DBDataSource In DataSources.DBDataSources.List
            oDS.Clear()
            oDS.InsertRecord(0)
        Next
        For Each oItem As Item In Items.List
            If oItem.Type = BoFormItemTypes.it_MATRIX Then oItem.Specific.LoadFromDataSource()
        Next
    End Sub

    Friend Function Supports(ByVal mode As BoFormMode) As Boolean
        Dim iFlag As Integer = {BoAutoFormMode.afm_Find, BoAutoFormMode.afm_Ok, BoAutoFormMode.afm_Update, BoAutoFormMode.afm_Add, BoAutoFormMode.afm_View}(mode)
        Return (SupportedModes And iFlag) <> 0
    End Function

    ''' <summary>
    ''' Freeze has an empty body in this stub, so nothing changes. In the client, Freeze(True) stops
    ''' the form from redrawing until Freeze(False) is called.
    ''' </summary>
    Public Sub Freeze(ByVal freeze As Boolean)
    End Sub

    ''' <summary>
    ''' Refresh does nothing in this stub. In the client it redraws the form.
    ''' </summary>
    Public Sub Refresh()
    End Sub

    ''' <summary>
    ''' Update does nothing in this stub. In the client it applies pending changes to the form's
    ''' display.
    ''' </summary>
    Public Sub Update()
    End Sub

    Public Sub [Select]()
        App.Forms.Activate(Me)
    End Sub

    Public Sub Close()
        App.Close(Me)
    End Sub

    Public Sub EnableMenu(ByVal menuUID As String, ByVal enable As Boolean)
        MenuEnabled(menuUID) = enable
    End Sub

    'the form as batch XML (an "update" action that LoadBatchActions accepts back)
    Public Function GetAsXML() As String
        ' The XML built here holds only the form's uid, type, title, mode and pane, plus each
        ' item's uid, type, visible flag and enabled flag. The client's GetAsXML describes the
        ' whole form, including data sources and each item's specific settings.
        Dim oDoc As New XmlDocument
        oDoc.LoadXml("<Application><forms><action type=""update""><form><items><action type=""update""/></items></form></action></forms></Application>")
        Dim oForm As XmlElement = oDoc.SelectSingleNode("//form")
        oForm.SetAttribute("uid", UniqueID) : oForm.SetAttribute("FormType", TypeEx) : oForm.SetAttribute("title", Title)
        oForm.SetAttribute("mode", CInt(Mode)) : oForm.SetAttribute("pane", PaneLevel)
        For Each oItem As Item In Items.List
            Dim x As XmlElement = oForm.SelectSingleNode("items/action").AppendChild(oDoc.CreateElement("item"))
            x.SetAttribute("uid", oItem.UniqueID) : x.SetAttribute("type", CInt(oItem.Type))
            x.SetAttribute("visible", If(oItem.Visible, "1", "0")) : x.SetAttribute("enabled", If(oItem.Enabled, "1", "0"))
        Next
        Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & oDoc.OuterXml
    End Function
End Class

Public Class FormSettings
    Public Property MatrixUID As String = ""
    Public Property Enabled As Boolean = True
End Class

Public Class BusinessObject
    Public Property Type As String = ""
End Class

Public Class Items
    Private ReadOnly oForm As Form
    Friend ReadOnly List As New List(Of Item)

    Friend Sub New(ByVal form As Form)
        oForm = form
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As Item
        Get
            If Not TypeOf index Is String Then Return List(CInt(index))
            Dim oItem As Item = Find(CStr(index))
            If oItem Is Nothing Then Throw New ArgumentException("Item - The item does not exist: " & CStr(index))
            Return oItem
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Add(ByVal uid As String, ByVal type As BoFormItemTypes) As Item
        If Find(uid) IsNot Nothing Then Throw New ArgumentException("Item - Already exists: " & uid)
        Dim oItem As New Item(oForm, uid, type)
        List.Add(oItem)
        Return oItem
    End Function

    Friend Function Find(ByVal uid As String) As Item
        Return List.Find(Function(i) i.UniqueID = uid)
    End Function
End Class

Public Class Item
    Friend Shared ReadOnly Pressable As BoFormItemTypes() = {BoFormItemTypes.it_BUTTON, BoFormItemTypes.it_BUTTON_COMBO, BoFormItemTypes.it_FOLDER, BoFormItemTypes.it_CHECK_BOX, BoFormItemTypes.it_OPTION_BUTTON}
    Friend ReadOnly Form As Form
    Private oSpecific As Object
    Friend Store As New Store
    Friend Caption As String = ""
    Friend ValOn As String = "Y"
    Friend ValOff As String = "N"
    Friend Selected As Boolean
    Friend Group As String
    Friend ValidValues As New ValidValues
    Friend CflUID As String = ""
    Friend LinkedObject As String = ""
    Friend Picture As String = ""
    Friend Table As String = ""
    Friend [Alias] As String = ""

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Visible As Boolean = True
    Public Property Enabled As Boolean = True
    Public Property FromPane As Integer
    Public Property ToPane As Integer
    Public Property LinkTo As String = ""
    Public Property Description As String = ""
    Public Property AffectsFormMode As Boolean = True

    Friend Sub New(ByVal form As Form, ByVal uid As String, ByVal type As BoFormItemTypes)
        Me.Form = form
        UniqueID = uid
        Me.Type = type
        Group = uid
    End Sub

    'the item's own object: EditText, ComboBox, Matrix, Grid, ... by its type
    Public ReadOnly Property Specific As Object
        Get
            If oSpecific Is Nothing Then
                Select Case Type
                    Case BoFormItemTypes.it_BUTTON : oSpecific = New Button(Me)
                    Case BoFormItemTypes.it_BUTTON_COMBO : oSpecific = New ButtonCombo(Me)
                    Case BoFormItemTypes.it_STATIC : oSpecific = New StaticText(Me)
                    Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT : oSpecific = New EditText(Me, Nothing)
                    Case BoFormItemTypes.it_COMBO_BOX : oSpecific = New ComboBox(Me, Nothing, ValidValues)
                    Case BoFormItemTypes.it_CHECK_BOX : oSpecific = New CheckBox(Me, Nothing, Nothing)
                    Case BoFormItemTypes.it_OPTION_BUTTON : oSpecific = New OptionBtn(Me)
                    Case BoFormItemTypes.it_FOLDER : oSpecific = New Folder(Me)
                    Case BoFormItemTypes.it_LINKED_BUTTON : oSpecific = New LinkedButton(Me)
                    Case BoFormItemTypes.it_PICTURE : oSpecific = New PictureBox(Me)
                    Case BoFormItemTypes.it_MATRIX : oSpecific = New Matrix(Me)
                    Case BoFormItemTypes.it_GRID : oSpecific = New Grid(Me)
                End Select
            End If
            Return oSpecific
        End Get
    End Property

    ''' <summary>
    ''' The click type is ignored in this stub, so every call acts as a regular click. In the
    ''' client, the click type chooses between a single click and a double click.
    ''' </summary>
    Public Sub Click(Optional ByVal clickType As BoCellClickType = BoCellClickType.ct_Regular)
        Form.App.Click(Me, -1, "", True)
    End Sub

    ''' <summary>
    ''' This stub keeps nothing here, so items stay editable in every form mode. In the client, this
    ''' call sets which form modes an item is editable in.
    ''' </summary>
    Public Sub SetAutoManagedAttribute(ByVal attribute As BoAutoManagedAttr, ByVal modes As Integer, ByVal behaviour As BoModeVisualBehavior)
    End Sub

    'binds the item's value to a field of a DB data source, or (table "") to a user data source
    Friend Sub Bind(ByVal sTable As String, ByVal sAlias As String)
        Table = sTable : [Alias] = sAlias
        Store = SAPbouiCOM.Store.Bound(Form, sTable, sAlias)
    End Sub

    Friend ReadOnly Property Shown As Boolean
        Get
            Return Visible AndAlso ((FromPane = 0 AndAlso ToPane = 0) OrElse (Form.PaneLevel >= FromPane AndAlso Form.PaneLevel <= ToPane))
        End Get
    End Property

    Friend Sub Changed()
        If AffectsFormMode AndAlso Form.Mode = BoFormMode.fm_OK_MODE Then Form.Mode = BoFormMode.fm_UPDATE_MODE
    End Sub

    Friend Function StoreAt(ByVal row As Integer, ByVal colUID As String) As Store
        If colUID = "" Then Return Store
        If Type = BoFormItemTypes.it_GRID Then Return CType(Specific, Grid).CellStore(row, colUID)
        Return CType(Specific, IMatrix).CellStore(row, colUID)
    End Function

    Friend Function ComboAt(ByVal row As Integer, ByVal colUID As String) As ComboBox
        If colUID = "" Then Return Specific
        Return CType(Specific, IMatrix).Columns.Item(colUID).Cells.Item(row).Specific
    End Function

    Friend Function CflAt(ByVal colUID As String) As String
        If colUID = "" OrElse Type <> BoFormItemTypes.it_MATRIX Then Return CflUID
        Return CType(Specific, IMatrix).Columns.Item(colUID).CflUID
    End Function

    Friend Function CellEditable(ByVal row As Integer, ByVal colUID As String) As Boolean
        If Type = BoFormItemTypes.it_GRID Then
            Dim oGrid As Grid = Specific
            Return oGrid.Columns.Item(colUID).Editable AndAlso oGrid.CommonSetting.Editable(row, oGrid.DataTable.Columns.IndexOf(colUID))
        End If
        Dim oMatrix As IMatrix = Specific
        Return oMatrix.Columns.Item(colUID).Editable AndAlso oMatrix.CommonSetting.Editable(row, oMatrix.Columns.List.IndexOf(oMatrix.Columns.Item(colUID)))
    End Function

    'a click sets the focus; on a matrix or grid row header it selects the row
    Friend Function Focus(ByVal row As Integer, ByVal colUID As String) As Boolean
        Form.ActiveItem = UniqueID
        If Type = BoFormItemTypes.it_MATRIX AndAlso row > 0 Then
            Dim oMatrix As IMatrix = Specific
            If colUID = "" OrElse colUID = "#" Then oMatrix.SelectRow(row, True, False) Else oMatrix.SetCellFocus(row, oMatrix.Columns.List.IndexOf(oMatrix.Columns.Item(colUID)))
        ElseIf Type = BoFormItemTypes.it_GRID AndAlso row >= 0 AndAlso colUID = "" Then
            Dim oGrid As Grid = Specific
            oGrid.Rows.SelectedRows.Clear()
            oGrid.Rows.SelectedRows.Add(row)
        End If
        Return True
    End Function

    Friend Function Presses(ByVal row As Integer, ByVal colUID As String) As Boolean
        If colUID = "" Then Return Array.IndexOf(Pressable, Type) >= 0
        If Type = BoFormItemTypes.it_GRID Then Return row >= 0 AndAlso CType(Specific, Grid).Columns.Item(colUID).Type = BoGridColumnType.gct_CheckBox
        Return row > 0 AndAlso CType(Specific, IMatrix).Columns.Item(colUID).Type = BoFormItemTypes.it_CHECK_BOX
    End Function

    'a press toggles a check box, selects an option button or folder
    Friend Function Press(ByVal row As Integer, ByVal colUID As String) As Boolean
        If colUID <> "" Then
            Dim oStore As Store = StoreAt(row, colUID)
            If Type = BoFormItemTypes.it_GRID Then
                oStore.Value = If(oStore.Value = "Y", "N", "Y")
            Else
                Dim oCol As Column = CType(Specific, IMatrix).Columns.Item(colUID)
                oStore.Value = If(oStore.Value = oCol.ValOn, oCol.ValOff, oCol.ValOn)
            End If
            Changed()
        ElseIf Type = BoFormItemTypes.it_CHECK_BOX Then
            Store.Value = If(Store.Value = ValOn, ValOff, ValOn)
            Changed()
        ElseIf Type = BoFormItemTypes.it_OPTION_BUTTON OrElse Type = BoFormItemTypes.it_FOLDER Then
            SelectInGroup()
        End If
        Return True
    End Function

    Friend Sub SelectInGroup()
        For Each oItem As Item In Form.Items.List
            If oItem.Group = Group Then oItem.Selected = oItem Is Me
        Next
        If Type = BoFormItemTypes.it_OPTION_BUTTON AndAlso (Table <> "" OrElse [Alias] <> "") Then Store.Value = ValOn
    End Sub

    Friend Sub GroupWith(ByVal uid As String)
        Dim sOld As String = Group
        For Each oItem As Item In Form.Items.List
            If oItem.Group = sOld Then oItem.Group = Form.Items.Item(uid).Group
        Next
    End Sub
End Class

'where an item or cell keeps its value: its own, a DB data source field at the Offset, a user data source, a cell
Friend Class Store
    Private ReadOnly oGet As Func(Of String)
    Private ReadOnly oSet As Action(Of String)
    Private sValue As String = ""

    Friend Sub New()
        oGet = Function() sValue
        oSet = Sub(v) sValue = v
    End Sub

    Friend Sub New(ByVal getter As Func(Of String), ByVal setter As Action(Of String))
        oGet = getter : oSet = setter
    End Sub

    Friend Property Value As String
        Get
            Return oGet()
        End Get
        Set(ByVal v As String)
            oSet(If(v, ""))
        End Set
    End Property

    Friend Shared Function Bound(ByVal oForm As Form, ByVal sTable As String, ByVal sAlias As String) As Store
        If sTable = "" Then
            Dim oUDS As UserDataSource = oForm.DataSources.UserDataSources.GetOrAdd(sAlias)
            Return New Store(Function() oUDS.Value, Sub(v) oUDS.Value = v)
        End If
        Dim oDS As DBDataSource = oForm.DataSources.DBDataSources.GetOrAdd(sTable)
        oDS.Field(sAlias)
        Return New Store(Function() If(oDS.Offset < oDS.Size, oDS.GetValue(sAlias, oDS.Offset), ""),
                         Sub(v)
                             If oDS.Size = 0 Then oDS.InsertRecord(0)
                             oDS.SetValue(sAlias, Math.Min(oDS.Offset, oDS.Size - 1), v)
                         End Sub)
    End Function
End Class

Public Class DataBind
    Private ReadOnly oSetBound As Action(Of String, String)

    Friend Sub New(ByVal setBound As Action(Of String, String))
        oSetBound = setBound
    End Sub

    Public Sub SetBound(ByVal bound As Boolean, ByVal tableName As String, ByVal [alias] As String)
        ' In this stub, unbinding throws. In the client, SetBound(False, ...) unbinds the item
        ' from its data source.
        If Not bound Then Throw New NotSupportedException("DataBind.SetBound(False, ...) is not kept here")
        oSetBound(tableName, [alias])
    End Sub
End Class

'---- data sources ----
Public Class DataSources
    Public ReadOnly Property DBDataSources As SAPbouiCOM.DBDataSources = New SAPbouiCOM.DBDataSources
    Public ReadOnly Property UserDataSources As SAPbouiCOM.UserDataSources = New SAPbouiCOM.UserDataSources
    Public ReadOnly Property DataTables As SAPbouiCOM.DataTables = New SAPbouiCOM.DataTables
End Class

Public Class DBDataSources
    Friend ReadOnly List As New List(Of DBDataSource)

    Default Public ReadOnly Property Item(ByVal index As Object) As DBDataSource
        Get
            If Not TypeOf index Is String Then Return List(CInt(index))
            Dim oDS As DBDataSource = List.Find(Function(d) d.TableName = CStr(index))
            If oDS Is Nothing Then Throw New ArgumentException("DBDataSource - Not found: " & CStr(index))
            Return oDS
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Add(ByVal tableName As String) As DBDataSource
        Return GetOrAdd(tableName)
    End Function

    Friend Function GetOrAdd(ByVal tableName As String) As DBDataSource
        Dim oDS As DBDataSource = List.Find(Function(d) d.TableName = tableName)
        If oDS Is Nothing Then
            oDS = New DBDataSource(tableName)
            List.Add(oDS)
        End If
        Return oDS
    End Function
End Class

'records of a table's fields (as text); fields are made on first use
Public Class DBDataSource
    Private ReadOnly oFields As New List(Of String)
    Private ReadOnly oRows As New List(Of Dictionary(Of String, String))
    Public ReadOnly Property TableName As String
    Public Property Offset As Integer

    Friend Sub New(ByVal table As String)
        TableName = table
        InsertRecord(0)
    End Sub

    Public ReadOnly Property Size As Integer
        Get
            Return oRows.Count
        End Get
    End Property

    Friend Function Field(ByVal index As Object) As String
        If Not TypeOf index Is String Then Return oFields(CInt(index))
        If Not oFields.Contains(CStr(index)) Then oFields.Add(CStr(index))
        Return CStr(index)
    End Function

    Public Function GetValue(ByVal index As Object, ByVal recordNumber As Integer) As String
        Dim sValue As String = ""
        Record(recordNumber).TryGetValue(Field(index), sValue)
        Return sValue
    End Function

    Public Sub SetValue(ByVal index As Object, ByVal recordNumber As Integer, ByVal newVal As String)
        Record(recordNumber)(Field(index)) = If(newVal, "")
    End Sub

    Private Function Record(ByVal i As Integer) As Dictionary(Of String, String)
        If i < 0 OrElse i >= oRows.Count Then Throw New ArgumentOutOfRangeException("recordNumber", "DBDataSource " & TableName & " - Invalid row " & i)
        Return oRows(i)
    End Function

    Public Sub InsertRecord(ByVal recordNumber As Integer)
        oRows.Insert(Math.Max(0, Math.Min(recordNumber, oRows.Count)), New Dictionary(Of String, String))
    End Sub

    Public Sub RemoveRecord(ByVal recordNumber As Integer)
        Record(recordNumber)
        oRows.RemoveAt(recordNumber)
    End Sub

    Public Sub Clear()
        oRows.Clear()
        Offset = 0
    End Sub

    Public Sub Query(Optional ByVal conditions As Conditions = Nothing)
        ' Query always throws in this stub, so no records are ever read. In the client, Query
        ' fills the data source with the table's records that match the conditions.
        Throw Application.NoDatabase("reading table " & TableName)
    End Sub
End Class

Public Class UserDataSources
    Private ReadOnly oList As New List(Of UserDataSource)

    Default Public ReadOnly Property Item(ByVal index As Object) As UserDataSource
        Get
            If Not TypeOf index Is String Then Return oList(CInt(index))
            Dim oUDS As UserDataSource = oList.Find(Function(u) u.UID = CStr(index))
            If oUDS Is Nothing Then Throw New ArgumentException("UserDataSource - Not found: " & CStr(index))
            Return oUDS
        End Get
    End Property

    Public Function Add(ByVal uid As String, ByVal dataType As BoDataType, Optional ByVal length As Integer = 0) As UserDataSource
        If oList.Exists(Function(u) u.UID = uid) Then Throw New ArgumentException("UserDataSource - Already exists: " & uid)
        Return GetOrAdd(uid, dataType)
    End Function

    Friend Function GetOrAdd(ByVal uid As String, Optional ByVal dataType As BoDataType = BoDataType.dt_SHORT_TEXT) As UserDataSource
        Dim oUDS As UserDataSource = oList.Find(Function(u) u.UID = uid)
        If oUDS Is Nothing Then
            oUDS = New UserDataSource With {.UID = uid, .Numeric = dataType < 8}
            oList.Add(oUDS)
        End If
        Return oUDS
    End Function
End Class

Public Class UserDataSource
    Public Property UID As String
    Friend Numeric As Boolean 'types 0-7 are numbers: blank reads as 0
    Private sValue As String = ""
    Public Property Value As String
        Get
            Return If(Numeric AndAlso sValue = "", "0", sValue)
        End Get
        Set(ByVal value As String)
            sValue = value
        End Set
    End Property
End Class

'---- choose from lists ----
Public Class ChooseFromListCollection
    Friend ReadOnly List As New List(Of ChooseFromList)

    Default Public ReadOnly Property Item(ByVal index As Object) As ChooseFromList
        Get
            If Not TypeOf index Is String Then Return List(CInt(index))
            Dim oCFL As ChooseFromList = List.Find(Function(c) c.UniqueID = CStr(index))
            If oCFL Is Nothing Then Throw New ArgumentException("ChooseFromList - Not found: " & CStr(index))
            Return oCFL
        End Get
    End Property
End Class

Public Class ChooseFromList
    Private oConditions As New Conditions
    Public Property UniqueID As String
    Public Property ObjectType As String
    Public Property MultiSelection As Boolean

    Public Function GetConditions() As Conditions
        Dim oCopy As New Conditions
        oCopy.List.AddRange(oConditions.List)
        Return oCopy
    End Function

    Public Sub SetConditions(ByVal conditions As Conditions)
        oConditions = If(conditions, New Conditions)
    End Sub
End Class

Public Class Conditions
    Friend ReadOnly List As New List(Of Condition)

    Public Function Add() As Condition
        Dim oCon As New Condition
        List.Add(oCon)
        Return oCon
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Condition
        Get
            Return List(index)
        End Get
    End Property
End Class

Public Class Condition
    Public Property [Alias] As String = ""
    Public Property CondVal As String = ""
    Public Property Operation As BoConditionOperation
    Public Property Relationship As BoConditionRelationship
End Class

'---- the client's batch XML ----
Friend Module BatchXml
    Friend Function A(ByVal n As XmlNode, ByVal name As String, Optional ByVal def As String = Nothing) As String
        If n IsNot Nothing AndAlso n.Attributes IsNot Nothing Then
            For Each x As XmlAttribute In n.Attributes
                If String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase) Then Return x.Value
            Next
        End If
        Return def
    End Function

    Private Function I(ByVal n As XmlNode, ByVal name As String, ByVal def As Integer) As Integer
        Dim v As Integer
        Return If(Integer.TryParse(A(n, name), v), v, def)
    End Function

    Private Function B(ByVal n As XmlNode, ByVal name As String, ByVal def As Boolean) As Boolean
        Dim s As String = A(n, name)
        Return If(s Is Nothing, def, s = "1" OrElse s.ToLower() = "true" OrElse s.ToLower() = "tyes")
    End Function

    Friend Sub Load(ByVal oApp As Application, ByVal xml As String)
        Dim s As String = xml.TrimStart()
        If s.StartsWith("<?xml") Then s = s.Substring(s.IndexOf("?>") + 2)
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(s)
        For Each oAction As XmlNode In oDoc.SelectNodes("/Application/forms/action")
            Dim bAdd As Boolean = A(oAction, "type", "add") = "add"
            For Each x As XmlNode In oAction.SelectNodes("form")
                Dim oForm As Form
                If bAdd Then
                    oForm = New Form(oApp, A(x, "uid"), A(x, "FormType", A(x, "uid")))
                    oForm.SetMode(CType(I(x, "mode", 1), BoFormMode))
                    oApp.Forms.Add(oForm)
                Else
                    oForm = oApp.Forms.Item(A(x, "uid"))
                    If A(x, "mode") IsNot Nothing Then oForm.Mode = CType(I(x, "mode", 1), BoFormMode)
                End If
                LoadForm(oForm, x)
                If bAdd Then oApp.Loaded(oForm)
            Next
        Next
    End Sub

    Private Sub LoadForm(ByVal f As Form, ByVal x As XmlNode)
        f.Title = A(x, "title", f.Title)
        f.Left = I(x, "left", f.Left) : f.Top = I(x, "top", f.Top) : f.Width = I(x, "width", f.Width) : f.Height = I(x, "height", f.Height)
        f.Visible = B(x, "visible", f.Visible)
        f.SupportedModes = I(x, "SupportedModes", f.SupportedModes)
        f.AutoManaged = B(x, "AutoManaged", f.AutoManaged)
        f.PaneLevel = I(x, "pane", f.PaneLevel)
        f.DefButton = A(x, "default_button", f.DefButton)
        f.BusinessObject.Type = A(x, "ObjectType", f.BusinessObject.Type)
        f.Settings.MatrixUID = A(x.SelectSingleNode("Settings"), "MatrixUID", f.Settings.MatrixUID)
        For Each d As XmlNode In x.SelectNodes("datasources/dbdatasources/action/datasource")
            f.DataSources.DBDataSources.GetOrAdd(A(d, "tablename"))
        Next
        For Each d As XmlNode In x.SelectNodes("datasources/userdatasources/action/datasource")
            f.DataSources.UserDataSources.GetOrAdd(A(d, "uid"), CType(I(d, "type", 9), BoDataType))
        Next
        For Each d As XmlNode In x.SelectNodes("datasources/DataTables/DataTable")
            Dim oDT As DataTable = f.DataSources.DataTables.GetOrAdd(A(d, "Uid"))
            For Each c As XmlNode In d.SelectNodes("Columns/Column")
                oDT.Columns.Add(A(c, "Uid"), CType(I(c, "Type", 1), BoFieldsType), I(c, "MaxLength", 0))
            Next
        Next
        For Each c As XmlNode In x.SelectNodes("ChooseFromListCollection/action/ChooseFromList")
            f.ChooseFromLists.List.Add(New ChooseFromList With {.UniqueID = A(c, "UniqueID"), .ObjectType = A(c, "ObjectType", ""), .MultiSelection = B(c, "MultiSelection", False)})
        Next
        For Each oAction As XmlNode In x.SelectNodes("items/action")
            For Each n As XmlNode In oAction.SelectNodes("item")
                Dim oItem As Item = f.Items.Find(A(n, "uid"))
                If oItem Is Nothing OrElse A(oAction, "type", "add") = "add" Then oItem = f.Items.Add(A(n, "uid"), CType(I(n, "type", 16), BoFormItemTypes))
                LoadItem(oItem, n)
            Next
        Next
    End Sub

    Private Sub LoadItem(ByVal it As Item, ByVal x As XmlNode)
        it.Left = I(x, "left", it.Left) : it.Top = I(x, "top", it.Top) : it.Width = I(x, "width", it.Width) : it.Height = I(x, "height", it.Height)
        it.Visible = B(x, "visible", it.Visible) : it.Enabled = B(x, "enabled", it.Enabled)
        it.FromPane = I(x, "from_pane", it.FromPane) : it.ToPane = I(x, "to_pane", it.ToPane)
        it.LinkTo = A(x, "linkto", it.LinkTo) : it.Description = A(x, "description", it.Description)
        it.AffectsFormMode = B(x, "AffectsFormMode", it.AffectsFormMode)
        Dim s As XmlNode = x.SelectSingleNode("specific")
        If s Is Nothing Then Return
        it.Caption = A(s, "caption", it.Caption)
        it.ValOn = A(s, "val_on", it.ValOn) : it.ValOff = A(s, "val_off", it.ValOff)
        it.CflUID = A(s, "ChooseFromListUID", it.CflUID)
        it.LinkedObject = A(s, "linkedObject", A(s, "LinkedObjectType", it.LinkedObject))
        it.Picture = A(s, "picture", it.Picture)
        Dim d As XmlNode = s.SelectSingleNode("databind")
        If d IsNot Nothing AndAlso B(d, "databound", True) AndAlso A(d, "alias", "") <> "" Then it.Bind(A(d, "table", ""), A(d, "alias"))
        LoadValidValues(it.ValidValues, s)
        If it.Type = BoFormItemTypes.it_MATRIX Then
            Dim oMatrix As IMatrix = it.Specific
            oMatrix.SelectionMode = CType(I(s, "SelectionMode", oMatrix.SelectionMode), BoMatrixSelect)
            For Each c As XmlNode In s.SelectNodes("columns/action/column")
                Dim oCol As Column = oMatrix.Columns.Find(A(c, "uid"))
                If oCol Is Nothing Then oCol = oMatrix.Columns.Add(A(c, "uid"), CType(I(c, "type", 16), BoFormItemTypes))
                oCol.TitleObject.Caption = A(c, "title", oCol.TitleObject.Caption)
                oCol.Description = A(c, "description", oCol.Description)
                oCol.Editable = B(c, "editable", oCol.Editable) : oCol.Visible = B(c, "visible", oCol.Visible)
                oCol.Width = I(c, "width", oCol.Width) : oCol.RightJustified = B(c, "right_just", oCol.RightJustified)
                oCol.ValOn = A(c, "val_on", oCol.ValOn) : oCol.ValOff = A(c, "val_off", oCol.ValOff)
                oCol.CflUID = A(c, "ChooseFromListUID", oCol.CflUID)
                oCol.ExtendedObject.LinkedObjectType = A(c.SelectSingleNode("ExtendedObject"), "linkedObject", oCol.ExtendedObject.LinkedObjectType)
                d = c.SelectSingleNode("databind")
                If d IsNot Nothing AndAlso B(d, "databound", True) AndAlso A(d, "alias", "") <> "" Then oCol.Bind(A(d, "table", ""), A(d, "alias"))
                LoadValidValues(oCol.ValidValues, c)
            Next
        ElseIf it.Type = BoFormItemTypes.it_GRID Then
            Dim oGrid As Grid = it.Specific
            oGrid.SelectionMode = CType(I(s, "SelectionMode", oGrid.SelectionMode), BoMatrixSelect)
            oGrid.CollapseLevel = I(s, "CollapseLevel", oGrid.CollapseLevel)
            If A(s, "DataTable", "") <> "" Then oGrid.DataTable = it.Form.DataSources.DataTables.Item(A(s, "DataTable"))
        End If
    End Sub

    Private Sub LoadValidValues(ByVal oVV As ValidValues, ByVal x As XmlNode)
        For Each v As XmlNode In x.SelectNodes("ValidValues/action/ValidValue")
            If oVV.IndexOf(A(v, "value", "")) < 0 Then oVV.Add(A(v, "value", ""), A(v, "description", ""))
        Next
    End Sub
End Module
