' Loads the MMS module's configuration into shared fields and watches for a version mismatch of
' the installed module. CodeInit copies the login details and the UI application into
' GlobalObject. CheckDB and the timer handler both read GlobalObject.SboApplication rather than
' their own parameters, so CodeInit (or equivalent setup) must run first. CheckDB reads the
' settings row DocEntry 1 from [@SJ_MMSNSET], fills the flags, starts the version timer, and
' switches menus according to the custom-module flag. It can optionally open the DI connection, or
' offer to rebuild the base tables when the query fails on a missing column.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports PublicClass.PublicFun

Namespace MMS
Public Class MMS_INIT
    ''' <summary>
    ''' Set only from the raw U_ChkDB value compared with "Y", because that column is not mapped
    ''' through the CASE expressions. It is also what CheckDB returns.
    ''' </summary>
    Public Shared ChkDB As Boolean
    Public Shared tmpRow As Integer = 0
    ''' <summary>
    ''' Interval of the version check in minutes, kept as text. CheckDB converts it with Val; zero
    ''' or non-numeric text leaves the timer stopped.
    ''' </summary>
    Public Shared sMgsTime As String
    Public Shared sSysFields As String
    ''' <summary>
    ''' This and the other Boolean flags receive the strings 'TRUE' or 'FALSE' produced by the query
    ''' and rely on VB's implicit string-to-Boolean conversion. Any value other than 'Y', including
    ''' NULL, ends up False.
    ''' </summary>
    Public Shared IsPrjCode As Boolean
    Public Shared IsLockIssue As Boolean
    Public Shared IsGoodsIssue As Boolean
    Public Shared ReleaseWO As Boolean
    Public Shared CreatePO As Boolean
    Public Shared WasteRate As Boolean
    Public Shared BOMControl As Boolean
    Public Shared GoodsReturn As Boolean
    Public Shared PrdReNIssue As Boolean
    Public Shared sTitleKeyName As String
    Public Shared sSysFields_Detail As String
    Public Shared ConDI As Boolean
    Public Shared RTCtrl As Boolean
    Public Shared EnableCustomMod As Boolean
    ''' <summary>
    ''' Assigned without Trim, like the flags from IsPM onward. This works because the CASE output
    ''' is exactly 'TRUE' or 'FALSE'.
    ''' </summary>
    Public Shared IsPM As Boolean '是否启用车间管理
    ''' <summary>
    ''' Loaded from the same column as FirstTestAfterWork, so the two always hold the same value
    ''' after CheckDB.
    ''' </summary>
    Public Shared FirsttestFeedback As Boolean '是否先检验后反馈
    ''' <summary>
    ''' Not read from the settings table here; it keeps its initializer unless other code changes
    ''' it.
    ''' </summary>
    Public Shared NormTimeEditable As Boolean = False
    ''' <summary>
    ''' Numeric value taken from U_DocTotal, defaulting to 0 when the column is NULL.
    ''' </summary>
    Public Shared DocTotal As Double '销售订单行金额
    Public Shared whsCodeForTest As String    '待检仓库


    Public Shared whsCodeForMRB As String   'MRB仓库
    Public Shared whsCodeForSRC As String    '废品仓库
    Public Shared OutsAcctCode As String     '委外在职品科目
    Public Shared OutsItemGrpCod As String
    Public Shared TimeUint As String
    Public Shared FirstTestAfterWork As Boolean
    Public Shared OneSendAutoClose As Boolean
    Public Shared OneReturnAutoClose As Boolean
    Public Shared NoSourceForPR As Boolean
    Public Shared SpField5 As Boolean
    Public Shared SpField6 As Boolean
    Public Shared SpField7 As Boolean
    Public Shared SpField8 As Boolean
    Public Shared SpField9 As Boolean
    ''' <summary>
    ''' Declared WithEvents so oVersionTimer_Tick can handle Tick. A Windows Forms timer raises Tick
    ''' on the UI thread, which lets the handler show an SBO message box.
    ''' </summary>
    Private WithEvents oVersionTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Caches the connection credentials and the UI application in GlobalObject for the rest of the
    ''' add-in. When bLogin is False it returns a fixed non-empty string; otherwise it returns an
    ''' empty string.
    ''' </summary>
    Function CodeInit(ByVal SBO_Application As SAPbouiCOM.Application, ByVal bLogin As Boolean, ByVal sServer As String, ByVal sDatabase As String, ByVal sUserName As String, ByVal sUserPassword As String) As String

        GlobalObject.sServer = sServer
        GlobalObject.sDatabase = sDatabase
        GlobalObject.sUserName = sUserName
        GlobalObject.sUserPassword = sUserPassword
        GlobalObject.SboApplication = SBO_Application
        ' Taken from the UI application's company, so SBO_Application must already be connected
        ' when this runs.
        GlobalObject.sSysUserName = GlobalObject.SboApplication.Company.UserName
        If bLogin = False Then

            Return "2022.12.31"
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Compares the file version of MMS.DLL under StartupPath\DatabaseName\UserName with the
    ''' Version stored for PrdCode 'MMS'. If they differ, it prompts the user to restart.
    ''' </summary>
    Private Sub oVersionTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oVersionTimer.Tick

        Dim oFile As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.StartupPath() & "\" & GlobalObject.SboApplication.Company.DatabaseName & "\" & GlobalObject.SboApplication.Company.UserName & "\MMS.DLL")

        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(" select Version from sj_mmsprdinfo where PrdCode = 'MMS' ", GlobalObject.Connection, "")
        ' With no product row there is nothing to compare, and the tick does nothing.
        If GlobalObject.RecordSet.Length > 0 Then
            ' GlobalObject.sMessage guards against stacking prompts: it is set before the box is
            ' shown, so later ticks skip the prompt while it is pending.
            If oFile.FileVersion <> GlobalObject.RecordSet(0)(0) And Not GlobalObject.sMessage Then
                GlobalObject.sMessage = True
                Dim iMsg As Integer = GlobalObject.SboApplication.MessageBox("你当前使用的MMS版本与数据库上传的不一致,可能是有新版本更新" + vbLf + "建议你关闭SBO并重新启动,系统将自动更新,如果还出现提示,请重启电脑!", 1, "确认", "", "")
                ' The box has a single button, so dismissing it returns 1 and clears the guard.
                ' While the versions still differ, the prompt returns on the next tick.
                If iMsg = 1 Then
                    GlobalObject.sMessage = False
                End If
            End If
        End If
    End Sub


    Function CheckDB(ByVal SBO_Application As SAPbouiCOM.Application, ByVal bLogin As Boolean, ByVal sServer As String, ByVal sDatabase As String, ByVal sUserName As String, ByVal sUserPassword As String) As String
        Try

            ' Each flag column is normalised in SQL: 'Y' becomes 'TRUE', and 'N', NULL or anything
            ' else becomes 'FALSE'. Text and numeric columns fall back to '' or 0. The Chinese
            ' aliases are the keys used to read the row below.
            Dim query As String = " Select ISNULL(U_ChkDB,'N') [启动MMS执行数据检查], 
         ISNULL(U_MgsTime,0)  [系统通知间隔时间], 
        ISNULL(U_ORNO,'') [单据关键字标题], 
        ISNULL(U_DTL010,'') [单据关键字(明细)], 
        ISNULL(U_DocTotal,0) [销售订单行总计], 
        ISNULL(U_WhsCodeT,'') [待检仓], 
        ISNULL(U_WhsCodeM,'') [MRB仓], 
        ISNULL(U_WhsCodeS,'') [废品仓], 
        ISNULL(U_OutsAcct,'') [委外在职品库存科目], 
        ISNULL(U_OutsItmg,'') [委外费用物料组], 
        ISNULL(U_TimeUnit,'') [用于生产的时间单位], 
        CASE ISNULL(U_ConDI,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [启动时连接DI], 
        CASE ISNULL(U_ConUserAd,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [启用自定义模块], 
        CASE ISNULL(U_IsPM,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [启用车间管理], 
        CASE ISNULL(U_IsPrjCode,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [单据行关键字是否为项目字段], 
        CASE ISNULL(U_IsLockSk,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [被锁定库存不允许发货], 
        CASE ISNULL(U_EnoughPro,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [是否足料下达生产订单], 
        CASE ISNULL(U_ReleaseWO,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [采购需求分析必须订单下达], 
        CASE ISNULL(U_CreatePO,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [申请单创建采购订单], 
        CASE ISNULL(U_WasteRate,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [生产计划用量包含损耗率], 
        CASE ISNULL(U_BOMOnly,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [可用BOM必须唯一], 
        CASE ISNULL(U_GoodsRT,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [采购退货贷项记录在途库存], 
        CASE ISNULL(U_EnoughDel,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END  [收货需要足料交货], 
        CASE ISNULL(U_RTCtrl,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [工艺代码必须根据物料版本设定], 
        CASE ISNULL(U_SpField1,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [先检验后反馈], 
        CASE ISNULL(U_SpField2,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [发料申请一次过账即自动结算], 
        CASE ISNULL(U_SpField3,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [退料申请一次过账即自动结算], 
        CASE ISNULL(U_SpField4,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [采购不良处理不基于收货创建退货], 
        CASE ISNULL(U_SpField5,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [预留控制五], 
        CASE ISNULL(U_SpField6,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [预留控制六], 
        CASE ISNULL(U_SpField7,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [预留控制七], 
        CASE ISNULL(U_SpField8,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [预留控制八], 
        CASE ISNULL(U_SpField9,'FALSE')  WHEN 'N' THEN 'FALSE' WHEN 'Y' THEN 'TRUE' ELSE 'FALSE' END [预留控制九]  
 From [@SJ_MMSNSET] where DocEntry = 1 "
            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(query, GlobalObject.Connection, "")
            ' With no settings row, every field keeps its previous value, and the menus and
            ' sTitleKeyName are left untouched.
            If GlobalObject.RecordSet.Length > 0 Then
                ChkDB = (Trim(GlobalObject.RecordSet(0)("启动MMS执行数据检查")) = "Y")
                sSysFields = Trim(GlobalObject.RecordSet(0)("单据关键字标题"))
                sMgsTime = Trim(GlobalObject.RecordSet(0)("系统通知间隔时间"))
                '版本检查定时器按系统通知间隔（分钟）运行
                If Val(sMgsTime) > 0 Then oVersionTimer.Interval = Val(sMgsTime) * 60000 : oVersionTimer.Start()
                sSysFields_Detail = Trim(GlobalObject.RecordSet(0)("单据关键字(明细)"))
                IsPrjCode = Trim(GlobalObject.RecordSet(0)("单据行关键字是否为项目字段"))
                IsLockIssue = Trim(GlobalObject.RecordSet(0)("被锁定库存不允许发货"))
                IsGoodsIssue = Trim(GlobalObject.RecordSet(0)("是否足料下达生产订单"))
                ReleaseWO = Trim(GlobalObject.RecordSet(0)("采购需求分析必须订单下达"))
                CreatePO = Trim(GlobalObject.RecordSet(0)("申请单创建采购订单"))
                WasteRate = Trim(GlobalObject.RecordSet(0)("生产计划用量包含损耗率"))
                BOMControl = Trim(GlobalObject.RecordSet(0)("可用BOM必须唯一"))
                GoodsReturn = Trim(GlobalObject.RecordSet(0)("采购退货贷项记录在途库存"))
                PrdReNIssue = Trim(GlobalObject.RecordSet(0)("收货需要足料交货"))
                ConDI = Trim(GlobalObject.RecordSet(0)("启动时连接DI"))
                RTCtrl = Trim(GlobalObject.RecordSet(0)("工艺代码必须根据物料版本设定"))
                EnableCustomMod = Trim(GlobalObject.RecordSet(0)("启用自定义模块"))
                FirsttestFeedback = Trim(GlobalObject.RecordSet(0)("先检验后反馈"))
                DocTotal = GlobalObject.RecordSet(0)("销售订单行总计")
                whsCodeForTest = Trim(GlobalObject.RecordSet(0)("待检仓"))
                whsCodeForMRB = Trim(GlobalObject.RecordSet(0)("MRB仓"))
                whsCodeForSRC = Trim(GlobalObject.RecordSet(0)("废品仓"))
                OutsAcctCode = Trim(GlobalObject.RecordSet(0)("委外在职品库存科目"))
                OutsItemGrpCod = Trim(GlobalObject.RecordSet(0)("委外费用物料组"))
                TimeUint = Trim(GlobalObject.RecordSet(0)("用于生产的时间单位"))
                IsPM = GlobalObject.RecordSet(0)("启用车间管理")
                FirstTestAfterWork = GlobalObject.RecordSet(0)("先检验后反馈")
                OneSendAutoClose = GlobalObject.RecordSet(0)("发料申请一次过账即自动结算")
                OneReturnAutoClose = GlobalObject.RecordSet(0)("退料申请一次过账即自动结算")
                NoSourceForPR = GlobalObject.RecordSet(0)("采购不良处理不基于收货创建退货")
                SpField5 = GlobalObject.RecordSet(0)("预留控制五")
                SpField6 = GlobalObject.RecordSet(0)("预留控制六")
                SpField7 = GlobalObject.RecordSet(0)("预留控制七")
                SpField8 = GlobalObject.RecordSet(0)("预留控制八")
                SpField9 = GlobalObject.RecordSet(0)("预留控制九")

                ' With custom modules enabled, three built-in menus are disabled by ID. Otherwise
                ' the custom MRP_ menus are disabled, each checked with Exists first so a missing
                ' menu is skipped instead of raising an error.
                If EnableCustomMod = True Then
                    GlobalObject.SboApplication.Menus.Item("4369").Enabled = False
                    GlobalObject.SboApplication.Menus.Item("4370").Enabled = False
                    GlobalObject.SboApplication.Menus.Item("4371").Enabled = False
                ElseIf EnableCustomMod = False Then
                    If GlobalObject.SboApplication.Menus.Exists("MRP_POIF") Then GlobalObject.SboApplication.Menus.Item("MRP_POIF").Enabled = False
                    If GlobalObject.SboApplication.Menus.Exists("MRP_ORIS") Then GlobalObject.SboApplication.Menus.Item("MRP_ORIS").Enabled = False
                    If GlobalObject.SboApplication.Menus.Exists("MRP_ORRE") Then GlobalObject.SboApplication.Menus.Item("MRP_ORRE").Enabled = False
                End If
                sTitleKeyName = "关键字标题"
            End If
            ' ConDI may still hold a value from an earlier call if no row was found, since the
            ' fields are shared.
            If ConDI = True Then

                SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

            End If
        Catch ex As Exception
            ' Errors whose text mentions a column name or invalidity are treated as an incomplete
            ' table structure. The user is offered a base initialisation; any other error only
            ' shows a status-bar message.
            If ex.Message.Contains("列名") OrElse ex.Message.Contains("无效") Then
                If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage,
                                         "初始化工作未完成，我们检测到系统表结构可能不完整。" & vbCr & "--" & vbCr & "是否执行基本初始化并尝试解决此问题?" & vbCr & vbCr,
                                         "Initialization work is not completed, we have detected that the system table structure may be incomplete, whether to perform an update operation to try to solve this problem?", "是", "否", "Yes", "No") = True Then
                    ' The DI company is connected before CreateDB.Base_Table runs, so the table
                    ' creation has a company to work against.
                    SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                    CreateDB.Base_Table("MMS")
                    GlobalObject.SboApplication.MessageBox("执行完毕,保证系统正常运行，请重新启动SBO系统!", 1, "确定", "", "")

                End If
            Else
                GlobalObject.SboApplication.SetStatusBarMessage("请重新登陆系统！" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)

            End If

        End Try

        ' The Boolean is returned through the String return type as its text form. After an
        ' exception it is whatever ChkDB held before, False by default.
        Return ChkDB
    End Function

End Class
End Namespace
