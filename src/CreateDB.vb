' Prepares the company database for the add-on. DBCreate stores the server, database, credentials,
' UI application and company connection in shared GlobalObject fields, then hands off to
' CreateTable. Incremental_Table adds more user fields to standard and user tables through
' DBPubFun.AddUserField. It takes the application and company from those GlobalObject fields, so
' they must be set (for example by DBCreate) before it is called.
Namespace MMS
Partial Public Class CreateDB
    ''' <summary>
    ''' Returns True unless CreateTable reports False. The product name is passed to CreateTable
    ''' unchanged.
    ''' </summary>
    Public Function DBCreate(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oCompany As SAPbobsCOM.Company, ByVal sServer As String, ByVal sDatabase As String, ByVal sUserName As String, ByVal sUserPassword As String, ByVal sPrdName As String) As Boolean
        ' These values go into shared state, so later code, including the Shared
        ' Incremental_Table, can reach the same connection details without a CreateDB instance.
        GlobalObject.sServer = sServer
        GlobalObject.sDatabase = sDatabase
        GlobalObject.sUserName = sUserName
        GlobalObject.sUserPassword = sUserPassword
        GlobalObject.SboApplication = SBO_Application
        Dim bResult As Boolean
        bResult = True
        ' The company is assigned before CreateTable runs, so the shared connection is already in
        ' place during that call.
        GlobalObject.SboCompany = oCompany
        ' bResult starts True and changes only here. For example, if CreateTable returns False,
        ' DBCreate returns False.
        If CreateTable(sPrdName) = False Then
            bResult = False
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Each call passes the global application and company, then the target table, field name,
    ''' description, field type, size, subtype and three trailing strings. No return value is
    ''' checked, so the calls do not depend on each other's outcome.
    ''' </summary>
    Public Shared Sub Incremental_Table(ByVal sPrdName As String)
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "SPP1", "SItemCode", "业务伙伴目录编号", SAPbobsCOM.BoFieldTypes.db_Alpha, 100, SAPbobsCOM.BoFldSubTypes.st_None, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "SPP1", "ItemGG", "规格", SAPbobsCOM.BoFieldTypes.db_Alpha, 100, SAPbobsCOM.BoFldSubTypes.st_None, "", "", "")

        ' Quantity fields use db_Float with subtype st_Quantity and size 10. Text fields use
        ' db_Alpha with st_None.
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "RDR1", "YNBQty", "内部交易已交订单数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "RDR1", "YNBYPQty", "内部交易已交样品数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        '生产结算单
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_SCJL", "ZYQty", "占用数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")

        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "RDR1", "GPQty", "已备货数", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")

        ' This is the only call here that fills the last two string arguments, with "Y-是,N-否" and
        ' "N".
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSSDLR1", "IsNBJH", "是否内部交易交货", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, SAPbobsCOM.BoFldSubTypes.st_None, "", "Y-是,N-否", "N")
        ' Seven fields go onto @SJ_MMSRPRE1: five quantities, then two 50-character text fields
        ' for the notice number and line.
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "IDelQty", "已交货数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "ODLNQty", "交货订单数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "ODLNYPQty", "交货样品数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "DocQty", "可交订单数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "DocYPQty", "可交备品数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "SDNum", "交货通知单号", SAPbobsCOM.BoFieldTypes.db_Alpha, 50, SAPbobsCOM.BoFldSubTypes.st_None, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "@SJ_MMSRPRE1", "SDLine", "交货通知行号", SAPbobsCOM.BoFieldTypes.db_Alpha, 50, SAPbobsCOM.BoFldSubTypes.st_None, "", "", "")
        ''销量订单
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "RDR1", "ODLNQty", "已交订单数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")
        Call PublicClass.DBPubFun.AddUserField(GlobalObject.SboApplication, GlobalObject.SboCompany, "RDR1", "ODLNYPQty", "已交样品数量", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity, "", "", "")


    End Sub
End Class
End Namespace
