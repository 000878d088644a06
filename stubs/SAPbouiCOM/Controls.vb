' Stand-in for the ERP client's UI API (the COM library SAPbouiCOM): the items' own objects (Item.Specific,
' Cell.Specific): edit texts, combo boxes, check boxes, buttons, matrices with their columns and cells, grids.
' They keep their values in memory: in the item, in the data source it is bound to, or in the matrix row.
Imports System.Collections.Generic

Public Class EditText
    Private ReadOnly oItem As Item
    Private ReadOnly oStore As Store

    Friend Sub New(ByVal item As Item, ByVal store As Store)
        oItem = item : oStore = store
    End Sub

    Private ReadOnly Property S As Store
        Get
            Return If(oStore, oItem.Store)
        End Get
    End Property

    Public Property Value As String
        Get
            Return S.Value
        End Get
        Set(ByVal v As String)
            S.Value = v
        End Set
    End Property

    Public Property [String] As String
        Get
            Return S.Value
        End Get
        Set(ByVal v As String)
            S.Value = v
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return oItem.Form.ActiveItem = oItem.UniqueID
        End Get
        Set(ByVal v As Boolean)
            If v Then oItem.Form.ActiveItem = oItem.UniqueID
        End Set
    End Property

    Public ReadOnly Property DataBind As DataBind
        Get
            Return New DataBind(AddressOf oItem.Bind)
        End Get
    End Property

    Public Property ChooseFromListUID As String
        Get
            Return oItem.CflUID
        End Get
        Set(ByVal v As String)
            oItem.CflUID = v
        End Set
    End Property
End Class

Public Class ValidValue
    Public ReadOnly Property Value As String
    Public ReadOnly Property Description As String

    Friend Sub New(ByVal v As String, ByVal d As String)
        Value = v : Description = d
    End Sub
End Class

