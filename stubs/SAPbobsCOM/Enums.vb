' Stand-in for the ERP's DI API COM library: the enumerations the add-on and its setup code use.
' Object types carry the numbers the company database keeps in its ObjType/BaseType columns (the add-on's
' SQL compares them, e.g. BaseType = '202', DocType = 15); BoYesNoEnum is 0/1 and BoDataServerTypes takes
' the numbers kept in the add-on's connection settings (U_DBType), which the code converts with CInt.

Public Enum BoObjectTypes
    oItems = 4
    oSpecialPrices = 7
    oInvoices = 13
    oDeliveryNotes = 15
    oOrders = 17
    oPurchaseInvoices = 18
    oPurchaseDeliveryNotes = 20
    oPurchaseReturns = 21
    oPurchaseOrders = 22
    oJournalEntries = 30
    oInventoryGenEntry = 59
    oInventoryGenExit = 60
    oProductTrees = 66
    oStockTransfer = 67
    oMaterialRevaluation = 162
    oProductionOrders = 202
    oPurchaseRequest = 1470000113
    BoRecordset = 300
    oUserPermissionTree
    oUserTables
    oUserFields
    oUserObjectsMD
    oQueryCategories
    oUserQueries
    oFormattedSearches
    oAlertManagement
End Enum

Public Enum BoYesNoEnum
    tNO = 0
    tYES = 1
End Enum

Public Enum BoWfTransOpt
    wf_RollBack
    wf_Commit
End Enum

Public Enum BoDataServerTypes
    dst_MSSQL2008 = 6
    dst_MSSQL2016 = 10
End Enum

Public Enum BoSuppLangs
    ln_Chinese
End Enum

Public Enum BoDocumentTypes
    dDocument_Items
    dDocument_Service
End Enum

Public Enum BoTransactionTypeEnum
    botrntComplete
End Enum

Public Enum BinActionTypeEnum
    batToWarehouse
End Enum

Public Enum BoIssueMethod
    im_Backflush
    im_Manual
End Enum

Public Enum BoProductionOrderStatusEnum
    boposPlanned
    boposReleased
    boposCancelled
End Enum

Public Enum BoProcurementMethod
    bom_Buy
End Enum

Public Enum BoManageMethod
    bomm_OnEveryTransaction
End Enum

Public Enum BoInventorySystem
    bis_MovingAverage
End Enum

Public Enum BoUPTOptions
    bou_FullReadNone
End Enum

Public Enum ServiceTypes
    BatchNumberDetailsService
End Enum

Public Enum BatchNumberDetailsServiceDataInterfaces
    bndsBatchNumberDetailParams
End Enum

' The metadata objects (user tables, fields, objects, queries, formatted searches, alerts)

Public Enum BoUTBTableType
    bott_Document
    bott_DocumentLines
    bott_MasterData
    bott_MasterDataLines
    bott_NoObject
End Enum

Public Enum BoFieldTypes
    db_Alpha
    db_Date
    db_Numeric
    db_Float
End Enum

Public Enum BoFldSubTypes
    st_None
    st_Quantity
    st_Sum
    st_Price
End Enum

Public Enum BoUDOObjType
    boud_Document
    boud_MasterData
End Enum

Public Enum BoFormattedSearchActionEnum
    bofsaNone
    bofsaQuery
End Enum

Public Enum AlertManagementFrequencyType
    atfi_Hours
    atfi_Days
End Enum
