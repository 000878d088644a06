' Stand-in for the ERP's DI API COM library: the company connection, transactions, the record set and the
' batch number service. There is no company database here: what business objects add is kept in memory, one
' store per company database (Server + CompanyDB), shared by every Company connected to it. SQL cannot run:
' Recordset.DoQuery says so.

''' <summary>Declared by the add-on (an unused local), nothing calls it</summary>
Public Interface IApplication
End Interface

Friend Class CompanyData
    Friend Stores As New Dictionary(Of String, Dictionary(Of String, DIObject))(StringComparer.OrdinalIgnoreCase)
    Friend Numbers As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>A snapshot: stored objects are never changed in place, so copying the maps is enough</summary>
    Friend Function Clone() As CompanyData
        Dim c As New CompanyData
        For Each p In Stores
            c.Stores(p.Key) = New Dictionary(Of String, DIObject)(p.Value, StringComparer.OrdinalIgnoreCase)
        Next
        For Each p In Numbers
            c.Numbers(p.Key) = p.Value
        Next
        Return c
    End Function
End Class

Public Class Company
    Private Shared ReadOnly Databases As New Dictionary(Of String, CompanyData)(StringComparer.OrdinalIgnoreCase)
    Private Data As CompanyData
    Private Saved As CompanyData            ' the state at StartTransaction
    Private LastCode As Integer
    Private LastMessage As String = ""
    Friend NewObjectCode As String = ""

    Public Property Server As String = ""
    Public Property CompanyDB As String = ""
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property DbServerType As BoDataServerTypes
    Public Property DbUserName As String = ""
    Public Property DbPassword As String = ""
    Public Property language As BoSuppLangs
    Public Property LicenseServer As String = ""
    Public ReadOnly Property Connected As Boolean

    ''' <summary>0 when the server, company database, user and password are given; else an error code (GetLastError)</summary>
    Public Function Connect() As Integer
        ' The stub only checks that these four values are non-blank and contacts no server, unlike
        ' the DI API's Connect, which logs on to the database server and fails when it cannot.
        Dim missing = {"Server", "CompanyDB", "UserName", "Password"}.Zip({Server, CompanyDB, UserName, Password}, Function(n, v) If(String.IsNullOrWhiteSpace(v), n, Nothing)).Where(Function(n) n IsNot Nothing).ToArray()
        If missing.Length > 0 Then Return Fail(-50, "Cannot connect, missing: " & String.Join(", ", missing))
        SyncLock Databases
            Dim k = Server.Trim() & "|" & CompanyDB.Trim()
            If Not Databases.TryGetValue(k, Data) Then
                Data = New CompanyData
                Databases(k) = Data
            End If
        End SyncLock
        _Connected = True
        Return Ok()
    End Function

    ''' <summary>Ends the connection; an open transaction is rolled back</summary>
    Public Sub Disconnect()
        If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack)
        _Connected = False
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return Saved IsNot Nothing
        End Get
    End Property

    Public Sub StartTransaction()
        If Not Connected Then Throw New InvalidOperationException("StartTransaction: not connected to a company")
        If InTransaction Then Throw New InvalidOperationException("StartTransaction: a transaction is already open")
        Saved = Data.Clone()
    End Sub

    ''' <summary>wf_Commit keeps what was done since StartTransaction, wf_RollBack drops it</summary>
    Public Sub EndTransaction(EndType As BoWfTransOpt)
        If Not InTransaction Then Throw New InvalidOperationException("EndTransaction: no transaction is open")
        If EndType = BoWfTransOpt.wf_RollBack Then
            Data.Stores = Saved.Stores
            Data.Numbers = Saved.Numbers
        End If
        Saved = Nothing
    End Sub

    Public Function GetBusinessObject(ObjectType As BoObjectTypes) As Object
        If Not Connected Then Throw New InvalidOperationException("GetBusinessObject: not connected to a company")
        Dim o As BusinessObject
        Select Case ObjectType
            Case BoObjectTypes.BoRecordset : Return New Recordset
            Case BoObjectTypes.oOrders, BoObjectTypes.oDeliveryNotes, BoObjectTypes.oInvoices, BoObjectTypes.oPurchaseOrders,
                 BoObjectTypes.oPurchaseDeliveryNotes, BoObjectTypes.oPurchaseInvoices, BoObjectTypes.oPurchaseReturns,
                 BoObjectTypes.oPurchaseRequest, BoObjectTypes.oInventoryGenEntry, BoObjectTypes.oInventoryGenExit
                o = New Documents
            Case BoObjectTypes.oStockTransfer : o = New StockTransfer
            Case BoObjectTypes.oProductionOrders : o = New ProductionOrders
            Case BoObjectTypes.oProductTrees : o = New ProductTrees
            Case BoObjectTypes.oItems : o = New Items
            Case BoObjectTypes.oJournalEntries : o = New JournalEntries
            Case BoObjectTypes.oMaterialRevaluation : o = New MaterialRevaluation
            Case BoObjectTypes.oSpecialPrices : o = New SpecialPrices
            Case BoObjectTypes.oUserPermissionTree : o = New UserPermissionTree
            Case BoObjectTypes.oUserTables : o = New UserTablesMD
            Case BoObjectTypes.oUserFields : o = New UserFieldsMD
            Case BoObjectTypes.oUserObjectsMD : o = New UserObjectsMD
            Case BoObjectTypes.oQueryCategories : o = New QueryCategories
            Case BoObjectTypes.oUserQueries : o = New UserQueries
            Case BoObjectTypes.oFormattedSearches : o = New FormattedSearches
            Case BoObjectTypes.oAlertManagement : o = New AlertManagement
            ' Object types not listed here throw, while the library returns business objects for
            ' many more types.
            Case Else : Throw New NotSupportedException("GetBusinessObject: " & ObjectType.ToString())
        End Select
        o.Company = Me
        o.Kind = ObjectType.ToString()
        Return o
    End Function

    ''' <summary>The key of the last object added through this connection (a document's entry number, an item's code...)</summary>
    Public Sub GetNewObjectCode(ByRef Key As String)
        Key = NewObjectCode
    End Sub

    ''' <summary>The code and message of the last failed call; 0 and "" after one that worked</summary>
    Public Sub GetLastError(ByRef ErrCode As Integer, ByRef ErrMsg As String)
        ErrCode = LastCode
        ErrMsg = LastMessage
    End Sub

    Public Function GetCompanyService() As CompanyService
        If Not Connected Then Throw New InvalidOperationException("GetCompanyService: not connected to a company")
        Return New CompanyService(Me)
    End Function

    Friend Function Fail(code As Integer, message As String) As Integer
        LastCode = code
        LastMessage = message
        Return code
    End Function

    Friend Function Ok() As Integer
        Return Fail(0, "")
    End Function

    Friend Function Store(kind As String) As Dictionary(Of String, DIObject)
        Dim s As Dictionary(Of String, DIObject) = Nothing
        If Not Data.Stores.TryGetValue(kind, s) Then
            s = New Dictionary(Of String, DIObject)(StringComparer.OrdinalIgnoreCase)
            Data.Stores(kind) = s
        End If
        Return s
    End Function

    Friend Function NextNumber(kind As String) As Integer
        Dim n As Integer
        Data.Numbers.TryGetValue(kind, n)
        Data.Numbers(kind) = n + 1
        Return n + 1
    End Function
