' Stand-in for the ERP's DI API COM library: the business objects the add-on fills and adds (marketing and
' inventory documents, stock transfers, production orders, bills of materials, items, journal entries,
' material revaluations, special prices, user permissions). Each holds what the code sets; Add keeps a copy in
' the company (Base.vb) after the checks below, which refuse what the company would not take.

''' <summary>Orders, deliveries, invoices, purchase documents, returns, goods receipts and issues</summary>
Public Class Documents
    Inherits BusinessObject
    Public Property BPL_IDAssignedToInvoice As Integer
    Public Property CardCode As String
    Public Property Comments As String
    Public Property DocCurrency As String
    Public Property DocDate As Object
    Public Property DocDueDate As Object
    Public Property DocRate As Double
    Public Property DocType As BoDocumentTypes
    Public Property GroupNumber As Integer
    Public Property NumAtCard As String
    Public Property PaymentGroupCode As Integer
    Public Property RequriedDate As Object
    Public Property TaxDate As Object
    Public ReadOnly Property Lines As New Document_Lines
    Public ReadOnly Property UserFields As New UserFields

    ''' <summary>Goods receipts/issues and purchase requests have no business partner</summary>
    Private ReadOnly Property NeedsCardCode As Boolean
        Get
            Return Not {"oInventoryGenEntry", "oInventoryGenExit", "oPurchaseRequest"}.Contains(Kind)
        End Get
    End Property

    Friend Overrides Function Check() As String
        ' Codes are only checked for emptiness here: a CardCode or a line ItemCode that names no
        ' record passes in this stub, whereas the DI API refuses a document whose business partner
        ' or item does not exist.
        If NeedsCardCode AndAlso Trim(CardCode) = "" Then Return "CardCode is missing"
        Dim ls = Lines.Filled()
        If ls.Count = 0 Then Return "The document has no lines"
        For i = 0 To ls.Count - 1
            Dim l = DirectCast(ls(i), Document_Lines)
            If DocType = BoDocumentTypes.dDocument_Service Then
                If Trim(l.ItemDescription) = "" Then Return "Line " & i & ": ItemDescription is missing"
            ElseIf Trim(l.ItemCode) = "" Then
                Return "Line " & i & ": ItemCode is missing"
            ElseIf l.Quantity <= 0 AndAlso l.BaseType = 0 Then
                Return "Line " & i & ": Quantity must be greater than zero"
            End If
            If l.BatchNumbers.Filled().Cast(Of BatchNumbers).Any(Function(b) Trim(b.BatchNumber) = "") Then Return "Line " & i & ": a batch without BatchNumber"
        Next
        Return Nothing
    End Function

    ''' <summary>Incoming documents bring their new batches into being (BatchNumberDetailsService)</summary>
    Friend Overrides Sub Added()
        If Kind <> "oInventoryGenEntry" AndAlso Kind <> "oPurchaseDeliveryNotes" Then Return
        For Each l As Document_Lines In Lines.Filled()
            For Each b As BatchNumbers In l.BatchNumbers.Filled()
                BatchNumberDetailsService.Receive(Company, l.ItemCode, b.BatchNumber, b.ExpiryDate)
            Next
        Next
    End Sub
End Class

Public Class Document_Lines
    Inherits DILines
    Public Property AccountCode As String
    Public Property BaseEntry As Integer
    Public Property BaseLine As Integer
    Public Property BaseType As Integer
    Public ReadOnly Property BatchNumbers As New BatchNumbers
    Public ReadOnly Property BinAllocations As New DocumentLinesBinAllocations
    Public Property CostingCode As String
    Public Property ItemCode As String
    Public Property ItemDescription As String
    Public Property LineTotal As Double
    Public Property Price As Double
    Public Property PriceAfterVAT As Double
    Public Property ProjectCode As String
    Public Property Quantity As Double
    Public Property RequiredDate As Object
    Public Property ShipDate As Object
    Public Property TransactionType As BoTransactionTypeEnum
    Public Property UnitPrice As Double
    Public ReadOnly Property UserFields As New UserFields
    Public Property VatGroup As String
    Public Property WarehouseCode As String
End Class

Public Class BatchNumbers
    Inherits DILines
    Public Property AddmisionDate As Object
    Public Property BatchNumber As String
    Public Property ExpiryDate As Object
    Public Property Quantity As Double
End Class

Public Class DocumentLinesBinAllocations
    Inherits DILines
    Public Property AllowNegativeQuantity As BoYesNoEnum
    Public Property BinAbsEntry As Integer
    Public Property Quantity As Double
    Public Property SerialAndBatchNumbersBaseLine As Integer
End Class

Public Class StockTransfer
    Inherits BusinessObject
    Public Property CardCode As String
    Public Property DocDate As Object
    Public Property FromWarehouse As String
    Public Property TaxDate As Object
    Public Property ToWarehouse As String
    Public ReadOnly Property Lines As New StockTransfer_Lines

    ''' <summary>Each line needs an item, a quantity and both warehouses (its own or the header's)</summary>
    Friend Overrides Function Check() As String
        Dim ls = Lines.Filled()
        If ls.Count = 0 Then Return "The transfer has no lines"
        For i = 0 To ls.Count - 1
            Dim l = DirectCast(ls(i), StockTransfer_Lines)
            ' As with documents, item and warehouse codes are only checked for emptiness in this
            ' stub; the DI API refuses a transfer whose item or warehouse does not exist.
            If Trim(l.ItemCode) = "" Then Return "Line " & i & ": ItemCode is missing"
            If l.Quantity <= 0 Then Return "Line " & i & ": Quantity must be greater than zero"
            If Trim(l.FromWarehouseCode) = "" AndAlso Trim(FromWarehouse) = "" Then Return "Line " & i & ": the warehouse to move from is missing"
            If Trim(l.WarehouseCode) = "" AndAlso Trim(ToWarehouse) = "" Then Return "Line " & i & ": the warehouse to move to is missing"
        Next
        Return Nothing
    End Function
End Class

Public Class StockTransfer_Lines
    Inherits DILines
    Public ReadOnly Property BatchNumbers As New BatchNumbers
    Public ReadOnly Property BinAllocations As New StockTransferLinesBinAllocations
    Public Property FromWarehouseCode As String
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public ReadOnly Property UserFields As New UserFields
    Public Property WarehouseCode As String
End Class

Public Class StockTransferLinesBinAllocations
    Inherits DILines
    Public Property AllowNegativeQuantity As BoYesNoEnum
    Public Property BinAbsEntry As Integer
    Public Property BinActionType As BinActionTypeEnum
    Public Property Quantity As Double
    Public Property SerialAndBatchNumbersBaseLine As Integer
End Class

Public Class ProductionOrders
    Inherits BusinessObject
    Public Property CustomerCode As String
    Public Property DueDate As Object
    Public Property ItemNo As String
    Public Property PlannedQuantity As Double
    Public Property ProductionOrderOriginEntry As Integer
    Public Property ProductionOrderStatus As BoProductionOrderStatusEnum
    Public Property Project As String
    Public Property StartDate As Object
    Public ReadOnly Property Lines As New ProductionOrders_Lines
    Public ReadOnly Property UserFields As New UserFields

    Friend Overrides Function Check() As String
        ' ItemNo only has to be non-empty in this stub; the DI API refuses a production order for
        ' an item that does not exist.
        If Trim(ItemNo) = "" Then Return "ItemNo is missing"
        If PlannedQuantity <= 0 Then Return "PlannedQuantity must be greater than zero"
        If Lines.Filled().Cast(Of ProductionOrders_Lines).Any(Function(l) Trim(l.ItemNo) = "") Then Return "A component line without ItemNo"
        Return Nothing
    End Function

    ''' <summary>Cancels the order read with GetByKey</summary>
    Public Function Cancel() As Integer
        If Key = "" Then Return Company.Fail(-30, "Cancel: no stored production order was read with GetByKey")
        Dim was = ProductionOrderStatus
        ProductionOrderStatus = BoProductionOrderStatusEnum.boposCancelled
        Dim r = Update()
        If r <> 0 Then ProductionOrderStatus = was
        Return r
    End Function
End Class

Public Class ProductionOrders_Lines
    Inherits DILines
    Public Property BaseQuantity As Double
    Public Property ItemNo As String
    Public Property PlannedQuantity As Double
    Public Property ProductionOrderIssueType As BoIssueMethod
    Public ReadOnly Property UserFields As New UserFields
    Public Property Warehouse As String
End Class

''' <summary>A bill of materials, keyed by its TreeCode</summary>
Public Class ProductTrees
    Inherits BusinessObject
    Public Property TreeCode As String
    Public Property Quantity As Double
    Public ReadOnly Property Items As New ProductTrees_Lines

    Friend Overrides Function NaturalKey() As String
        Return Trim(TreeCode)
    End Function

    Friend Overrides Function Check() As String
        If Trim(TreeCode) = "" Then Return "TreeCode is missing"
        If Items.Filled().Cast(Of ProductTrees_Lines).Any(Function(l) Trim(l.ItemCode) = "") Then Return "A component line without ItemCode"
        Return Nothing
    End Function
End Class

Public Class ProductTrees_Lines
    Inherits DILines
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public ReadOnly Property UserFields As New UserFields
End Class

''' <summary>An item master record, keyed by its ItemCode</summary>
Public Class Items
    Inherits BusinessObject
    Public Property CostAccountingMethod As BoInventorySystem
    Public Property DefaultWarehouse As String
    Public Property ForeignName As String
    Public Property Frozen As BoYesNoEnum
    Public Property InventoryItem As BoYesNoEnum
    Public Property InventoryUOM As String
    Public Property ItemCode As String
    Public Property ItemName As String
    Public Property ItemType As Integer
    Public Property ItemsGroupCode As Integer
    Public Property ManageBatchNumbers As BoYesNoEnum
    Public Property ProcurementMethod As BoProcurementMethod
    Public Property PurchaseItem As BoYesNoEnum
    Public Property PurchaseUnit As String
    Public Property SalesItem As BoYesNoEnum
    Public Property SalesUnit As String
    Public Property SRIAndBatchManageMethod As BoManageMethod
    Public ReadOnly Property UserFields As New UserFields
    Public Property Valid As BoYesNoEnum

    Friend Overrides Function NaturalKey() As String
        Return Trim(ItemCode)
    End Function

    Friend Overrides Function Check() As String
        Return If(Trim(ItemCode) = "", "ItemCode is missing", Nothing)
    End Function
End Class

''' <summary>A journal entry: its lines must balance</summary>
Public Class JournalEntries
    Inherits BusinessObject
    Public Property Memo As String
    Public Property ReferenceDate As Object
    Public Property TaxDate As Object
    Public ReadOnly Property Lines As New JournalEntries_Lines

    Friend Overrides Function Check() As String
        Dim ls = Lines.Filled().Cast(Of JournalEntries_Lines).ToList()
        If ls.Count < 2 Then Return "A journal entry needs at least two lines"
        ' Any non-empty AccountCode is accepted here, while the DI API refuses a journal entry
        ' line whose account does not exist.
        If ls.Any(Function(l) Trim(l.AccountCode) = "") Then Return "A line without AccountCode"
        If Math.Round(ls.Sum(Function(l) l.Debit - l.Credit), 6) <> 0 Then Return "Unbalanced entry: debit " & ls.Sum(Function(l) l.Debit) & ", credit " & ls.Sum(Function(l) l.Credit)
        Return Nothing
    End Function
End Class

Public Class JournalEntries_Lines
    Inherits DILines
    Public Property AccountCode As String
    Public Property Credit As Double
    Public Property Debit As Double
End Class

Public Class MaterialRevaluation
    Inherits BusinessObject
    Public Property DocDate As Object
    Public Property JournalMemo As String
    Public Property RevalType As String
    Public Property TaxDate As Object
    Public ReadOnly Property Lines As New MaterialRevaluation_lines

    Friend Overrides Function Check() As String
        Dim ls = Lines.Filled().Cast(Of MaterialRevaluation_lines).ToList()
        If ls.Count = 0 Then Return "The revaluation has no lines"
        If ls.Any(Function(l) Trim(l.ItemCode) = "") Then Return "A line without ItemCode"
        Return Nothing
    End Function
End Class

Public Class MaterialRevaluation_lines
    Inherits DILines
    Public Property DebitCredit As Double
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property RevaluationDecrementAccount As String
    Public Property RevaluationIncrementAccount As String
End Class

''' <summary>A business partner's price for an item, keyed by (ItemCode, CardCode) as GetByKey takes them</summary>
Public Class SpecialPrices
    Inherits BusinessObject
    Public Property CardCode As String
    Public Property Currency As String
    Public Property DiscountPercent As Double
    Public Property ItemCode As String
    Public Property Price As Double
    Public Property PriceListNum As Integer

    Friend Overrides Function NaturalKey() As String
        Return Trim(ItemCode) & vbTab & Trim(CardCode)
    End Function

    Friend Overrides Function Check() As String
        If Trim(ItemCode) = "" Then Return "ItemCode is missing"
        If Trim(CardCode) = "" Then Return "CardCode is missing"
        Return Nothing
    End Function
End Class

''' <summary>A node of the user permission tree, keyed by PermissionID; its parent must exist</summary>
Public Class UserPermissionTree
    Inherits BusinessObject
    Public Property Name As String
    Public Property Options As BoUPTOptions
    Public Property ParentID As String
    Public Property PermissionID As String
    Public ReadOnly Property UserPermissionForms As New UserPermissionForms

    Friend Overrides Function NaturalKey() As String
        Return Trim(PermissionID)
    End Function

    Friend Overrides Function Check() As String
        If Trim(PermissionID) = "" Then Return "PermissionID is missing"
        If Trim(Name) = "" Then Return "Name is missing"
        If Trim(ParentID) <> "" AndAlso Not Store().ContainsKey(Trim(ParentID)) Then Return "The parent permission " & ParentID & " does not exist"
        Return Nothing
    End Function
End Class

Public Class UserPermissionForms
    Inherits DILines
    Public Property FormType As String
End Class
