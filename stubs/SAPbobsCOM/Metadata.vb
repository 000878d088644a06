' Stand-in for the ERP's DI API COM library: the metadata objects the add-on's setup (PublicClass.DBPubFun,
' called by CreateDB) adds: user tables, user fields, user-defined objects, query categories, user queries,
' formatted searches and alerts. They are kept in the company like every business object (Base.vb); keys:
' UserTablesMD TableName (without @), UserFieldsMD (TableName, Name), UserObjectsMD Code; the others are
' numbered, and GetNewObjectCode gives the number (the id that UserQueries.QueryCategory and QueryID take).

Public Class UserTablesMD
    Inherits BusinessObject
    Public Property TableName As String
    Public Property TableDescription As String
    Public Property TableType As BoUTBTableType

    Friend Overrides Function NaturalKey() As String
        Return Trim(TableName)
    End Function

    Friend Overrides Function Check() As String
        If Trim(TableName) = "" Then Return "TableName is missing"
        If Trim(TableName).StartsWith("@") Then Return "TableName is given without @"
        If Trim(TableDescription) = "" Then Return "TableDescription is missing"
        Return Nothing
    End Function
End Class

Public Class UserFieldsMD
    Inherits BusinessObject
    Public Property TableName As String
    Public Property Name As String
    Public Property Description As String
    Public Property Type As BoFieldTypes
    Public Property SubType As BoFldSubTypes
    Public Property EditSize As Integer
    Public Property DefaultValue As String
    Public Property Mandatory As BoYesNoEnum
    Public Property LinkedTable As String
    Public ReadOnly Property ValidValues As New ValidValuesMD

    Friend Overrides Function NaturalKey() As String
        Return Trim(TableName) & vbTab & Trim(Name)
    End Function

    Friend Overrides Function Check() As String
        ' Only the presence of TableName is checked, so a field for a table that does not exist
        ' passes in this stub, whereas the DI API refuses to add a user field to a table it does
        ' not know.
        If Trim(TableName) = "" Then Return "TableName is missing"
        If Trim(Name) = "" Then Return "Name is missing"
        If Trim(Description) = "" Then Return "Description is missing"
        If Type = BoFieldTypes.db_Alpha AndAlso (EditSize < 1 OrElse EditSize > 254) Then Return "EditSize of a text field must be 1 to 254"
        Dim values = ValidValues.Filled().Cast(Of ValidValuesMD).Select(Function(v) v.Value).ToList()
        If values.Contains("") Then Return "A valid value without Value"
        If DefaultValue <> "" AndAlso values.Count > 0 AndAlso Not values.Contains(DefaultValue) Then Return "DefaultValue " & DefaultValue & " is not one of the valid values"
        Return Nothing
    End Function
End Class

Public Class ValidValuesMD
    Inherits DILines
    Public Property Value As String
    Public Property Description As String
End Class

''' <summary>A user-defined object over a user table of the matching type (document or master data)</summary>
Public Class UserObjectsMD
    Inherits BusinessObject
    Public Property Code As String
    Public Property Name As String
    Public Property ObjectType As BoUDOObjType
    Public Property TableName As String
    Public ReadOnly Property ChildTables As New UserObjectMD_ChildTables
    Public Property CanFind As BoYesNoEnum
    Public Property CanDelete As BoYesNoEnum

    Friend Overrides Function NaturalKey() As String
        Return Trim(Code)
    End Function

    Friend Overrides Function Check() As String
        If Trim(Code) = "" Then Return "Code is missing"
        If Trim(Name) = "" Then Return "Name is missing"
        If Trim(TableName) = "" Then Return "TableName is missing"
        Dim doc = ObjectType = BoUDOObjType.boud_Document
        Dim tableError = TableTypeError(TableName, If(doc, BoUTBTableType.bott_Document, BoUTBTableType.bott_MasterData))
        If tableError IsNot Nothing Then Return tableError
        For Each c As UserObjectMD_ChildTables In ChildTables.Filled()
            tableError = TableTypeError(c.TableName, If(doc, BoUTBTableType.bott_DocumentLines, BoUTBTableType.bott_MasterDataLines))
            If tableError IsNot Nothing Then Return tableError
        Next
        Return Nothing
    End Function

    Private Function TableTypeError(name As String, type As BoUTBTableType) As String
        Dim t As DIObject = Nothing
        If Not Company.Store(BoObjectTypes.oUserTables.ToString()).TryGetValue(Trim(name), t) Then Return "The user table " & name & " does not exist"
        If DirectCast(t, UserTablesMD).TableType <> type Then Return "The user table " & name & " is no " & type.ToString() & " table"
        Return Nothing
    End Function
End Class

Public Class UserObjectMD_ChildTables
    Inherits DILines
    Public Property TableName As String
End Class

Public Class QueryCategories
    Inherits BusinessObject
    Public Property Name As String
    Public Property Permissions As String

    Friend Overrides Function Check() As String
        Return If(Trim(Name) = "", "Name is missing", Nothing)
    End Function
End Class

''' <summary>A saved query in a category (a QueryCategories number; 0 or less: none)</summary>
Public Class UserQueries
    Inherits BusinessObject
    Public Property Query As String
    Public Property QueryCategory As Integer
    Public Property QueryDescription As String

    Friend Overrides Function Check() As String
        If Trim(Query) = "" Then Return "Query is missing"
        If Trim(QueryDescription) = "" Then Return "QueryDescription is missing"
        If QueryCategory > 0 AndAlso Not Company.Store(BoObjectTypes.oQueryCategories.ToString()).ContainsKey(CStr(QueryCategory)) Then Return "The query category " & QueryCategory & " does not exist"
        Return Nothing
    End Function
End Class

''' <summary>A saved query bound to a form's item (and column); one per form, item and column</summary>
Public Class FormattedSearches
    Inherits BusinessObject
    Public Property FormID As String
    Public Property ItemID As String
    Public Property ColumnID As String
    Public Property Action As BoFormattedSearchActionEnum
    Public Property QueryID As Integer
    Public Property Refresh As BoYesNoEnum

    Friend Overrides Function Check() As String
        If Trim(FormID) = "" Then Return "FormID is missing"
        If Trim(ItemID) = "" Then Return "ItemID is missing"
        If QueryID <> 0 AndAlso Not Company.Store(BoObjectTypes.oUserQueries.ToString()).ContainsKey(CStr(QueryID)) Then Return "The query " & QueryID & " does not exist"
        If Store().Where(Function(p) p.Key <> Key).Select(Function(p) DirectCast(p.Value, FormattedSearches)).Any(Function(s) s.FormID = FormID AndAlso s.ItemID = ItemID AndAlso s.ColumnID = ColumnID) Then Return "A formatted search exists already for " & FormID & "/" & ItemID & "/" & ColumnID
        Return Nothing
    End Function
End Class

''' <summary>An alert that runs a saved query every FrequencyInterval hours or days</summary>
Public Class AlertManagement
    Inherits BusinessObject
    Public Property Name As String
    Public Property Active As BoYesNoEnum
    Public Property FrequencyInterval As Integer
    Public Property FrequencyType As AlertManagementFrequencyType
    Public Property QueryID As Integer

    Friend Overrides Function Check() As String
        If Trim(Name) = "" Then Return "Name is missing"
        If Not Company.Store(BoObjectTypes.oUserQueries.ToString()).ContainsKey(CStr(QueryID)) Then Return "The query " & QueryID & " does not exist"
        If FrequencyInterval <= 0 Then Return "FrequencyInterval must be greater than zero"
        Return Nothing
    End Function
End Class