End Class

Public Class CompanyService
    Private ReadOnly Company As Company

    Friend Sub New(company As Company)
        Me.Company = company
    End Sub

    Public Function GetBusinessService(ServiceType As ServiceTypes) As Object
        ' Only the batch number service is provided here; the library's GetBusinessService offers
        ' many other services.
        If ServiceType <> ServiceTypes.BatchNumberDetailsService Then Throw New NotSupportedException("GetBusinessService: " & ServiceType.ToString())
        Return New BatchNumberDetailsService(Company)
    End Function
End Class

''' <summary>Batches come into being when a goods receipt or a purchase delivery note with batch numbers is added;
''' their key (DocEntry) is numbered as they come</summary>
Public Class BatchNumberDetailsService
    Friend Const Kind = "BatchNumberDetail"
    Private ReadOnly Company As Company

    Friend Sub New(company As Company)
        Me.Company = company
    End Sub

    Public Function GetDataInterface(Type As BatchNumberDetailsServiceDataInterfaces) As Object
        If Type <> BatchNumberDetailsServiceDataInterfaces.bndsBatchNumberDetailParams Then Throw New NotSupportedException("GetDataInterface: " & Type.ToString())
        Return New BatchNumberDetailParams
    End Function

    Public Function [Get](Params As BatchNumberDetailParams) As BatchNumberDetail
        Dim o As DIObject = Nothing
        If Not Company.Connected Then Throw New InvalidOperationException("BatchNumberDetailsService: not connected to a company")
        If Not Company.Store(Kind).TryGetValue(CStr(Params.DocEntry), o) Then Throw New InvalidOperationException("No matching batch number: DocEntry " & Params.DocEntry)
        Return DirectCast(o.Copy(), BatchNumberDetail)
    End Function

    Public Sub Update(Detail As BatchNumberDetail)
        If Not Company.Connected Then Throw New InvalidOperationException("BatchNumberDetailsService: not connected to a company")
        If Not Company.Store(Kind).ContainsKey(CStr(Detail.DocEntry)) Then Throw New InvalidOperationException("No matching batch number: DocEntry " & Detail.DocEntry)
        Dim bad = Detail.FixDates()
        If bad IsNot Nothing Then Throw New ArgumentException(bad)
        Company.Store(Kind)(CStr(Detail.DocEntry)) = Detail.Copy()
    End Sub

    ''' <summary>Registers the batch of an incoming line unless the item has it already</summary>
    Friend Shared Sub Receive(company As Company, itemCode As String, batch As String, expiryDate As Object)
        Dim s = company.Store(Kind)
        If s.Values.Cast(Of BatchNumberDetail).Any(Function(b) String.Equals(b.ItemCode, itemCode, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(b.Batch, batch, StringComparison.OrdinalIgnoreCase)) Then Return
        Dim n = company.NextNumber(Kind)
        s(CStr(n)) = New BatchNumberDetail With {.DocEntry = n, .ItemCode = itemCode, .Batch = batch, .ExpirationDate = expiryDate}
    End Sub
End Class

Public Class BatchNumberDetailParams
    Public Property DocEntry As Integer
End Class

Public Class BatchNumberDetail
    Inherits DIObject
    Friend DocEntry As Integer
    Friend ItemCode As String
    Friend Batch As String
    Public Property ExpirationDate As Object
End Class

''' <summary>Queries need the client's SQL Server company database: DoQuery fails plainly; the set stays empty</summary>
Public Class Recordset
    Private ReadOnly NoRow As New Dictionary(Of String, Object)

    Public Sub DoQuery(QueryStr As String)
        ' This always throws, whereas the library runs the SQL against the company database and
        ' fills the record set.
        Throw New NotSupportedException("Recordset.DoQuery needs the client's SQL Server company database, which is not here")
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(NoRow)
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            ' These values are fixed at 0 rows with EoF and BoF True, so any loop over the rows
            ' ends at once; in the library they follow the rows the query returned.
            Return 0
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property BoF As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' MoveFirst and MoveNext do nothing here, unlike the library, which moves the current row.
    ''' </summary>
    Public Sub MoveFirst()
    End Sub

    Public Sub MoveNext()
    End Sub
End Class
