' Lets a user search sales-order lines flagged for MRP (U_IsMrp = 'A'), show them in a grid with a
' tick column, and write edited delivery dates back to RDR1 for the ticked lines. Find_data_
' builds a filter suffix from the header fields, picks one of four SELECTs by the FindType value,
' and binds the result to the grid through the form data table "DataTable". Lock reads that grid
' back by column alias, issues one UPDATE per ticked line and date field, then calls Find_data_ to
' refresh. ItemEvent routes the Find and Lock button clicks, and MenuEvent_FormCreate opens the
' form with FindType preset. The SELECT aliases double as grid column names, so the aliases, the
' column setup and Lock must keep the same names.
Imports SAPbouiCOM

Namespace MMS
Public Class MRP_WORE
    Inherits BaseForm

    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        Dim sql As String
        Dim addsql As String
        Dim oGrid As SAPbouiCOM.Grid
        ' addsql collects fragments that are appended after each query's fixed WHERE condition, so
        ' every fragment has to begin with And.
        addsql = ""

        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.string
        Dim CardName As String = oForm.Items.Item("CardName").Specific.string
        Dim StaDate As String = oForm.Items.Item("StaDate").Specific.string
        Dim EndDate As String = oForm.Items.Item("EndDate").Specific.string
        Dim ItemGG As String = oForm.Items.Item("ItemGG").Specific.string


        ' The CardCode box filters on the line field U_TP (shown as 终端客户), not on the order's
        ' customer code.
        If CardCode <> "" Then
            ' Single quotes are doubled so the value stays inside the SQL literal, e.g. O'Neil
            ' becomes O''Neil.
            addsql = addsql & " And t2.U_TP like '%" & Replace(CardCode, "'", "''") & "%'  "
        End If


        If CardName <> "" Then
            addsql = addsql & " And t1.CardName like '%" & Replace(CardName, "'", "''") & "%'  "
        End If


        ' Dates are passed as the text shown in the form, and both bounds are inclusive, so equal
        ' start and end dates select that one day.
        If StaDate <> "" Then
            addsql = addsql & " and  t1.DocDate >= '" & Replace(StaDate, "'", "''") & "'  "
        End If

        If EndDate <> "" Then
            addsql = addsql & " and  t1.DocDate <='" & Replace(EndDate, "'", "''") & "'  "
        End If


        If ItemGG <> "" Then
            addsql = addsql & " And t3.U_ItemGG like '%" & Replace(ItemGG, "'", "''") & "%'  "
        End If

        ' FindType picks the line set: A has lines with no PMC date, B has lines that have one, D
        ' has all MRP lines plus a 是否交期确认 column, and C has all MRP lines with a 新销售交期 column in
        ' place of the PMC dates.
        If oForm.Items.Item("FindType").Specific.selected.value = "A" Then

            Dim PO As String = oForm.Items.Item("PO").Specific.string
            If PO <> "" Then
                addsql = addsql & " And t1.DocEntry = '" & Replace(PO, "'", "''") & "'  "
            End If

            ' The "--" comments out the customer-name column up to the line break inside the
            ' literal, and the comma that starts the next line keeps the column list valid. PMC交期
            ' falls back to one month after the order date, so an order dated 15 Jan shows 15 Feb.
            ' Lock later saves whatever this column shows.
            sql = "	select '' 选择,t1.U_OldCode 参考工单,t1.DocDate 订单日期,t1.DocEntry  订单编号, t2.LineNum  订单行号,t5.U_NAME 制单人,t1.U_printTimes 打印次数,
		                    t2.U_TP 终端客户--,t1.CardName 客户
                            ,t1.NumAtCard 客户订单号,t2.ShipDate 要求交期,  
                            case when Isnull(t2.U_PMCDate,'') = '' then dateadd(month,1,t1.DocDate) else t2.U_PMCDate end PMC交期,t2.U_PMCDate2 PMC二次确认交期,
                            t2.ItemCode 物料代码,t2.Dscription 物料描述,t3.U_ItemGG 规格型号,t2.SubCatNum 对应名称, 
		                    t2.Quantity 数量,t2.OpenQty 未清数量,t6.OnHand 默认仓库库存数量,t2.U_Remark 备注,t3.InvntryUom 库存单位 ,t4.SlpName 业务员,
		                    case when t2.LineStatus='O' then '打开' when t2.LineStatus='C' then '关闭' end 行业务关闭
                       from ORDR t1 left join RDR1 t2 on t1.DocEntry = t2.DocEntry 
                       left join OITM t3 on t2.ItemCode=t3.ItemCode
                       left join OSLP t4 on t1.SlpCode=t4.SlpCode
                       left join OUSR t5 on t1.UserSign=t5.USERID
                       left join OITW t6 on t2.ItemCode=t6.ItemCode and t3.DfltWH=t6.WhsCode
                       where Isnull(t2.U_PMCDate,'') = '' and Isnull(t2.U_IsMrp,'') = 'A'   " & addsql & " order by t1.DocEntry 
