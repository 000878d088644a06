Imports System.Data.SqlClient
Imports SAPbouiCOM
Namespace MMS
''' <summary>
''' Adds two tabs to the production order form: operation progress for the linked sales order line,
''' and tooling required, issued and missing for this order.
''' </summary>
Public Class MRP_POIF
    Inherits BaseForm
	Public sUpdateStr As String
    
    Public Sub New()
    
	End Sub
    
    ''' <summary>
    ''' Builds the extra tab and grids once the form loads, and fills a grid when its tab is
    ''' clicked. Neither query runs until the user clicks.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form is fetched by its UID on every event, so all handlers below act on the same
        ' production order form instance that raised the event.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
					' Items are added only after the load completes, once per form instance; the
					' IDs PrjDetail, MJDetail, Grid and Grid1 added here are the ones the click
					' branches later test and look up.
					If pVal.BeforeAction = False Then
                        '加载后
                        oForm.DataSources.UserDataSources.Add("USJCX", BoDataType.dt_SHORT_TEXT, 1)
                        ' oItem serves only as a position anchor; it is reassigned from folder 36
                        ' to PrjDetail so each new tab is laid out relative to the tab before it.
                        Dim oItem, oNewItem As SAPbouiCOM.Item
                        Dim oFolder As Folder
                        oNewItem = oForm.Items.Add("PrjDetail", SAPbouiCOM.BoFormItemTypes.it_FOLDER)
                        oNewItem.AffectsFormMode = False
                        oItem = oForm.Items.Item("36")
                        oNewItem.Top = oItem.Top
                        oNewItem.Height = oItem.Height
                        oNewItem.Width = oItem.Width
                        ' Placed 20 pixels right of folder 36, at the same size, so it reads as
                        ' the next tab.
                        oNewItem.Left = oItem.Left + oItem.Width + 20
                        oFolder = oNewItem.Specific
                        oFolder.DataBind.SetBound(True, "", "USJCX")
                        oFolder.Caption = "订单进度查询"
                        ' Grouping with 36 makes the tabs exclusive. Selecting one deselects the
                        ' others.
                        oFolder.GroupWith("36")
                        '模具发料详情页签在订单进度查询右侧，显示 Grid1（窗格 16）
                        oNewItem = oForm.Items.Add("MJDetail", SAPbouiCOM.BoFormItemTypes.it_FOLDER)
                        oNewItem.AffectsFormMode = False
                        oItem = oForm.Items.Item("PrjDetail")
                        oNewItem.Top = oItem.Top
                        oNewItem.Height = oItem.Height
                        oNewItem.Width = oItem.Width
                        oNewItem.Left = oItem.Left + oItem.Width
                        oFolder = oNewItem.Specific
                        oFolder.DataBind.SetBound(True, "", "USJCX")
                        oFolder.Caption = "模具发料详情"
                        ' Grouping with PrjDetail, which is already grouped with 36, puts all
                        ' three tabs in one exclusive group.
                        oFolder.GroupWith("PrjDetail")
                        ' Both grids copy the position and height of existing item 37 and are 40
                        ' pixels wider, so they occupy the same area and only the pane level
                        ' decides which one shows.
                        oNewItem = oForm.Items.Add("Grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
                        oNewItem.Top = oForm.Items.Item("37").Top
                        oNewItem.Width = oForm.Items.Item("37").Width + 40
                        oNewItem.Left = oForm.Items.Item("37").Left
                        oNewItem.Height = oForm.Items.Item("37").Height
                        ' The grid shows only while PaneLevel is 15, which the PrjDetail click
                        ' sets.
                        oNewItem.FromPane = 15
                        oNewItem.ToPane = 15
                        Dim sGrid As Grid
                        sGrid = oNewItem.Specific
                        ' Registered once here. The click handlers look the table up by name, and
                        ' by index 0 because it is added first.
                        oForm.DataSources.DataTables.Add("UDataTable")
                        ' Grid1 has the same geometry as Grid but lives on pane 16, which the
                        ' MJDetail click sets.
                        oNewItem = oForm.Items.Add("Grid1", SAPbouiCOM.BoFormItemTypes.it_GRID)
                        oNewItem.Top = oForm.Items.Item("37").Top
                        oNewItem.Width = oForm.Items.Item("37").Width + 40
                        oNewItem.Left = oForm.Items.Item("37").Left
                        oNewItem.Height = oForm.Items.Item("37").Height
                        oNewItem.FromPane = 16
                        oNewItem.ToPane = 16
                        ' The grid is disabled and its columns are also set read-only after each
                        ' load, so the tooling figures cannot be edited here.
                        oNewItem.Enabled = False
                        sGrid = oNewItem.Specific
                        ' Second data table, index 1, bound to Grid1 only by name in the MJDetail
                        ' branch.
                        oForm.DataSources.DataTables.Add("UDataTable1")
                    End If
                
            ElseIf pVal.EventType = BoEventTypes.et_CLICK Then
                ' Each tab click is handled in two passes: the before-action pass can veto the
                ' click, and the after-action pass switches the pane and loads data.
                If pVal.ItemUID = "PrjDetail" Then
                    '点击进度查询
                    If pVal.BeforeAction = True Then
                        ' Only in OK or view mode does field 18 hold a saved, unchanged order
                        ' number. Cancelling the click keeps the current tab.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then
                            '查找或添加模式下不能操作
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    Else


                        ' The progress query reads the sales order number and line stored on the
                        ' production order, lists every non-cancelled operation of that sales line
                        ' from the operation plan, and left-joins feedback summed per production
                        ' order and operation. Operations with no feedback still appear with empty
                        ' reported columns, and their rates come out NULL. Completion rate is
                        ' reported over planned times 100, rounded to 2 places: 40 reported of 50
                        ' planned gives 80.00.
                        Dim sSQL As String
                        ' Switching to pane 15 shows Grid and hides the items on other panes
                        ' before the data is loaded.
                        oForm.PaneLevel = 15

                        ' Doubling single quotes keeps the typed order number inside the SQL
                        ' literal. If no order matches, @SDoc and @SLine stay NULL and both
                        ' filters match nothing.
                        sSQL = "declare @SDoc as nvarchar(10) " & Chr(10) & "declare @SLine as nvarchar(10) " & Chr(10) & "select @SDoc = U_NumAtCard,@SLine = U_ORLN  from OWOR where DocNum = '" & Replace(Trim(oForm.Items.Item("18").Specific.string), "'", "''") & "' " & Chr(10) &
                                "select t1.U_OWORNO 生产订单,t1.U_OpOrder 工序序号,t1.U_OpCode 工序代码,  " & Chr(10) &
                                "t1.U_OPName 工序名称,U_OPDesc 工序内容,t1.U_Qty 计划数量,t2.报工数量,Round((t2.报工数量/t1.U_Qty)*100,2) '完工率(%)',t2.合格数量,Round((t2.合格数量/t2.报工数量)*100,2) '合格率(%)',t2.排版单件工时,t2.标准单件工时,  " & Chr(10) &
                                "t2.报工工时,t1.U_SDate 计划开始日期,t1.U_EDate 计划结束日期 from   " & Chr(10) &
                                "(select U_OPOrder,U_Rout,U_DEPTNO,U_OWORNO,DocEntry,U_Qty,U_OPCode,U_OPName,U_OPDesc,U_SDate,U_EDate    " & Chr(10) &
                                "from [@SJ_MMSWOPAT]   " & Chr(10) &
                                "where  U_SalesDoc = @SDoc and U_SalesLine = @SLine and U_IsCancel <> 'Y') t1   " & Chr(10) &
                                "left join  " & Chr(10) &
                                " (SELECT DISTINCT   " & Chr(10) &
                                "		Sum(T1.U_NFeeQty) 报工数量,  " & Chr(10) &
                                "		Sum(T1.U_QuaQty) 合格数量,   " & Chr(10) &
                                "		Max(T1.U_NowBsTime) 排版单件工时,   " & Chr(10) &
                                "		Max(T1.U_STime) 标准单件工时,   " & Chr(10) &
                                "		--max(T1.U_PTime) 准备时间,   " & Chr(10) &
                                "		Sum(T1.U_NSumTime) 报工工时	,   " & Chr(10) &
                                "		T1.U_OpOrder 工序序号,  " & Chr(10) &
                                "		T1.U_WODoc 生产订单  " & Chr(10) &
                                " FROM [@SJ_MMSFBAK] T0 INNER JOIN [@SJ_MMSFBAK1] T1 ON T0.DocEntry = T1.DocEntry  " & Chr(10) &
                                " WHERE  U_SalesDoc = @SDoc and U_SalesLine = @SLine  " & Chr(10) &
                                " group by  T1.U_OpOrder,T1.U_WODoc   " & Chr(10) &
                                " ) t2  " & Chr(10) &
                                " on t1.U_OWORNO = t2.生产订单 and t1.U_OpOrder = t2.工序序号  " & Chr(10) &
                                " order by t1.U_OWORNO,t1.U_OpOrder  "

                        Dim K As Integer
                        Dim dtrowsN() As DataRow
                        ' Used only to test for rows. The grid runs the same SQL again through
                        ' ExecuteQuery.
                        dtrowsN = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        ' With no rows the grid is emptied instead of bound, so results from an
                        ' earlier click do not linger.
                        If dtrowsN.Length > 0 Then
                            ' Freezing stops the form from redrawing while the table is reloaded
                            ' and the columns are reconfigured; it is released at the end of this
                            ' block.
                            oForm.Freeze(True)
                            Dim oGrid As Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("UDataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                            ' The grid is rebound after every query so its columns match the
                            ' freshly loaded result set.
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("UDataTable")
                            ' Object type 202 puts a link arrow on the production order column.
                            oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                            ' The operation code column gets a link arrow to the SJ_OPRE object.
                            oGrid.Columns.Item("工序代码").LinkedObjectType = "SJ_OPRE"
                            ' Collapse level 1 groups the rows by the first column, the production
                            ' order.
                            oGrid.CollapseLevel = 1
                            oForm.Freeze(False)
                        Else
                            ' The message is informational (not an error), and the user still ends
                            ' up on the now-empty tab.
                            GlobalObject.SboApplication.SetStatusBarMessage("无满足当前条件数据!", BoMessageTime.bmt_Short, False)
                            Dim oGrid As Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("UDataTable")
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("UDataTable")
                            ' Clearing the bound table removes the previous rows and columns from
                            ' the grid.
                            oGrid.DataTable.Clear()
                        End If

                        ' The form is made visible again after each load, whichever branch ran.
                        oForm.Visible = True
                    End If
                ElseIf pVal.ItemUID = "MJDetail" Then
                    '点击模具发料详情
                    If pVal.BeforeAction = True Then
                        ' Same guard as the progress tab: outside OK or view mode the click is
                        ' cancelled, so the tooling query only sees a saved order number.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then
                            '查找或添加模式下不能操作
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    Else


                        ' The tooling query sums the required quantity per tool from type 'A'
                        ' routing rows for the order's item, and sums the issued quantity from
                        ' issue documents with status Y for this order. Returned quantity is
                        ' subtracted per row, so 2 issued with 1 returned counts as 1. Only orders
                        ' with status R are shown, and rows without a tool code are dropped.
                        Dim sSQL As String
                        ' Pane 16 shows Grid1 and hides the progress grid on pane 15.
                        oForm.PaneLevel = 16

                        ' Missing quantity is required minus issued, with no issue counting as
                        ' zero. For example, 3 required with 1 issued gives 2. With no issues it
                        ' gives 3, and the issued column stays empty.
                        sSQL = "select t3.DocNum 生产订单, t1.U_ItemCode 模具代码 ,t1.U_ItemName 模具名称, " & Chr(10) &
                               "	t1.U_Qty 需求数量,t2.U_Qty 已领数量,t1.U_Qty - Isnull(t2.U_Qty,0) 缺少数量 " & Chr(10) &
                                "from " & Chr(10) &
                                "	(select t1.DocNum, t2.U_ItemCode,t2.U_ItemName ,Sum(t2.U_Qty) U_Qty " & Chr(10) &
                                "	from OWOR t1  " & Chr(10) &
                                "		left join [@SJ_MMSROUM]  t3 " & Chr(10) &
                                "			on t1.ItemCode  = t3.U_ItemCode " & Chr(10) &
                                "		left join [@SJ_MMSROUT1] t2   " & Chr(10) &
                                "			on t3.Code = t2.Code   " & Chr(10) &
                                "	where t3.U_RTType = 'A' and t1.DocNum = '" & Replace(oForm.Items.Item("18").Specific.string, "'", "''") & "' " & Chr(10) &
                                "	group by t1.DocNum,t2.U_ItemCode,t2.U_ItemName ) t1 " & Chr(10) &
                                "left join  " & Chr(10) &
                                "	(select t2.U_ItemCode ,Sum(t2.U_Qty-Isnull(t2.U_RQty,0)) U_Qty,t1.U_OWORNO   " & Chr(10) &
                                "	from [@SJ_MMSMJLY] t1  " & Chr(10) &
                                "			left join [@SJ_MMSMJLY1] t2 on t1.DocEntry = t2.DocEntry " & Chr(10) &
                                "	where  t1.U_OWORNO = '" & Replace(oForm.Items.Item("18").Specific.string, "'", "''") & "' and t1.U_Status = 'Y' " & Chr(10) &
                                "	group by t1.U_OWORNO ,t2.U_ItemCode)  t2  " & Chr(10) &
                                "on t1.DocNum = t2.U_OWORNO and t1.U_ItemCode = t2.U_ItemCode  " & Chr(10) &
                                "left join OWOR t3 on t1.DocNum = t3.DocNum  " & Chr(10) &
                                "where t3.Status = 'R'  and Isnull(t1.U_ItemCode,'') <> ''  "

                        Dim K As Integer
                        Dim dtrowsN() As DataRow
                        dtrowsN = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        ' The row check runs the query once through the ADO.NET connection; the
                        ' data table then runs the same SQL a second time to fill the grid.
                        If dtrowsN.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As Grid
                            oGrid = oForm.Items.Item("Grid1").Specific
                            oForm.DataSources.DataTables.Item("UDataTable1")
                            ' Unlike the progress branch, the table is addressed by name here
                            ' rather than by index.
                            oForm.DataSources.DataTables.Item("UDataTable1").ExecuteQuery(sSQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("UDataTable1")
                            ' Every column is read-only.
                            For K = 0 To oGrid.Columns.Count - 1 Step 1
                                oGrid.Columns.Item(K).Editable = False
                            Next
                            oForm.Freeze(False)
                        Else
                            ' Same empty-result handling as the progress tab, applied to Grid1 and
                            ' its own data table.
                            GlobalObject.SboApplication.SetStatusBarMessage("无满足当前条件数据!", BoMessageTime.bmt_Short, False)
                            Dim oGrid As Grid
                            oGrid = oForm.Items.Item("Grid1").Specific
                            oForm.DataSources.DataTables.Item("UDataTable1")
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("UDataTable1")
                            oGrid.DataTable.Clear()
                        End If

                        ' Visibility is restored after either branch, matching the progress tab.
                        oForm.Visible = True
                    End If
                End If
            End If
                
        Catch ex As Exception
            ' Any failure goes to the status bar as an error. BubbleEvent is left unchanged.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events are not handled for this form; BubbleEvent is left as passed in, so SAP Business
    ''' One processes every menu action normally.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        
    End Sub

End Class
End Namespace
