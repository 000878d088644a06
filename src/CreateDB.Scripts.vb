Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace MMS
Partial Public Class CreateDB

#Region "创建基础表、新增栏位"

	''' <summary>
	''' Runs every install script in a fixed order. Each step has its own Try with an empty Catch,
	''' so a failing script is skipped silently, the next one still runs, and the caller never
	''' learns which objects are missing.
	''' </summary>
	Public Shared Sub CreatePreSql(ByVal sPrdName As String)
		' sSQL holds only the resource file name for each step. GetSqlStr_NoDecrypt puts sPrdName
		' and a dot in front of it, so a script is found only if it is embedded under exactly that
		' name. A missing resource throws into that step's empty Catch.
		Dim sSQL As String

		' No drop precedes this script, so existing tables and their rows stay unless the script
		' itself removes them.
		Try '创建数据表
			' This step runs before any procedure or function script, so later objects can rely on
			' its tables when it succeeds. If it fails, the later steps are still attempted.
			sSQL = "CreateTable.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		' Most steps below share one pattern: a guarded DROP sent through RecordSet, then the
		' embedded script for the same object, both inside one Try. If the script cannot be read
		' or fails, the drop has already run, so the object stays absent until a later install
		' succeeds.
		Try
			' The drop is guarded by type 'P' or 'PC' (T-SQL or CLR procedure), so a function with
			' the same name is not removed here.
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[TmSp_U_WaitForSlq]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[TmSp_U_WaitForSlq]", _
                                                 GlobalObject.Connection, "")
            '创建存储过程 TmSp_U_WaitForSlq
			sSQL = "TmSp_U_WaitForSlq.sql"
			' The drop must come first because CREATE PROCEDURE fails when the name already
			' exists. If the drop fails, the create is skipped because both share one Try.
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try


		' The same resource runs once more further down, after the customer procedure script, and
		' that second run has no drop before it.
		Try
			' SBO_SP_TransactionNotification is the Business One hook run on document
			' transactions. Dropping and recreating it replaces whatever body the company database
			' already had.
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[SBO_SP_TransactionNotification]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[SBO_SP_TransactionNotification]", _
                                           GlobalObject.Connection, "")
			'SBO_SP_TransactionNotification
			sSQL = "SBO_SP_TransactionNotification.sql"
			' The new body comes only from this script, so any checks that must survive reinstall
			' have to live in it.
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try
			' The drop names the MMS transaction procedure directly and the resource shares that
			' name. Renaming the procedure or the file means editing both lines of this block.
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[SJ_SP_TransactionNotificationForMMS]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[SJ_SP_TransactionNotificationForMMS]", _
                                           GlobalObject.Connection, "")
			'SJ_SP_TransactionNotificationForMMS
			sSQL = "SJ_SP_TransactionNotificationForMMS.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try


		Try
			' Here the name is dropped only if it exists as a procedure. The function block
			' further down drops it if it is a function and then runs the same
			' DJ_F_GetBomTreeForPO.sql again.
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[DJ_F_GetBomTreeForPO]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[DJ_F_GetBomTreeForPO]", _
                                           GlobalObject.Connection, "")
			'创建存储过程 DJ_F_GetBomTreeForPO
			sSQL = "DJ_F_GetBomTreeForPO.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try


        Try
            ' This guard checks only procedure types, so the drop does nothing to an object of
            ' another kind with this name.
            Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[SJ_F_Get_LeadTime]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[SJ_F_Get_LeadTime]",
                                           GlobalObject.Connection, "")
            '创建存储过程 SJ_F_Get_LeadTime
            sSQL = "SJ_F_Get_LeadTime.sql"
            Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
        Catch ex As Exception

        End Try

        Try '创建存储过程
			' No drop precedes this script. On a repeat install, the result depends on what the
			' script does when the object already exists, and any error is swallowed.
			sSQL = "SJ_SP_TransactionNotificationForCustomer.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try '创建存储过程
			' Second run of the transaction-notification script, with no drop before it. If this
			' run fails, the body created at the earlier step stays in place.
			sSQL = "SBO_SP_TransactionNotification.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[SJ_BOMlist]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[SJ_BOMlist]", _
                                           GlobalObject.Connection, "")

			'创建存储过程 SJ_BOMlist
			sSQL = "SJ_BOMlist.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try
			' The dropped name SJ_MMSBOMSet differs from the resource name CreateBOMSet.sql, and
			' only this block connects the two. Renaming either side means editing both lines.
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[SJ_MMSBOMSet]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[SJ_MMSBOMSet]", _
                                           GlobalObject.Connection, "")

			'创建存储过程 SJ_MMSBOMSet
			sSQL = "CreateBOMSet.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try
			Call PublicClass.PublicFun.RecordSet("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[SJ_ChangeQty]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[SJ_ChangeQty]", _
                                           GlobalObject.Connection, "")

			'创建存储过程 SJ_ChangeQty
			sSQL = "SJ_ChangeQty.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try


		Try
			' The xtype filter covers scalar (FN), inline table-valued (IF) and multi-statement
			' table-valued (TF) functions, unlike the procedure drops above.
			Call PublicClass.PublicFun.RecordSet("IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = object_id(N'[dbo].[DJ_F_GetBomTreeForPO]') and xtype in (N'FN', N'IF', N'TF')) DROP FUNCTION [dbo].[DJ_F_GetBomTreeForPO]", _
                                           GlobalObject.Connection, "")
			'创建函数 DJ_F_GetBomTreeForPO
			sSQL = "DJ_F_GetBomTreeForPO.sql"
			' Together with the earlier procedure-type block, this name is dropped as a procedure,
			' then, after the first run of this script, dropped as a function and created again.
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try
			' Function drops use the older dbo.sysobjects view and its xtype column, while the
			' procedure drops above use sys.objects and type. Both look the object up by OBJECT_ID
			' on the bracketed name.
			Call PublicClass.PublicFun.RecordSet("IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = object_id(N'[dbo].[SJ_F_BOMLIST_SHOW]') and xtype in (N'FN', N'IF', N'TF')) DROP FUNCTION [dbo].[SJ_F_BOMLIST_SHOW]", _
                                           GlobalObject.Connection, "")
			'创建函数 SJ_F_BOMLIST_SHOW
			sSQL = "SJ_F_BOMLIST_SHOW.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try

		Try
			' ClearZero is the last object handled. It is dropped only when it exists as one of
			' the three function types.
			Call PublicClass.PublicFun.RecordSet("IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = object_id(N'[dbo].[ClearZero]') and xtype in (N'FN', N'IF', N'TF')) DROP FUNCTION [dbo].[ClearZero]", _
                                           GlobalObject.Connection, "")

			'创建函数 ClearZero
			sSQL = "ClearZero.sql"
			Call PublicClass.PublicFun.RecordSet(GetSqlStr_NoDecrypt(sSQL, sPrdName), GlobalObject.Connection, "")
		Catch ex As Exception

		End Try
	End Sub

#End Region

#Region "创建查询目录"
	''' <summary>
	''' Creates the query categories, then saves the formatted-search queries and binds each one to
	''' a form field.
	''' </summary>
	Public Shared Sub CreateCategories(ByVal sPrdName As String)
		' Every AddQueryCategories call below reassigns id, and only its final value is read. The
		' other nine category ids are not used in this method.
		Dim id As Integer

		'00
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "00.公共组")

		'01
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "01.技术部")

		'02
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "02.销售部")

		'03
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "03.采购部")

		'04
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "04.计划部")

		'05
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "05.生产部")

		'06
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "06.储运部")

		'07
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "07.品质部")

		'08
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "08.财务部")

		'98
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "98.格式化")

		' Every query below is saved under "98.格式化", the category created last. Adding or
		' reordering a category call above changes where these queries land.
		Dim sQueryString As String
		' The $[ORDR.CardCode] and $[ORDR.ShipToCode] tokens are filled from the open sales order
		' when the search runs. With T1.AdrESType = 'S', only address rows of that type whose name
		' matches the chosen ship-to are read.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "销售订单 - 获取地址标识", _
                                                     "   select U_LomkCode " & vbCrLf & _
                                                     "                                                        from OCRD t0 " & vbCrLf & _
                                                     "                                                            inner join CRD1 t1 on t0.CardCode = t1.CardCode " & vbCrLf & _
                                                     "                                                        where t0.CardCode = $[ORDR.CardCode] and t1.Address = $[ORDR.ShipToCode] and T1.AdrESType = 'S'")
		' SetQuery takes the string returned by AddQuery, so each AddQuery must run before its
		' binding. Header-field bindings pass "-1" as the last argument, while matrix bindings
		' pass a column ID.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "139", "U_LomkCode", "-1")

		' Only the header columns are selected, so distinct collapses the left join's one row per
		' RDR1 line back to one row per order. A null U_IsPlan counts as not yet planned.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "产品大计划 - 根据客户代码带出销售订单号", _
                                                        "select distinct t0.DocNum,t0.DocDate from ORDR t0 left join RDR1 t1 on t0.DocEntry=t1.DocEntry " & _
                                                        "where isnull(t0.U_IsPlan,'N')='N' and  t0.CardCode=$[@SJ_MMSPLAN.U_CardCode]")
		' Bound to header item ESalDoc on form 2020052010. Once an order's U_IsPlan holds any
		' value other than 'N', that order no longer appears in this list.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2020052010", "ESalDoc", "-1")

		' This returns one row per sales-order line, for the order number picked by the previous
		' search.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "产品大计划 - 根据销售订单号带出物料编号", _
                                                        "select t1.ItemCode,t1.Dscription,t1.Quantity,t1.ShipDate from ORDR t0 left join RDR1 t1 on t0.DocEntry=t1.DocEntry " & _
                                                        "where t0.DocNum=$[@SJ_MMSPLAN.U_ESalDoc]")
		' The query has no ORDER BY, so the lines of one order are listed in whatever order the
		' server returns them.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2020052010", "ItemCode", "-1")

		'01，02，03
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "采购订单（服务） - 单据委外数量和委外未税单价带出未税单价", _
                                                     "select $[POR1.U_Price.0]*$[POR1.U_NOutQty.0]")
		' Writes U_Price times U_NOutQty from the current row into column 5 of matrix 39 on form
		' 142. For example, a price of 2.5 and a quantity of 4 give 10.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "142", "39", "5")

		'01，02，03
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "采购订单（服务） - 单据委外数量和委外含税单价带出含税单价", _
                                                     "select $[POR1.U_PriceAfVAT.0]*$[POR1.U_NOutQty.0]")
		' Same product, but using the after-VAT price and writing into column 11. For example, 2.9
		' times 4 gives 11.6.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "142", "39", "11")


		' The second-level list is filtered by the first-level value. While U_CateA is empty, the
		' list has no rows.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "物料主数据 - 根据一级分类获取二级分类清单", _
                                                     " SELECT Code as [二级分类代码],Name as [二级分类描述]  FROM [@SJ_ICCB]  WHERE U_CateA = $[OITM.U_CateA.0]")
		' Bound to header field U_CateB on item master form 150, so the value picked here becomes
		' the input of the third-level search.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "150", "U_CateB", "-1")

		' The third level cascades the same way from U_CateB.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "物料主数据 - 根据二级分类获取三级分类清单", _
                                                     "  SELECT Code as [三级分类代码],Name as [三级分类描述]  FROM [@SJ_ICCC]  WHERE U_CateB = $[OITM.U_CateB.0]")
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "150", "U_CateC", "-1")


		' The three BOM-version queries differ only in which form's item code they read. Each is
		' bound to a different form.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "主生产计划行 - BOM版本选择", _
                                                     "select U_BOMCode  from [@SJ_MMSBOMC] where U_PrdCode = $[@SJ_MMS200L.U_ItemCode.0]")
		' Reads the item code from the same matrix row of @SJ_MMS200L and offers every BOM code
		' registered for it. An item with no @SJ_MMSBOMC row gets an empty list.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2011001010", "Mat1", "BOMVer")

		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "销售订单行 - BOM版本选择", _
                                                     "select U_BOMCode  from [@SJ_MMSBOMC] where U_PrdCode = $[RDR1.ItemCode.0]")
		' On the sales order the matrix is item 38 and the column is the user field U_BOMV, while
		' the two add-on forms use matrix Mat1.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "139", "38", "U_BOMV")


		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "备料申请单行 - BOM版本选择", _
                                                     "select U_BOMCode  from [@SJ_MMSBOMC] where U_PrdCode = $[@SJ_MMS500L.U_ItemCode.0]")
		' Form 2011001020 reads its item code from @SJ_MMS500L and writes the chosen version into
		' column Version.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2011001020", "Mat1", "Version")


		'BOM查询 - 产品代码选择
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "BOM查询 - 产品代码选择", _
                                                     "Select  U_PrdCode,U_PrdName,U_BomCode from [@SJ_MMSBOMC]")
		' Both fields of MMS_MRP110 share this one saved query. It has no filter, so every row of
		' @SJ_MMSBOMC is offered, with the BOM code as a third column.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS_MRP110", "PartsCode", "-1")
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS_MRP110", "ItemCode", "-1")


		'库存分配查询 - 物料选择
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "库存分配查询 - 物料选择", _
                                                     "Select distinct t1.ItemCode, t2.ItemName from [SJ_MMSPOQTY] t1 left join OITM t2 on t1.ItemCode = t2.ItemCode")
		' This item list is bound on two forms, MMS_MRP090 and MMS_MRP070. Distinct keeps one row
		' per item even when SJ_MMSPOQTY holds many rows for it.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS_MRP090", "ItemCode", "-1")
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS_MRP070", "ItemCode", "-1")


		'库存分配查询 - 生产订单选择
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "库存分配查询 - 生产订单选择", _
                                                     "Select distinct OWORNO,t2.ItemCode  from [SJ_MMSPOQTY]  t1 left join OWOR t2 on t1.OWORNO = t2.DocEntry")
		' OWORNO is matched to OWOR.DocEntry, so the offered value is the production order's
		' internal entry. The left join leaves ItemCode null when no order has that entry. The
		' same list is bound under different item IDs, NO and WODoc, on the two forms.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS_MRP090", "NO", "-1")
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS_MRP070", "WODoc", "-1")


		' Disabled bins and system bins are excluded. The five bin queries below differ only in
		' which warehouse field they read.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "生产送检单行 - 获取收货仓库对应库位清单", _
                                                     " select BinCode as [库位编号],t0.Descr as [库位描述],t0.WhsCode as [仓库编号] " & vbLf & _
                                                     " From OBIN t0 " & vbLf & _
                                                     " where t0.WhsCode =  $[@SJ_INVC1.U_Warehouse]  and Disabled <> 'Y' and T0.[SysBin] <> 'Y'")
		' Bound to column Location of matrix Mat1 on form 2013100410. The bins are filtered by the
		' U_Warehouse value of the same row.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2013100410", "Mat1", "Location")


		' Same bin list, but keyed on the row's MRB warehouse field U_MWhsCode.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "生产送检单行 - 获取MRB仓库对应库位清单", _
                                                     " select BinCode as [库位编号],t0.Descr as [库位描述],t0.WhsCode as [仓库编号] " & vbLf & _
                                                     " From OBIN t0 " & vbLf & _
                                                     " where t0.WhsCode =  $[@SJ_INVC1.U_MWhsCode]  and Disabled <> 'Y' and T0.[SysBin] <> 'Y'")
		' "MLocation" is also bound on a different form further down. The bindings do not collide
		' because each targets its own form.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2013100410", "Mat1", "MLocation")


		'采购送检单
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "采购送检单行 - 获取收货仓库对应库位清单", _
                                                     " select BinCode as [库位编号],t0.Descr as [库位描述],t0.WhsCode as [仓库编号] " & vbLf & _
                                                     " From OBIN t0 " & vbLf & _
                                                     " where t0.WhsCode =  $[@SJ_PURC1.U_FWarehouse]  and Disabled <> 'Y' and T0.[SysBin] <> 'Y'")
		' The purchase inspection form 2015072310 gets three bin searches, for its receiving,
		' target and MRB warehouse columns: FLocation, TLocation and MLocation.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2015072310", "Mat1", "FLocation")


		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "采购送检单行 - 获取目标仓库对应库位清单", _
                                                     " select BinCode as [库位编号],t0.Descr as [库位描述],t0.WhsCode as [仓库编号] " & vbLf & _
                                                     " From OBIN t0 " & vbLf & _
                                                     " where t0.WhsCode =  $[@SJ_PURC1.U_TWarehouse]  and Disabled <> 'Y' and T0.[SysBin] <> 'Y'")
		' Keyed on U_TWarehouse, so the target-bin column lists only bins of the row's target
		' warehouse.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2015072310", "Mat1", "TLocation")

		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                     id, "采购送检单行 - 获取MRB仓库对应库位清单", _
                                                     " select BinCode as [库位编号],t0.Descr as [库位描述],t0.WhsCode as [仓库编号] " & vbLf & _
                                                     " From OBIN t0 " & vbLf & _
                                                     " where t0.WhsCode =  $[@SJ_PURC1.U_MWarehouse]  and Disabled <> 'Y' and T0.[SysBin] <> 'Y'")
		' On this form the MRB warehouse field is U_MWarehouse, not U_MWhsCode as on the
		' production inspection form.
		Call PublicClass.DBPubFun.SetQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "2015072310", "Mat1", "MLocation")

	End Sub
#End Region

#Region "创建预警"

	''' <summary>
	''' Creates the alert category, then saves each alert query there and schedules it. sPrdName is
	''' not read here.
	''' </summary>
	Public Shared Sub CreateAlarm(ByVal sPrdName As String)
		' Only one category is created in this method, so id keeps that category's value for every
		' alert query below.
		Dim id As Integer

		'98
		id = PublicClass.DBPubFun.AddQueryCategories(GlobalObject.SboApplication, GlobalObject.SboCompany, "98.警报")

		'98.01
		Dim sQueryString As String
		' The inner joins drop any BOM line whose father or component has no OITM row. Since the
		' filter keeps only frozenFor = 'Y', the 不可用 column always shows '是'.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.01.BOM不活跃物料", _
                                                        "select	t0.Code as [父物料编码]," & vbLf & _
                                                  "        t2.ItemName As [父物料描述]," & vbLf & _
                                                  "        t1.Code as [子件物料编码]," & vbLf & _
                                                  "        t3.ItemName as [子件物料描述]," & vbLf & _
                                                  "        case t3.frozenFor when 'N' then '否' when 'Y' then '是' else '' end as [不可用] " & vbLf & _
                                                  "from OITT t0 " & vbLf & _
                                                  "    inner join ITT1 t1 on t0.Code = t1.Father" & vbLf & _
                                                  "    inner join OITM t2 on t2.ItemCode = t0.Code" & vbLf & _
                                                  "    inner join OITM t3 on t3.ItemCode = t1.Code" & vbLf & _
                                                  "where t3.frozenFor = 'Y'")
		' The alert runs once every hour, because the interval 1 is paired with the hourly
		' frequency type.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - BOM不活跃物料", 1, AlertManagementFrequencyType.atfi_Hours)


		'98.02
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.02.客户账期到期/临期", _
                                                        "SELECT	DISTINCT T0.CardCode as [客户编码], " & vbLf & _
                                                  "		t0.CardName as [客户名称], " & vbLf & _
                                                  "		T0.DocNum as [发票编号],  " & vbLf & _
                                                  "		T2.DueDate as [到期日], " & vbLf & _
                                                  "		datediff( day, T2.DueDate, GETDATE() ) as [过期天数] " & vbLf & _
                                                  "FROM OINV T0 INNER JOIN INV1 T1 ON T0.DocEntry = T1.DocEntry " & vbLf & _
                                                  "	INNER JOIN INV6 T2 ON T0.DocEntry = T2.DocEntry " & vbLf & _
                                                  "WHERE T2.InsTotal - T2.Paid > 0  " & vbLf & _
                                                  "	AND datediff( day, T2.DueDate, GETDATE() ) > 0  " & vbLf & _
                                                  "	AND T0.DocStatus = 'O' " & vbLf & _
                                                  "	AND T2.InsTotal IS NOT NULL " & vbLf & _
                                                  "	AND T2.Paid IS NOT NULL ")
		' The day-based alerts run once a day.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 客户账期到期/临期", 1, AlertManagementFrequencyType.atfi_Days)


		'98.03
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.03.供应商账期到期/临期", _
                                                        "SELECT	DISTINCT T0.CardCode as [客户编码], " & vbLf & _
                                                  "		t0.CardName as [客户名称], " & vbLf & _
                                                  "		T0.DocNum as [发票编号],  " & vbLf & _
                                                  "		T2.DueDate as [到期日], " & vbLf & _
                                                  "		datediff( day, T2.DueDate, GETDATE() ) as [过期天数] " & vbLf & _
                                                  "FROM OPCH T0 INNER JOIN PCH1 T1 ON T0.DocEntry = T1.DocEntry " & vbLf & _
                                                  "	INNER JOIN PCH6 T2 ON T0.DocEntry = T2.DocEntry " & vbLf & _
                                                  "WHERE T2.InsTotal - T2.Paid > 0  " & vbLf & _
                                                  "	AND datediff( day, T2.DueDate, GETDATE() ) >= -7  " & vbLf & _
                                                  "	AND T0.DocStatus = 'O' " & vbLf & _
                                                  "	AND T2.InsTotal IS NOT NULL " & vbLf & _
                                                  "	AND T2.Paid IS NOT NULL ")
		' The supplier query is wider than the customer one above: >= -7 also lists installments
		' due within the next seven days. For example, an installment due on the 15th and checked
		' on the 8th gives -7 and is listed, while one checked on the 7th gives -8 and is not.
		' Negative overdue days mean days still left.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 供应商账期到期/临期", 1, AlertManagementFrequencyType.atfi_Days)


		'98.04
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.04.业务伙伴未维护应收/应付账款科目", _
                                                        "select CardCode as [业务伙伴编码],CardName  as [业务伙伴名称],DebPayAcct as [应收/应付账款科目] " & vbLf & _
                                                  "from OCRD " & vbLf & _
                                                  "where isnull(DebPayAcct,'') = '' ")
		' isnull(DebPayAcct,'') = '' lists partners whose account is null as well as those whose
		' account is an empty string.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 业务伙伴未维护应收/应付账款科目", 1, AlertManagementFrequencyType.atfi_Days)


		'98.05
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.05.物料未维护提前期", _
                                                        "select t0.ItemCode as [物料编码],t0.ItemName  as [物料描述],LeadTime as [提前期] " & vbLf & _
                                                  "from OITM t0 " & vbLf & _
                                                  "where isnull(LeadTime,0) <= 0 ")
		' isnull(LeadTime,0) <= 0 catches a null lead time, a zero and any negative value.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 物料未维护提前期", 1, AlertManagementFrequencyType.atfi_Days)

		' A sheet printed on day 1 is first listed on day 4. Only lines with U_IsCheck exactly 'N'
		' qualify; a null flag matches neither alert.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.06.采购送检超三天未检验完成", _
                                                        "select  t0.DocEntry as [送检单号], " & vbLf & _
                                                  "		t0.U_CardCode as [供应商编码]," & vbLf & _
                                                  "		t0.U_CardName as [供应商名称]," & vbLf & _
                                                  "		t1.U_PurDoc as [采购收货]," & vbLf & _
                                                  "		t1.U_PurLine as [采购收货行]," & vbLf & _
                                                  "		t1.U_ItemCode as [物料编码]," & vbLf & _
                                                  "		t1.U_ItemName as [物料描述]," & vbLf & _
                                                  "		t1.U_ChkQty as [送检数量]," & vbLf & _
                                                  "		t0.U_PrtDate as [送检日期]," & vbLf & _
                                                  "		case when t1.U_IsCheck = 'Y' then '已检验' else '未检验' end as [检验状态]" & vbLf & _
                                                  "from [@SJ_PURC] t0 " & vbLf & _
                                                  "	inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry " & vbLf & _
                                                  "	inner join OCRD t2 on t2.CardCode = t0.U_CardCode" & vbLf & _
                                                  "	inner join PDN1 t3 on t3.DocEntry = t1.U_PurDoc and t3.LineNum = t1.U_PurLine" & vbLf & _
                                                  "where t0.U_Status = 'P' and datediff(day,t0.U_PrtDate,GETDATE())>=3 and t1.U_IsCheck = 'N' ")
		' Because the filter requires U_IsCheck = 'N', the status column always shows '未检验'. The
		' inner join to PDN1 excludes lines whose receipt row is not found. Each hourly run lists
		' the same lines again until their flag or the header status changes.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 采购送检超三天未检验完成", 1, AlertManagementFrequencyType.atfi_Hours)

		' A null U_IsCreate is treated as not yet transferred, so such checked lines are listed.
		sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany, _
                                                        id, "98.07.采购送检已检验未过账", _
                                                        "select  t0.DocEntry as [送检单号], " & vbLf & _
                                                  "		t0.U_CardCode as [供应商编码]," & vbLf & _
                                                  "		t0.U_CardName as [供应商名称]," & vbLf & _
                                                  "		t1.U_PurDoc as [采购收货]," & vbLf & _
                                                  "		t1.U_PurLine as [采购收货行]," & vbLf & _
                                                  "		t1.U_ItemCode as [物料编码]," & vbLf & _
                                                  "		t1.U_ItemName as [物料描述]," & vbLf & _
                                                  "		t1.U_ChkQty as [送检数量]," & vbLf & _
                                                  "		t0.U_PrtDate as [送检日期]," & vbLf & _
                                                  "		case when t1.U_IsCheck = 'Y' then '已检验' else '未检验' end as [检验状态]," & vbLf & _
                                                  "		case when t1.U_IsCreate = 'Y' then '已转储' else '未转储' end as [转储状态]" & vbLf & _
                                                  "from [@SJ_PURC] t0 " & vbLf & _
                                                  "	inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry " & vbLf & _
                                                  "	inner join OCRD t2 on t2.CardCode = t0.U_CardCode" & vbLf & _
                                                  "	inner join PDN1 t3 on t3.DocEntry = t1.U_PurDoc and t3.LineNum = t1.U_PurLine" & vbLf & _
                                                  "where t0.U_Status = 'P' and t1.U_IsCheck = 'Y' and isnull(t1.U_IsCreate,'N') = 'N' ")
		' The filter fixes both flags, so the check column always reads '已检验' and the transfer
		' column always reads '未转储'.
		Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 采购送检已检验未过账", 1, AlertManagementFrequencyType.atfi_Hours)

        ' The overdue days are today minus (last maintenance date + cycle). For example, a last
        ' date of the 1st with a 30-day cycle, checked on the 36th, gives 5.
        sQueryString = PublicClass.DBPubFun.AddQuery(GlobalObject.SboApplication, GlobalObject.SboCompany,
                                                        id, "98.08.设备保养超期未做保养登记",
                                                        " select t1.Code 设备代码,t2.Name 设备名称,t1.U_BYLevel 保养级别,t1.U_BYContent 保养内容,t1.U_Cycle '周期(天)',  " & vbLf &
                                                  "    t1.U_EndDate 最后一次保养时间, datediff(day,(T1.U_EndDate+isnull(t1.U_Cycle,0)),getdate()) 超期天数   " & vbLf &
                                                  " from [@SJ_MMSWCGP2] t1 left join [@SJ_MMSWCGP] t2 on t1.Code=t2.Code  " & vbLf &
                                                  " where isnull(t1.U_IsBY,'N') = 'Y' and datediff(day,(T1.U_EndDate+isnull(t1.U_Cycle,0)),getdate())>0 ")
        ' A null U_IsBY excludes the line, and a null U_Cycle counts as zero days. A null
        ' U_EndDate makes the datediff null, so that line is not listed.
        Call PublicClass.DBPubFun.AddAlarm(GlobalObject.SboApplication, GlobalObject.SboCompany, sQueryString, "MMS警报 - 设备保养超期未做保养登记", 1, AlertManagementFrequencyType.atfi_Hours)

    End Sub
#End Region

End Class
End Namespace