Public Class ValidValues
    Private ReadOnly oList As New List(Of ValidValue)

    Default Public ReadOnly Property Item(ByVal index As Object) As ValidValue
        Get
            If TypeOf index Is String Then Return oList(IndexOf(CStr(index)))
            Return oList(CInt(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return oList.Count
        End Get
    End Property

    Public Function Add(ByVal value As String, ByVal description As String) As ValidValue
        If IndexOf(value) >= 0 Then Throw New ArgumentException("ValidValues - Value already exists: " & value)
        Dim v As New ValidValue(value, description)
        oList.Add(v)
        Return v
    End Function

    Public Sub Remove(ByVal index As Object, Optional ByVal searchKey As BoSearchKey = BoSearchKey.psk_Index)
        oList.RemoveAt(Find(index, searchKey))
    End Sub

    Friend Function IndexOf(ByVal value As String) As Integer
        Return oList.FindIndex(Function(v) v.Value = value)
    End Function

    Friend Function Find(ByVal index As Object, ByVal searchKey As BoSearchKey) As Integer
        Dim i As Integer
        Select Case searchKey
            Case BoSearchKey.psk_ByValue : i = IndexOf(CStr(index))
            Case BoSearchKey.psk_ByDescription : i = oList.FindIndex(Function(v) v.Description = CStr(index))
            Case Else : i = If(CInt(index) < oList.Count, CInt(index), -1)
        End Select
        If i < 0 Then Throw New ArgumentException("ValidValues - Not found: " & CStr(index))
        Return i
    End Function
End Class

Public Class ComboBox
    Private ReadOnly oItem As Item
    Private ReadOnly oStore As Store
    Public ReadOnly Property ValidValues As ValidValues
    Public Property ExpandType As BoExpandType

    Friend Sub New(ByVal item As Item, ByVal store As Store, ByVal vv As ValidValues)
        oItem = item : oStore = store : ValidValues = vv
    End Sub

    Private ReadOnly Property S As Store
        Get
            Return If(oStore, oItem.Store)
        End Get
    End Property

    Public ReadOnly Property Value As String
        Get
            Return S.Value
        End Get
    End Property

    'the valid value holding the combo's value (Nothing while it is empty and no valid value is empty)
    Public ReadOnly Property Selected As ValidValue
        Get
            Dim i As Integer = ValidValues.IndexOf(S.Value)
            If i >= 0 Then Return ValidValues.Item(i)
            Return If(S.Value = "", Nothing, New ValidValue(S.Value, ""))
        End Get
    End Property

    Public Sub [Select](ByVal index As Object, Optional ByVal searchKey As BoSearchKey = BoSearchKey.psk_Index)
        S.Value = ValidValues.Item(ValidValues.Find(index, searchKey)).Value
    End Sub

    Public Property Active As Boolean
        Get
            Return oItem.Form.ActiveItem = oItem.UniqueID
        End Get
        Set(ByVal v As Boolean)
            If v Then oItem.Form.ActiveItem = oItem.UniqueID
        End Set
    End Property

    Public ReadOnly Property DataBind As DataBind
        Get
            Return New DataBind(AddressOf oItem.Bind)
        End Get
    End Property
End Class

Public Class CheckBox
    Private ReadOnly oItem As Item
    Private ReadOnly oStore As Store
    Private ReadOnly oCol As Column

    Friend Sub New(ByVal item As Item, ByVal store As Store, ByVal col As Column)
        oItem = item : oStore = store : oCol = col
    End Sub

    'the layout's val_on / val_off, of the column for a cell
    Private Function OnOff(ByVal bOn As Boolean) As String
        If oCol Is Nothing Then Return If(bOn, oItem.ValOn, oItem.ValOff)
        Return If(bOn, oCol.ValOn, oCol.ValOff)
    End Function

    Public Property Checked As Boolean
        Get
            Return If(oStore, oItem.Store).Value = OnOff(True)
        End Get
        Set(ByVal v As Boolean)
            Dim oS As Store = If(oStore, oItem.Store)
            oS.Value = OnOff(v)
        End Set
    End Property

    Public Property Caption As String
        Get
            Return oItem.Caption
        End Get
        Set(ByVal v As String)
            oItem.Caption = v
        End Set
    End Property

    Public ReadOnly Property DataBind As DataBind
        Get
            Return New DataBind(AddressOf oItem.Bind)
        End Get
    End Property
End Class

Public Class OptionBtn : Inherits Folder
    Friend Sub New(ByVal item As Item)
        MyBase.New(item)
    End Sub
End Class

'folder and option button: one selected in a group
Public Class Folder
    Protected ReadOnly oItem As Item

    Friend Sub New(ByVal item As Item)
        oItem = item
    End Sub

    Public Property Selected As Boolean
        Get
            Return oItem.Selected
        End Get
        Set(ByVal v As Boolean)
            If v Then oItem.SelectInGroup() Else oItem.Selected = False
        End Set
    End Property

    Public Sub [Select]()
        oItem.SelectInGroup()
    End Sub

    Public Sub GroupWith(ByVal itemUID As String)
        oItem.GroupWith(itemUID)
    End Sub

    Public Property Caption As String
        Get
            Return oItem.Caption
        End Get
        Set(ByVal v As String)
            oItem.Caption = v
        End Set
    End Property

    Public ReadOnly Property DataBind As DataBind
        Get
            Return New DataBind(AddressOf oItem.Bind)
        End Get
    End Property
End Class

Public Class Button
    Public ReadOnly Property Item As Item

    Friend Sub New(ByVal item As Item)
        Me.Item = item
    End Sub

    Public Property Caption As String
        Get
            Return Item.Caption
        End Get
        Set(ByVal v As String)
            Item.Caption = v
        End Set
    End Property
End Class

Public Class ButtonCombo
    Private ReadOnly oItem As Item

    Friend Sub New(ByVal item As Item)
        oItem = item
    End Sub

    Public Property Caption As String
        Get
            Return oItem.Caption
        End Get
        Set(ByVal v As String)
            oItem.Caption = v
        End Set
    End Property

    Public ReadOnly Property ValidValues As ValidValues
        Get
            Return oItem.ValidValues
        End Get
    End Property
End Class

Public Class StaticText
    Private ReadOnly oItem As Item

    Friend Sub New(ByVal item As Item)
        oItem = item
    End Sub

    Public Property Caption As String
        Get
            Return oItem.Caption
        End Get
        Set(ByVal v As String)
            oItem.Caption = v
        End Set
    End Property
End Class

Public Class LinkedButton
    Private ReadOnly oItem As Item

    Friend Sub New(ByVal item As Item)
        oItem = item
    End Sub

    Public Property LinkedObjectType As String
        Get
            Return oItem.LinkedObject
        End Get
        Set(ByVal v As String)
            oItem.LinkedObject = v
        End Set
    End Property
End Class

Public Class PictureBox
    Private ReadOnly oItem As Item

    Friend Sub New(ByVal item As Item)
        oItem = item
    End Sub

    Public Property Picture As String
        Get
            Return oItem.Picture
        End Get
        Set(ByVal v As String)
            oItem.Picture = v
        End Set
    End Property
End Class

'---- matrix ----
Public Class IMatrix
    Private ReadOnly oRows As New List(Of Dictionary(Of String, String))
    Private ReadOnly oSel As New List(Of Integer)
    Private oFocus As CellPosition
    Public ReadOnly Property Item As Item
    Public ReadOnly Property Columns As Columns
    Public ReadOnly Property CommonSetting As CommonSetting = New CommonSetting
    Public Property SelectionMode As BoMatrixSelect

    Friend Sub New(ByVal item As Item)
        Me.Item = item
        Columns = New Columns(Me)
    End Sub

    Public ReadOnly Property RowCount As Integer
        Get
            Return oRows.Count
        End Get
    End Property

    Public ReadOnly Property VisualRowCount As Integer
        Get
            Return oRows.Count
        End Get
    End Property

    Private Function RowData(ByVal row As Integer) As Dictionary(Of String, String)
        If row < 1 OrElse row > oRows.Count Then Throw New ArgumentOutOfRangeException("row", "Matrix " & Item.UniqueID & " - Invalid row " & row)
        Return oRows(row - 1)
    End Function

    Friend Property Cell(ByVal row As Integer, ByVal colUID As String) As String
        Get
            Dim s As String = ""
            RowData(row).TryGetValue(colUID, s)
            Return s
        End Get
        Set(ByVal v As String)
            RowData(row)(colUID) = v
        End Set
    End Property

    Friend Function CellStore(ByVal row As Integer, ByVal colUID As String) As Store
        Dim sCol As String = Columns.Item(colUID).UniqueID
        Return New Store(Function() Cell(row, sCol), Sub(v) Cell(row, sCol) = v)
    End Function

    Public Sub AddRow(Optional ByVal rowCount As Integer = 1, Optional ByVal position As Integer = -1)
        For i As Integer = 1 To rowCount
            oRows.Insert(If(position < 0 OrElse position > oRows.Count, oRows.Count, position), New Dictionary(Of String, String))
        Next
    End Sub

    Public Sub DeleteRow(ByVal row As Integer)
        RowData(row)
        oRows.RemoveAt(row - 1)
        oSel.Remove(row)
        For i As Integer = 0 To oSel.Count - 1
            If oSel(i) > row Then oSel(i) -= 1
        Next
    End Sub

    Public Sub Clear()
        oRows.Clear()
        oSel.Clear()
    End Sub

    Public Sub ClearRowData(ByVal row As Integer)
        RowData(row).Clear()
    End Sub

    'the DB data source the matrix's columns are bound to
    Private Function Source() As DBDataSource
        Dim oCol As Column = Columns.List.Find(Function(c) c.Table <> "")
        Return If(oCol Is Nothing, Nothing, Item.Form.DataSources.DBDataSources.Item(oCol.Table))
    End Function

    Public Sub LoadFromDataSource()
        Dim oDS As DBDataSource = Source()
        If oDS Is Nothing Then Return
        Clear()
        For r As Integer = 0 To oDS.Size - 1
            Dim oRow As New Dictionary(Of String, String)
            For Each oCol As Column In Columns.List
                If oCol.Table = oDS.TableName Then oRow(oCol.UniqueID) = oDS.GetValue(oCol.Alias, r)
            Next
            oRows.Add(oRow)
        Next
    End Sub

    Public Sub FlushToDataSource()
        Dim oDS As DBDataSource = Source()
        If oDS Is Nothing Then Return
        While oDS.Size > oRows.Count
            oDS.RemoveRecord(oDS.Size - 1)
        End While
        While oDS.Size < oRows.Count
            oDS.InsertRecord(oDS.Size)
        End While
        For r As Integer = 1 To oRows.Count
            For Each oCol As Column In Columns.List
                If oCol.Table = oDS.TableName Then oDS.SetValue(oCol.Alias, r - 1, Cell(r, oCol.UniqueID))
            Next
        Next
    End Sub

    Public Sub SelectRow(ByVal row As Integer, ByVal [select] As Boolean, ByVal multiSelect As Boolean)
        RowData(row)
        If Not [select] Then
            oSel.Remove(row)
            Return
        End If
        If Not multiSelect Then oSel.Clear()
        If Not oSel.Contains(row) Then oSel.Add(row)
    End Sub

    Public Function IsRowSelected(ByVal row As Integer) As Boolean
        Return oSel.Contains(row)
    End Function

    'the selected row after the given one (in selection or row order), -1 when there is none
    Public Function GetNextSelectedRow(Optional ByVal startRow As Integer = 0, Optional ByVal order As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
        If order = BoOrderType.ot_SelectionOrder AndAlso (startRow <= 0 OrElse oSel.Contains(startRow)) Then
            Dim i As Integer = If(startRow <= 0, 0, oSel.IndexOf(startRow) + 1)
            Return If(i < oSel.Count, oSel(i), -1)
        End If
        Dim oAfter As List(Of Integer) = oSel.FindAll(Function(r) r > startRow)
        Return If(oAfter.Count = 0, -1, oAfter.Min())
    End Function

    Public Sub ClearSelections()
        oSel.Clear()
    End Sub

    Public Function GetCellFocus() As CellPosition
        Return oFocus
    End Function

    Public Sub SetCellFocus(ByVal row As Integer, ByVal columnIndex As Integer)
        oFocus = New CellPosition With {.rowIndex = row, .ColumnIndex = columnIndex}
    End Sub

    Public Sub SetCellWithoutValidation(ByVal row As Integer, ByVal colUID As Object, ByVal value As String)
        Cell(row, Columns.Item(colUID).UniqueID) = If(value, "")
    End Sub

    ''' <summary>
    ''' This stub leaves the body empty, so column widths never change; the client's
    ''' AutoResizeColumns fits the matrix's columns to their content.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub
End Class

Public Class Matrix
    Inherits IMatrix

    Friend Sub New(ByVal item As Item)
        MyBase.New(item)
    End Sub
End Class

Public Class CellPosition
    Public Property rowIndex As Integer
    Public Property ColumnIndex As Integer
End Class

Public Class Columns
    Private ReadOnly oMatrix As IMatrix
    Friend ReadOnly List As New List(Of Column)

    Friend Sub New(ByVal matrix As IMatrix)
        oMatrix = matrix
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As Column
        Get
            If Not TypeOf index Is String Then Return List(CInt(index))
            Dim oCol As Column = Find(CStr(index))
            If oCol Is Nothing Then Throw New ArgumentException("Column - Not found: " & CStr(index))
            Return oCol
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Add(ByVal uid As String, ByVal type As BoFormItemTypes) As Column
        Dim oCol As New Column(oMatrix, uid, type)
        List.Add(oCol)
        Return oCol
    End Function

    Friend Function Find(ByVal uid As String) As Column
        Return List.Find(Function(c) c.UniqueID = uid)
    End Function
End Class

Public Class Column
    Friend ReadOnly Matrix As IMatrix
    Friend Table As String = ""
    Friend [Alias] As String = ""
    Friend CflUID As String = ""
    Friend ValOn As String = "Y"
    Friend ValOff As String = "N"
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    Public Property Editable As Boolean = True
    Public Property Visible As Boolean = True
    Public Property Width As Integer
    Public Property Description As String = ""
    Public Property RightJustified As Boolean
    Public ReadOnly Property TitleObject As ColumnTitle = New ColumnTitle
    Public ReadOnly Property ColumnSetting As ColumnSetting = New ColumnSetting
    Public ReadOnly Property ExtendedObject As ExtendedObject = New ExtendedObject
    Public ReadOnly Property ValidValues As ValidValues = New ValidValues
    Public ReadOnly Property Cells As Cells

    Friend Sub New(ByVal matrix As IMatrix, ByVal uid As String, ByVal type As BoFormItemTypes)
        Me.Matrix = matrix
        UniqueID = uid
        Me.Type = type
        Cells = New Cells(Me)
    End Sub

    Public ReadOnly Property DataBind As DataBind
        Get
            Return New DataBind(AddressOf Bind)
        End Get
    End Property

    Friend Sub Bind(ByVal sTable As String, ByVal sAlias As String)
        Table = If(sTable, "") : [Alias] = If(sAlias, "")
        If Table <> "" Then Matrix.Item.Form.DataSources.DBDataSources.GetOrAdd(Table).Field([Alias])
    End Sub
End Class

Public Class ColumnTitle
    Public Property Caption As String = ""
    Public Property Sortable As Boolean
End Class

Public Class ColumnSetting
    Public Property SumType As BoColumnSumType
End Class

Public Class ExtendedObject
    Public Property LinkedObjectType As String = ""
End Class

Public Class RowHeaders
    Public ReadOnly Property TitleObject As ColumnTitle = New ColumnTitle
    Friend ReadOnly Texts As New Dictionary(Of Integer, String)

    'the text shown in the header of a grid row (row is 0-based)
    Public Sub SetText(ByVal row As Integer, ByVal text As String)
        Texts(row) = text
    End Sub
End Class

Public Class Cells
    Private ReadOnly oCol As Column

    Friend Sub New(ByVal col As Column)
        oCol = col
    End Sub

    Default Public ReadOnly Property Item(ByVal row As Integer) As Cell
        Get
            If row < 1 OrElse row > oCol.Matrix.RowCount Then Throw New ArgumentOutOfRangeException("row", "Matrix " & oCol.Matrix.Item.UniqueID & " - Invalid row " & row)
            Return New Cell(oCol, row)
        End Get
    End Property
End Class

Public Class Cell
    Private ReadOnly oCol As Column
    Private ReadOnly iRow As Integer

    Friend Sub New(ByVal col As Column, ByVal row As Integer)
        oCol = col : iRow = row
    End Sub

    'the cell as an EditText, ComboBox or CheckBox, by its column's type
    Public ReadOnly Property Specific As Object
        Get
            Dim oStore As Store = oCol.Matrix.CellStore(iRow, oCol.UniqueID)
            Select Case oCol.Type
                Case BoFormItemTypes.it_COMBO_BOX : Return New ComboBox(oCol.Matrix.Item, oStore, oCol.ValidValues)
                Case BoFormItemTypes.it_CHECK_BOX : Return New CheckBox(oCol.Matrix.Item, oStore, oCol)
                Case Else : Return New EditText(oCol.Matrix.Item, oStore)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This stub ignores both arguments and always plays a regular click on the cell. The client's
    ''' Cell.Click performs the click type it is given, such as a double click, together with the
    ''' given modifier keys.
    ''' </summary>
    Public Sub Click(Optional ByVal clickType As BoCellClickType = BoCellClickType.ct_Regular, Optional ByVal modifiers As Integer = 0)
        oCol.Matrix.Item.Form.App.Click(oCol.Matrix.Item, iRow, oCol.UniqueID, True)
    End Sub
End Class

'cell and row settings of a matrix or grid (colours, font styles, editable); columns by index
Public Class CommonSetting
    Private ReadOnly oSet As New Dictionary(Of String, Integer)

    Private Function GetSet(ByVal key As String, ByVal def As Integer) As Integer
        Dim i As Integer
        Return If(oSet.TryGetValue(key, i), i, def)
    End Function

    Public Sub SetCellBackColor(ByVal row As Integer, ByVal col As Integer, ByVal color As Integer)
        oSet("B" & row & "," & col) = color
    End Sub

    Public Function GetCellBackColor(ByVal row As Integer, ByVal col As Integer) As Integer
        Return GetSet("B" & row & "," & col, -1)
    End Function

    Public Sub SetCellFontColor(ByVal row As Integer, ByVal col As Integer, ByVal color As Integer)
        oSet("F" & row & "," & col) = color
    End Sub

    Public Sub SetRowFontColor(ByVal row As Integer, ByVal color As Integer)
        oSet("F" & row) = color
    End Sub

    Public Sub SetRowFontStyle(ByVal row As Integer, ByVal style As BoFontStyle)
        oSet("S" & row) = style
    End Sub

    Public Function GetCellFontStyle(ByVal row As Integer, ByVal col As Integer) As BoFontStyle
        Return GetSet("S" & row & "," & col, GetSet("S" & row, BoFontStyle.fs_Plain))
    End Function

    Public Sub SetCellEditable(ByVal row As Integer, ByVal col As Integer, ByVal editable As Boolean)
        oSet("E" & row & "," & col) = If(editable, 1, 0)
    End Sub

    Public Sub SetRowEditable(ByVal row As Integer, ByVal editable As Boolean)
        oSet("E" & row) = If(editable, 1, 0)
    End Sub

    Friend Function Editable(ByVal row As Integer, ByVal col As Integer) As Boolean
        Return GetSet("E" & row & "," & col, GetSet("E" & row, 1)) = 1
    End Function
End Class

'---- grid over a data table ----
Public Class Grid
    Private oTable As New DataTable("")
    Friend ReadOnly Views As New Dictionary(Of String, GridColumn)
    Public ReadOnly Property Item As Item
    Public ReadOnly Property Columns As GridColumns
    Public ReadOnly Property Rows As GridRows
    Public ReadOnly Property CommonSetting As CommonSetting = New CommonSetting
    Public ReadOnly Property RowHeaders As RowHeaders = New RowHeaders
    Public Property SelectionMode As BoMatrixSelect
    Public Property CollapseLevel As Integer
    Private oFocus As CellPosition

    Friend Sub New(ByVal item As Item)
        Me.Item = item
        Columns = New GridColumns(Me)
        Rows = New GridRows(Me)
    End Sub

    Public Property DataTable As DataTable
        Get
            Return oTable
        End Get
        Set(ByVal v As DataTable)
            oTable = v
            Views.Clear()
            Rows.SelectedRows.Clear()
        End Set
    End Property

    'ungrouped, a grid row is the data table's row; grouped rows (CollapseLevel) are not kept here
    Public Function GetDataTableRowIndex(ByVal rowIndex As Integer) As Integer
        If CollapseLevel <> 0 Then Throw New NotSupportedException("Grid " & Item.UniqueID & " - rows grouped by CollapseLevel " & CollapseLevel & " are not kept here")
        Return rowIndex
    End Function

    ''' <summary>
    ''' This stub leaves the body empty, so column widths never change; the client's
    ''' AutoResizeColumns fits the grid's columns to their content.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub

    Public Sub SetCellFocus(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
        oFocus = New CellPosition With {.rowIndex = rowIndex, .ColumnIndex = columnIndex}
    End Sub

    Friend Function CellStore(ByVal row As Integer, ByVal colUID As String) As Store
        Return New Store(Function() CStr(oTable.GetValue(colUID, row)), Sub(v) oTable.SetValue(colUID, row, v))
    End Function

    'the client's objects are interfaces: a grid passed where a form is expected compiles and fails when run
    Public Shared Narrowing Operator CType(ByVal grid As Grid) As Form
        Throw New InvalidCastException("A Grid is not a Form.")
    End Operator
End Class

Public Class GridColumns
    Private ReadOnly oGrid As Grid

    Friend Sub New(ByVal grid As Grid)
        oGrid = grid
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As GridColumn
        Get
            Dim sName As String = oGrid.DataTable.Columns.Item(index).Name
            If Not oGrid.Views.ContainsKey(sName) Then oGrid.Views(sName) = New EditTextColumn(oGrid, sName)
            Return oGrid.Views(sName)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return oGrid.DataTable.Columns.Count
        End Get
    End Property
End Class

Public Class GridColumn
    Public ReadOnly Property UniqueID As String
    Public Property Editable As Boolean = True
    Public Property Type As BoGridColumnType
    Public Property Visible As Boolean = True
    Public Property Width As Integer
    Public Property RightJustified As Boolean
    Public Property Description As String = ""
    Public Property LinkedObjectType As String = ""
    Public ReadOnly Property TitleObject As ColumnTitle = New ColumnTitle
    Public ReadOnly Property ColumnSetting As ColumnSetting = New ColumnSetting

    Private ReadOnly oGrid As Grid

    Friend Sub New(ByVal grid As Grid, ByVal uid As String)
        oGrid = grid
        UniqueID = uid
        TitleObject.Caption = uid
    End Sub

    Public Sub Click(ByVal rowIndex As Integer, Optional ByVal doubleClick As Boolean = False, Optional ByVal modifiers As Integer = 0)
        Dim oApp As Application = oGrid.Item.Form.App
        If doubleClick Then oApp.Play(oApp.Ev(oGrid.Item, BoEventTypes.et_DOUBLE_CLICK, rowIndex, UniqueID)) Else oApp.Click(oGrid.Item, rowIndex, UniqueID, True)
    End Sub
End Class

Public Class EditTextColumn
    Inherits GridColumn

    Friend Sub New(ByVal grid As Grid, ByVal uid As String)
        MyBase.New(grid, uid)
    End Sub
End Class

Public Class GridRows
    Private ReadOnly oGrid As Grid
    Public ReadOnly Property SelectedRows As SelectedRows = New SelectedRows

    Friend Sub New(ByVal grid As Grid)
        oGrid = grid
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return oGrid.DataTable.Rows.Count
        End Get
    End Property
End Class

Public Class SelectedRows
    Private ReadOnly oList As New List(Of Integer)

    Public Sub Add(ByVal rowIndex As Integer)
        If Not oList.Contains(rowIndex) Then oList.Add(rowIndex)
    End Sub

    Public Sub Remove(ByVal rowIndex As Integer)
        oList.Remove(rowIndex)
    End Sub

    Public Sub Clear()
        oList.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return oList.Count
        End Get
    End Property

    'the index-th selected row, counted in selection or row order
    Public Function Item(ByVal index As Integer, Optional ByVal order As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
        If order = BoOrderType.ot_RowOrder Then Return oList.OrderBy(Function(r) r).ElementAt(index)
        Return oList(index)
    End Function
End Class

'---- data tables ----
Public Class DataTables
    Private ReadOnly oList As New List(Of DataTable)

    'a method, not a property: the code calls it on its own to test that a table exists
    Public Function Item(ByVal index As Object) As DataTable
        If Not TypeOf index Is String Then Return oList(CInt(index))
        Dim oDT As DataTable = oList.Find(Function(d) d.UniqueID = CStr(index))
        If oDT Is Nothing Then Throw New ArgumentException("DataTable - Not found: " & CStr(index))
        Return oDT
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return oList.Count
        End Get
    End Property

    Public Function Add(ByVal uid As String) As DataTable
        If oList.Exists(Function(d) d.UniqueID = uid) Then Throw New ArgumentException("DataTable - Already exists: " & uid)
        Return GetOrAdd(uid)
    End Function

    Friend Function GetOrAdd(ByVal uid As String) As DataTable
        Dim oDT As DataTable = oList.Find(Function(d) d.UniqueID = uid)
        If oDT Is Nothing Then
            oDT = New DataTable(uid)
            oList.Add(oDT)
        End If
        Return oDT
    End Function
End Class

'a table of values; also made by the code that plays the client (the rows chosen in a choose from list)
Public Class DataTable
    Friend ReadOnly Data As New List(Of List(Of Object))
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Columns As DataColumns
    Public ReadOnly Property Rows As DataRows

    Public Sub New(Optional ByVal uid As String = "")
        UniqueID = uid
        Columns = New DataColumns(Me)
        Rows = New DataRows(Me)
    End Sub

    Private Function Row(ByVal rowIndex As Integer) As List(Of Object)
        If rowIndex < 0 OrElse rowIndex >= Data.Count Then Throw New ArgumentOutOfRangeException("rowIndex", "DataTable " & UniqueID & " - Invalid row " & rowIndex)
        Return Data(rowIndex)
    End Function

    Public Function GetValue(ByVal column As Object, ByVal rowIndex As Integer) As Object
        Return Row(rowIndex)(Columns.IndexOf(column))
    End Function

    Public Sub SetValue(ByVal column As Object, ByVal rowIndex As Integer, ByVal value As Object)
        Row(rowIndex)(Columns.IndexOf(column)) = value
    End Sub

    'removes the columns and the rows
    Public Sub Clear()
        Columns.List.Clear()
        Data.Clear()
    End Sub

    'the client's objects are interfaces: a data table passed where a DB data source is expected compiles and fails when run
    Public Shared Narrowing Operator CType(ByVal table As DataTable) As DBDataSource
        Throw New InvalidCastException("A DataTable is not a DBDataSource.")
    End Operator

    ''' <summary>
    ''' This stub never runs the query: it always throws, and the table keeps its columns and rows.
    ''' The client's ExecuteQuery runs the SQL query against the company database and fills the
    ''' table with the result's columns and rows.
    ''' </summary>
    Public Sub ExecuteQuery(ByVal query As String)
        Throw Application.NoDatabase("the query of data table " & UniqueID)
    End Sub
End Class

Public Class DataColumns
    Private ReadOnly oTable As DataTable
    Friend ReadOnly List As New List(Of DataColumn)

    Friend Sub New(ByVal table As DataTable)
        oTable = table
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Object) As DataColumn
        Get
            Return List(IndexOf(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' This stub ignores maxLength, so a string column takes values of any length. In the client,
    ''' maxLength sets the column's maximum length.
    ''' </summary>
    Public Function Add(ByVal uid As String, ByVal type As BoFieldsType, Optional ByVal maxLength As Integer = 0) As DataColumn
        If List.Exists(Function(c) c.Name = uid) Then Throw New ArgumentException("DataTable - Column already exists: " & uid)
        Dim oCol As New DataColumn(oTable, uid, type)
        List.Add(oCol)
        For Each oRow As List(Of Object) In oTable.Data
            oRow.Add(oCol.Empty)
        Next
        Return oCol
    End Function

    Friend Function IndexOf(ByVal index As Object) As Integer
        Dim i As Integer = If(TypeOf index Is String, List.FindIndex(Function(c) c.Name = CStr(index)), CInt(index))
        If i < 0 OrElse i >= List.Count Then Throw New ArgumentException("DataTable - Column not found: " & CStr(index))
        Return i
    End Function
End Class

Public Class DataColumn
    Private ReadOnly oTable As DataTable
    Public ReadOnly Property Name As String
    Public ReadOnly Property Type As BoFieldsType
    Public ReadOnly Property Cells As DataCells

    Friend Sub New(ByVal table As DataTable, ByVal uid As String, ByVal type As BoFieldsType)
        oTable = table : Name = uid : Me.Type = type
        Cells = New DataCells(table, Me)
    End Sub

    Friend ReadOnly Property Empty As Object
        Get
            Return If(Type = BoFieldsType.ft_Integer OrElse Type = BoFieldsType.ft_Float, CObj(0), "")
        End Get
    End Property
End Class

Public Class DataCells
    Private ReadOnly oTable As DataTable
    Private ReadOnly oCol As DataColumn

    Friend Sub New(ByVal table As DataTable, ByVal col As DataColumn)
        oTable = table : oCol = col
    End Sub

    Default Public ReadOnly Property Item(ByVal rowIndex As Integer) As DataCell
        Get
            Return New DataCell(oTable, oCol.Name, rowIndex)
        End Get
    End Property
End Class

Public Class DataCell
    Private ReadOnly oTable As DataTable
    Private ReadOnly sCol As String
    Private ReadOnly iRow As Integer

    Friend Sub New(ByVal table As DataTable, ByVal col As String, ByVal row As Integer)
        oTable = table : sCol = col : iRow = row
    End Sub

    Public Property Value As Object
        Get
            Return oTable.GetValue(sCol, iRow)
        End Get
        Set(ByVal v As Object)
            oTable.SetValue(sCol, iRow, v)
        End Set
    End Property
End Class

Public Class DataRows
    Private ReadOnly oTable As DataTable

    Friend Sub New(ByVal table As DataTable)
        oTable = table
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return oTable.Data.Count
        End Get
    End Property

    Public Sub Add(Optional ByVal count As Integer = 1)
        For i As Integer = 1 To count
            oTable.Data.Add(oTable.Columns.List.Select(Function(c) c.Empty).ToList())
        Next
    End Sub

    Public Sub Remove(ByVal rowIndex As Integer)
        oTable.Data.RemoveAt(rowIndex)
    End Sub
End Class