"

        ElseIf oForm.Items.Item("FindType").Specific.selected.value = "D" Then
            Dim PO As String = oForm.Items.Item("PO").Specific.string
            If PO <> "" Then
                addsql = addsql & " And t1.DocEntry = '" & Replace(PO, "'", "''") & "'  "
            End If

            ' Mode D has no PMC-date condition and adds a yes/no column saying whether U_PMCDate
            ' is already filled.
            sql = "	select '' 选择,t1.U_OldCode 参考工单,t1.DocDate 订单日期,t1.DocEntry  订单编号, t2.LineNum  订单行号,t5.U_NAME 制单人,t1.U_printTimes 打印次数,
		                    t2.U_TP 终端客户--,t1.CardName 客户
                            ,t1.NumAtCard 客户订单号,t2.ShipDate 要求交期,                           
                            t2.ItemCode 物料代码,t2.Dscription 物料描述,t3.U_ItemGG 规格型号,t2.SubCatNum 对应名称, 
		                    t2.Quantity 数量,t2.OpenQty 未清数量,t6.OnHand 默认仓库库存数量,
                            case when Isnull(t2.U_PMCDate,'') = '' then '否' else '是' end 是否交期确认,
                            case when Isnull(t2.U_PMCDate,'') = '' then dateadd(month,1,t1.DocDate) else t2.U_PMCDate end PMC交期,t2.U_PMCDate2 PMC二次确认交期,
                            t2.U_Remark 备注,t3.InvntryUom 库存单位 ,t4.SlpName 业务员,
		                    case when t2.LineStatus='O' then '打开' when t2.LineStatus='C' then '关闭' end 行业务关闭
                       from ORDR t1 left join RDR1 t2 on t1.DocEntry = t2.DocEntry 
                       left join OITM t3 on t2.ItemCode=t3.ItemCode
                       left join OSLP t4 on t1.SlpCode=t4.SlpCode
                       left join OUSR t5 on t1.UserSign=t5.USERID
                       left join OITW t6 on t2.ItemCode=t6.ItemCode and t3.DfltWH=t6.WhsCode
                       where  Isnull(t2.U_IsMrp,'') = 'A'   " & addsql & " order by t1.DocEntry 
"

        ElseIf oForm.Items.Item("FindType").Specific.selected.value = "B" Then

            Dim PO As String = oForm.Items.Item("PO").Specific.string
            If PO <> "" Then
                addsql = addsql & " And t1.DocEntry = '" & Replace(PO, "'", "''") & "'  "
            End If

            ' Mode B is the reverse of mode A: only lines whose U_PMCDate is already set.
            sql = "	select '' 选择,t1.U_OldCode 参考工单,t1.DocDate 订单日期,t1.DocEntry  订单编号, t2.LineNum  订单行号,t5.U_NAME 制单人,t1.U_printTimes 打印次数,
		                    t2.U_TP 终端客户--,t1.CardName 客户
                            ,t1.NumAtCard 客户订单号,t2.ShipDate 要求交期,  
                            case when Isnull(t2.U_PMCDate,'') = '' then dateadd(month,1,t1.DocDate) else t2.U_PMCDate end PMC交期,t2.U_PMCDate2 PMC二次确认交期,
                            t2.ItemCode 物料代码,t2.Dscription 物料描述,t3.U_ItemGG 规格型号,t2.SubCatNum 对应名称, 
		                    t2.Quantity 数量,t2.OpenQty 未清数量,t6.OnHand 默认仓库库存数量,t2.U_Remark 备注,t3.InvntryUom 库存单位 ,t4.SlpName 业务员,
		                    case when t2.LineStatus='O' then '打开' when t2.LineStatus='C' then '关闭' end 行业务关闭
                       from ORDR t1 left join RDR1 t2 on t1.DocEntry = t2.DocEntry 
                       left join OITM t3 on t2.ItemCode=t3.ItemCode
                       left join OSLP t4 on t1.SlpCode=t4.SlpCode
                       left join OUSR t5 on t1.UserSign=t5.USERID
                       left join OITW t6 on t2.ItemCode=t6.ItemCode and t3.DfltWH=t6.WhsCode
                       where Isnull(t2.U_PMCDate,'') <> '' and Isnull(t2.U_IsMrp,'') = 'A'   " & addsql & " order by t1.DocEntry 
