' Creates the add-on's base storage in the SAP Business One company database through the shared
' helpers of PublicClass.DBPubFun: user tables, their user fields, and user-defined object
' registrations for two of them. The work runs as one straight sequence. Each table is created
' before the calls that add its fields, and a table's object registration comes only after all of
' its fields. Every call passes the same SboApplication and SboCompany values held by the partial
' class. The helpers are what actually touch the database.
Imports PublicClass.DBPubFun
Namespace MMS
Partial Public Class CreateDB

    ''' <summary>
    ''' Runs every definition in a fixed top-to-bottom order, with no branching, and never reads
    ''' sPrdName. No helper return value is checked here. Any failure is either handled inside the
    ''' helpers or leaves this method as an exception, which would skip the definitions after it.
    ''' </summary>
    Public Shared Sub Base_Table(ByVal sPrdName As String)
        '系统连接信息表
        PublicClass.DBPubFun.AddUserTable(SboApplication, SboCompany, "SJ_MMSPASS", "(SJ_MMSPASS)系统连接信息表", SAPbobsCOM.BoUTBTableType.bott_MasterData)
        ' Field calls name the table with the "@" prefix that SAP Business One puts on user
        ' tables, while the AddUserTable call above passes the bare name. Both must refer to the
        ' same table. Each of these four connection fields is alphanumeric with size 50.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSPASS", "Server", "服务器名称", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSPASS", "CompDB", "数据库名称", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSPASS", "UserName", "服务器账户", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        ' Holds the server password as a plain 50-character alphanumeric field, the same shape as
        ' the other connection fields.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSPASS", "Password", "服务器密码", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)

        ' Registers object code SJ_PASS as a master-data object over SJ_MMSPASS, which matches
        ' that table's bott_MasterData type. It is placed after the four field calls so the table
        ' and its columns already exist when the object is defined.
        AddMasterUDO(SboApplication, SboCompany, "SJ_PASS", "系统链接信息配置", "SJ_MMSPASS")
        '常规设置
        PublicClass.DBPubFun.AddUserTable(SboApplication, SboCompany, "SJ_MMSNSET", "(SJ_MMSNSET)MMS常规设置", SAPbobsCOM.BoUTBTableType.bott_Document)
        '启动MMS是否执行数据检查
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "ChkDB", "启动MMS执行数据检查", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        '消息重复通知间隔时间(分钟)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "MgsTime", "系统通知间隔时间", SAPbobsCOM.BoFieldTypes.db_Numeric, 10)
        '销售订单行金额总计
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "DocTotal", "销售订单行总计", SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Sum)
        '待检仓
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "WhsCodeT", "待检仓", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        'MRB仓
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "WhsCodeM", "MRB仓", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '废品仓
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "WhsCodeS", "废品仓", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '发料仓(原料领料、合并发料从此仓发出)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "WhsCodeD", "发料仓", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '备货仓(用车交货从此仓发出, 未交的调回原仓)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "WhsCodeB", "备货仓", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        'BOM初始版本号
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "BOMVer", "BOM初始版本", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '委外在制品库存科目
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "OutsAcct", "委外在制品库存科目", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '委外费用物料组
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "OutsItmg", "委外费用物料组", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)

        '单据关键字(标题)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "ORNO", "单据关键字(标题)", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '单据关键字(明细)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "DTL010", "单据关键字(明细)", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        '启动时是否连接DI
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "ConDI", "启动时连接DI", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '是否启用车间管理
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "IsPM", "启用车间管理", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        '生产使用时间单位(秒、分钟、小时、天)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "TimeUnit", "用于生产的时间单位", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "S-秒,M-分钟,H-小时,D-天", "S")
        '启用自定义模块
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "ConUserAd", "启用自定义模块", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '单据行关键字是否为项目字段
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "IsPrjCode", "单据行关键字是否为项目字段", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        '被锁定库存不允许发货
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "IsLockSk", "被锁定库存不允许发货", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '是否足料下达生产订单
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "EnoughPro", "是否足料下达生产订单", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        '采购需求分析必须订单下达
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "ReleaseWO", "采购需求分析必须订单下达", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '申请单创建采购订单
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "CreatePO", "申请单创建采购订单", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        '生产计划用量包含损耗率
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "WasteRate", "生产计划用量包含损耗率", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        '可用BOM必须唯一
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "BOMOnly", "可用BOM必须唯一", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '采购退货＼贷项记录在途库存
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "GoodsRT", "采购退货＼贷项记录在途库存", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '收货需要足料（交货）
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "EnoughDel", "收货需要足料交货", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '物料版本-工艺代码
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "RTCtrl", "工艺代码必须根据物料版本设定", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '生产反馈系统自动生产发货
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "FdbkAtMD", "生产反馈系统自动生产发货", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        '预留控制
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField1", "预留控制一", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        ' SpField1 through SpField9 all share one definition: 10-character alphanumeric,
        ' code-description pairs "Y-是,N-否", last argument "N". Another switch of the same kind
        ' means copying this line with the next free name.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField2", "预留控制二", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField3", "预留控制三", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField4", "预留控制四", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        ' Continues the same reserved-switch pattern as SpField1 to SpField4. Only the field name
        ' and description change from line to line.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField5", "预留控制五", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField6", "预留控制六", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField7", "预留控制七", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")
        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField8", "预留控制八", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        AddUserField(SboApplication, SboCompany, "@SJ_MMSNSET", "SpField9", "预留控制九", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "Y-是,N-否", "N")

        ' Registers object code SJ_NSET over SJ_MMSNSET through AddUDO rather than AddMasterUDO,
        ' which fits that table's bott_Document type. It comes after every SJ_MMSNSET field, so
        ' all of them are in place when the object is registered.
        AddUDO(SboApplication, SboCompany, "SJ_NSET", "MMS常规设置", "SJ_MMSNSET")
        '后台设置——黑匣子
        AddUserTable(SboApplication, SboCompany, "SJ_OBKC", "(SJ_OBKC)后台控制管理主表", SAPbobsCOM.BoUTBTableType.bott_MasterData)
        ' Created as bott_MasterDataLines, so its rows are child lines of a master-data table.
        ' Here it sits beside the header table SJ_OBKC.
        AddUserTable(SboApplication, SboCompany, "SJ_BKC1", "(SJ_BKC1)后台控制管理明细表", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines)

        ' Control-object header columns use wider sizes than the settings table: 100 for the
        ' object list and 254 for description and logic text.
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "ObjectList", "控制对象", SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "ObjectName", "对象描述", SAPbobsCOM.BoFieldTypes.db_Alpha, 254)
        ' Gives no code-description pairs but passes "A" as the last argument, like the Procdure
        ' field below. That last argument is set without a value list.
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "TransTpLst", "事务类型", SAPbobsCOM.BoFieldTypes.db_Alpha, 50, , , , "A")
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "ContLogic", "控制逻辑", SAPbobsCOM.BoFieldTypes.db_Alpha, 254)
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "Procdure", "执行的存储过程", SAPbobsCOM.BoFieldTypes.db_Alpha, 100, , , , "A")
        ' Active uses its own pairs, "Y-活跃,N-不活跃", in a 50-character field with "N" last. The
        ' line-level Active field repeats this exact definition.
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "Active", "是否活跃", SAPbobsCOM.BoFieldTypes.db_Alpha, 50, , , "Y-活跃,N-不活跃", "N")
        AddUserField(SboApplication, SboCompany, "@SJ_OBKC", "Remark", "备注", SAPbobsCOM.BoFieldTypes.db_Alpha, 254)


        ' Line rows get their own error code, purpose and logic text. ErrCode passes "1" as the
        ' last argument, and Purpose passes "A".
        AddUserField(SboApplication, SboCompany, "@SJ_BKC1", "ErrCode", "错误代码", SAPbobsCOM.BoFieldTypes.db_Alpha, 50, , , , "1")
        AddUserField(SboApplication, SboCompany, "@SJ_BKC1", "Purpose", "控制点", SAPbobsCOM.BoFieldTypes.db_Alpha, 200, , , , "A")
        AddUserField(SboApplication, SboCompany, "@SJ_BKC1", "Logic", "逻辑说明", SAPbobsCOM.BoFieldTypes.db_Alpha, 200)
        ' Carries the same Active definition as the header table, so each line can be switched
        ' separately from its header.
        AddUserField(SboApplication, SboCompany, "@SJ_BKC1", "Active", "是否活跃", SAPbobsCOM.BoFieldTypes.db_Alpha, 50, , , "Y-活跃,N-不活跃", "N")


        '外挂应用按钮
        AddUserTable(SboApplication, SboCompany, "SJ_MMSAPPL", "(SJ_MMSAPPL)链接按钮对象设置", SAPbobsCOM.BoUTBTableType.bott_NoObject)

        ' SJ_MMSAPPL is a bott_NoObject table, so no object registration follows it. Its columns
        ' hold a form name, a product code, a table name and an object type.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "FormFilesName", "窗体名称", SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "PrdDll", "产品代码", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "TTableName", "单据表名", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "ObjType", "单据对象", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        ' FormType separates system forms from custom forms with the pairs "A-系统窗体,B-定制窗体" and
        ' passes "A" last.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "FormType", "窗体类型", SAPbobsCOM.BoFieldTypes.db_Alpha, 10, , , "A-系统窗体,B-定制窗体", "A")
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "Type", "关键字段", SAPbobsCOM.BoFieldTypes.db_Alpha, 10)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPL", "ObjCode", "对象\Menu代码", SAPbobsCOM.BoFieldTypes.db_Alpha, 10)

        '右键菜单批量处理
        AddUserTable(SboApplication, SboCompany, "SJ_MMSRMEU", "(SJ_MMSRMEU)右键菜单主表", SAPbobsCOM.BoUTBTableType.bott_Document)
        ' The bott_DocumentLines table pairs with the bott_Document header SJ_MMSRMEU. The header
        ' stores only the form type, and each line holds one menu entry.
        AddUserTable(SboApplication, SboCompany, "SJ_MMSRMEU1", "(SJ_MMSRMEU1)右键菜单明细表", SAPbobsCOM.BoUTBTableType.bott_DocumentLines)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSRMEU", "FormType", "窗体类型", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSRMEU1", "Name", "菜单名称", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSRMEU1", "Image", "图片", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSRMEU1", "Desc", "菜单描述", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        ' Menu order is numeric with size 4, unlike the alphanumeric name, image and description
        ' columns beside it.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSRMEU1", "Order", "菜单序号", SAPbobsCOM.BoFieldTypes.db_Numeric, 4)

        '窗体工厂对象
        AddUserTable(SboApplication, SboCompany, "SJ_MMSAPPF", "(SJ_MMSAPPF)窗体对象信息", SAPbobsCOM.BoUTBTableType.bott_NoObject)

        ' SJ_MMSAPPF gets the same four columns, names and sizes as SJ_MMSAPPL. Code that reads
        ' either table by these field names sees identical columns.
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPF", "FormFilesName", "窗体名称", SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPF", "PrdDll", "产品代码", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPF", "TTableName", "单据表名", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
        AddUserField(SboApplication, SboCompany, "@SJ_MMSAPPF", "ObjType", "单据对象", SAPbobsCOM.BoFieldTypes.db_Alpha, 50)

    End Sub

End Class
End Namespace