"

        ElseIf oForm.Items.Item("FindType").Specific.selected.value = "C" Then

            Dim PO As String = oForm.Items.Item("PO").Specific.string
            If PO <> "" Then
                addsql = addsql & " And t1.DocEntry = '" & Replace(PO, "'", "''") & "'  "
            End If

            ' Mode C has no PMC columns. 新销售交期 starts as a copy of ShipDate and is the column Lock
            ' writes back to ShipDate.
            sql = "	select '' 选择,t1.U_OldCode 参考工单,t1.DocDate 订单日期,t1.DocEntry  订单编号, t2.LineNum  订单行号,t5.U_NAME 制单人,t1.U_printTimes 打印次数,
                            t2.U_TP 终端客户--,t1.CardName 客户
                            ,t1.NumAtCard 客户订单号,t2.ShipDate 要求交期, t2.ShipDate 新销售交期, 
                            t2.ItemCode 物料代码,t2.Dscription 物料描述,t3.U_ItemGG 规格型号,t2.SubCatNum 对应名称, 
                            t2.Quantity 数量,t2.OpenQty 未清数量,t6.OnHand 默认仓库库存数量,t2.U_Remark 备注,t3.InvntryUom 库存单位 ,t4.SlpName 业务员,
                            case when t2.LineStatus='O' then '打开' when t2.LineStatus='C' then '关闭' end 行业务关闭
                        From ORDR t1 left Join RDR1 t2 on t1.DocEntry = t2.DocEntry 
                        left join OITM t3 on t2.ItemCode=t3.ItemCode
                        left join OSLP t4 on t1.SlpCode=t4.SlpCode
                        left join OUSR t5 on t1.UserSign=t5.USERID
                        left join OITW t6 on t2.ItemCode=t6.ItemCode and t3.DfltWH=t6.WhsCode
                        Where Isnull(t2.U_IsMrp,'') = 'A'   " & addsql & "    order by t1.DocEntry 
"
        End If


        ' The query runs here only to test for rows. ExecuteQuery below runs the same SQL again to
        ' fill the grid's data table.
        Dim dt_Temp As System.Data.DataRow() = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
        If dt_Temp.Length > 0 Then


            ' Freeze suppresses redraw while the columns are set up and is released after the last
            ' column.
            oForm.Freeze(True)
            oGrid = oForm.Items.Item("Grid").Specific
            oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            'Grid操作，表头设置
            oGrid.Columns.Item(0).Editable = True
            oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            ' These two calls turn the order-number and item-code columns into link columns.
            CObj(oGrid.Columns.Item("订单编号")).LinkedObjectType = "17"
            CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"
            oGrid.Columns.Item("参考工单").Editable = False
            oGrid.Columns.Item("订单日期").Editable = False
            oGrid.Columns.Item("订单编号").Editable = False
            oGrid.Columns.Item("订单行号").Editable = False
            oGrid.Columns.Item("制单人").Editable = False
            oGrid.Columns.Item("打印次数").Editable = False
            oGrid.Columns.Item("终端客户").Editable = False
            oGrid.Columns.Item("客户订单号").Editable = False
            oGrid.Columns.Item("要求交期").Editable = False
            oGrid.Columns.Item("物料代码").Editable = False
            oGrid.Columns.Item("物料描述").Editable = False
            oGrid.Columns.Item("规格型号").Editable = False
            oGrid.Columns.Item("对应名称").Editable = False
            oGrid.Columns.Item("数量").Editable = False
            oGrid.Columns.Item("未清数量").Editable = False
            oGrid.Columns.Item("默认仓库库存数量").Editable = False
            oGrid.Columns.Item("备注").Editable = False
            oGrid.Columns.Item("库存单位").Editable = False
            oGrid.Columns.Item("业务员").Editable = False
            oGrid.Columns.Item("行业务关闭").Editable = False

            ' 是否交期确认 exists only in the mode-D query, so referring to it in any other mode would
            ' fail.
            If oForm.Items.Item("FindType").Specific.selected.value = "D" Then
                oGrid.Columns.Item("是否交期确认").Editable = False

            End If

            oForm.Freeze(False)
        Else
            ' When nothing matches, the grid is rebound and cleared so results from an earlier
            ' search do not stay on screen.
            SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Dim oResultGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
            oResultGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oResultGrid.DataTable.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Writes dates from ticked grid rows back to RDR1, keying each UPDATE by the row's 订单编号 and
    ''' 订单行号. Ticked rows with a blank date cell are skipped. The columns it reads depend on
    ''' FindType, so the grid must come from a search in the same mode. Otherwise GetValue fails on
    ''' a missing column and ItemEvent shows the error.
    ''' </summary>
    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)

        Dim oGrid As SAPbouiCOM.Grid
        Dim sql As String
        sql = ""

        oGrid = oForm.Items.Item("Grid").Specific
        ' In mode C the edited 新销售交期 replaces the line's ShipDate.
        If oForm.Items.Item("FindType").Specific.selected.value = "C" Then
            For i = 0 To oGrid.Rows.Count - 1
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("新销售交期", i)) <> "" Then
                    sql = " update RDR1 set ShipDate = '" & Replace(Trim(oGrid.DataTable.GetValue("新销售交期", i)), "'", "''") & "' where DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("订单编号", i)), "'", "''") & "' and LineNum = '" & Replace(Trim(oGrid.DataTable.GetValue("订单行号", i)), "'", "''") & "' "
                    PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                End If
            Next

        Else

            ' In the other modes the two PMC dates are checked separately, so a ticked row can
            ' produce zero, one or two UPDATEs.
            For i = 0 To oGrid.Rows.Count - 1
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("PMC交期", i)) <> "" Then
                    sql = " update RDR1 set U_PMCDate = '" & Replace(Trim(oGrid.DataTable.GetValue("PMC交期", i)), "'", "''") & "' where DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("订单编号", i)), "'", "''") & "' and LineNum = '" & Replace(Trim(oGrid.DataTable.GetValue("订单行号", i)), "'", "''") & "' "
                    PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                End If

                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("PMC二次确认交期", i)) <> "" Then
                    sql = " update RDR1 set U_PMCDate2 = '" & Replace(Trim(oGrid.DataTable.GetValue("PMC二次确认交期", i)), "'", "''") & "' where DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("订单编号", i)), "'", "''") & "' and LineNum = '" & Replace(Trim(oGrid.DataTable.GetValue("订单行号", i)), "'", "''") & "' "
                    PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                End If

            Next
        End If
        ' Refreshing reruns the search. In mode A, lines that just received a PMC date drop out,
        ' because that query requires an empty U_PMCDate.
        SboApplication.MessageBox("交期确认完毕!", 1, "Ok", "", "")
            Find_data_(oForm)
    End Sub

    ''' <summary>
    ''' Acts only after a click has been processed, on the Find and Lock buttons. Any exception from
    ''' either path is shown in the status bar rather than raised.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Find_data_(oForm)
                        ElseIf pVal.ItemUID = "Lock" Then
                            Lock(oForm)
                        End If
                    End If

            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Runs before the menu action and builds the form from an embedded resource named by
    ''' docFormXml. Super users keep the form's default modes. Other users with right "F" get every
    ''' mode, while all others are set to OK mode and limited to view mode plus one extra mode flag.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, _
                                       ByVal docFormXml As String, ByVal bModule As Boolean)

        Dim oForm As SAPbouiCOM.Form

        Dim oXMLDoc As New Xml.XmlDocument


        If pVal.BeforeAction = True Then

            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")


            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicClass.PublicFun.Get_FormRight("MRP_WORE", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4

                End If
            End If

            ' Mode D is preselected, so a first search lists every MRP line together with its
            ' confirmation status.
            oForm.Items.Item("FindType").Specific.Select("D", SAPbouiCOM.BoSearchKey.psk_ByValue)
            oForm.Visible = True

        End If

    End Sub
End Class
End Namespace
