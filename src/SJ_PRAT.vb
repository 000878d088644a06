' Drives a project inquiry form in the SAP Business One UI. The header holds a project code
' (PratCode), and tab items F1 to F12 switch the form's pane; most tabs run a SQL report filtered
' by that code into the pane's grid. ItemEvent does the tab work after each click, checks the save
' button before it acts, and copies choose-from-list picks into header fields, while MenuEvent
' sends the add, find and navigation menus to helpers that turn those menus on and off.
' MenuEvent_FormCreate builds the form from an embedded XML resource, picks its modes from the
' user's rights and, through Set_FormData, opens it in add mode on pane 1. FormDataEvent runs
' after each data event and locks or unlocks the header fields according to the WddStatus value.
Imports System.Xml
Imports PublicClass

Namespace MMS
''' <summary>
''' Handles events for the project form. ItemEvent and MenuEvent override BaseForm;
''' MenuEvent_FormCreate and FormDataEvent are public entry points for whatever dispatches form
''' creation and data events.
''' </summary>
Public Class SJ_PRAT
    Inherits BaseForm
    Private sItemID As String = ""
#Region " ItemEvent事件 "
    ''' <summary>
    ''' Handles clicks and choose-from-list results. After a click on a tab item, the handler sets
    ''' the pane and refreshes that pane's grid. Before a click on item "1", it blocks saving when
    ''' there is no project code. Any exception from the handling ends in the status bar message of
    ''' the outer Catch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form comes from the event's FormUID rather than the active form, so the handler
        ' works on the form that raised the event even when another window has focus.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        '如果存在编辑器 则将当前窗体弹出编辑器事件
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        ' A failure anywhere in the handling, including a SQL error raised by a tab query, is
        ' caught at the end and shown as ex.ToString in the status bar.
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' All tab handling happens on the after-action pass, once the click has been
                    ' processed by the UI.
                    If pVal.BeforeAction = False Then
                        ' The project code is read fresh on every click and apostrophes are
                        ' doubled so it can sit inside the '...' literals of the tab queries. For
                        ' example, A'B becomes A''B. An empty code still runs the queries; they
                        ' then match rows whose project is empty, or none.
                        Dim strPratCode As String = Replace(oForm.Items.Item("PratCode").Specific.String, "'", "''")
                        If pVal.ItemUID = "LPratCode" And pVal.BeforeAction = False Then
                        ElseIf pVal.ItemUID = "F1" Then
                            ' Pane 1 has no query; switching the pane level only shows the items
                            ' placed on that pane.
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F3" Then
                            ' Pane 3 holds the cost breakdown grid SGrid3.
                            oForm.PaneLevel = 3
                            Dim strSql As String
                            ' Three blocks are built with UNION ALL: labour (template type B, line
                            ' type A), materials (template type B, line type not A) and
                            ' subcontract (template type A, line type A). Each block has a header
                            ' row that carries its label in 类型 and its total in the 材料编码 column,
                            ' followed by detail rows with an empty 类型. Quantity is task SumQty
                            ' times template Quantity. For example, 10 × 2 = 20, and at price 15.5
                            ' the line value is 310. The header casts its sum to numeric, so a
                            ' total of 499.6 shows as 500.
                            strSql = " select * FROM ( " & vbLf &
                                " select 类型,t1.材料编码,t1.项目材料,t1.材料名称,t1.单位,t1.数量,t1.单价,t1.合价,材料类别 " & vbLf &
                                "  from(  " & vbLf &
                                "    Select '人工' 类型,cast(cast(sum((t1.U_SumQty*t3.U_Quantity)* isnull(t3.U_Price,0))as numeric) as varchar) 材料编码,''项目材料,''材料名称," & vbLf &
                                "   ''单位,'' 数量,''单价,'' 合价,'' 材料类别    " & vbLf &
                                "   from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 On t0.DocEntry=t1.DocEntry  " & vbLf &
                                "   Left Join [@SJ_MMSPRTE] t2 on t2.DocNum=t1.U_TEName   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry   " & vbLf &
                                "   Left Join OSCN t4 on t0.U_PratCode=t4.CardCode And t3.U_Code=t4.ItemCode   " & vbLf &
                                "   Left Join OITM t5 on t3.U_Code=t5.ItemCode   " & vbLf &
                                "   where isnull(t3.U_FType,'')='A' and t2.U_TeType ='B' and t0.U_PratCode='" & strPratCode & "'   " & vbLf &
                                "   group by t0.U_PratCode, t0.U_PratName     " & vbLf &
                                "   union all     " & vbLf &
                                "   Select '' 类型,t3.U_Code 材料编码,isnull(t3.U_PItemCode,'')项目材料,isnull(t3.U_Name,'')材料名称,  " & vbLf &
                                "   isnull(t3.U_Unit,'')单位,cast(sum(t1.U_SumQty*t3.U_Quantity) as varchar) 数量,cast(isnull(t3.U_Price,0)as varchar)单价,cast(sum(t1.U_SumQty*t3.U_Quantity)* isnull(t3.U_Price,0)as varchar)合价, " & vbLf &
                                "   case when isnull(t3.U_FType,'')='A'then '人工'when isnull(t3.U_FType,'')='B'then '主材'when isnull(t3.U_FType,'')='C'then '辅材' end 材料类别  " & vbLf &
                                "   from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 on t0.DocEntry=t1.DocEntry  " & vbLf &
                                "   Left Join [@SJ_MMSPRTE] t2 On t2.DocNum=t1.U_TEName   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry   " & vbLf &
                                "   Left Join OSCN t4 on t0.U_PratCode=t4.CardCode And t3.U_Code=t4.ItemCode   " & vbLf &
                                "   Left Join OITM t5 on t3.U_Code=t5.ItemCode  " & vbLf &
                                "   where isnull(t3.U_FType,'')='A'and t2.U_TeType ='B' and t0.U_PratCode='" & strPratCode & "' " & vbLf &
                                "   group by t0.U_PratCode, t0.U_PratName, t3.U_Code, isnull(t3.U_PItemCode,''),isnull(t3.U_Name,''),  " & vbLf &
                                "   isnull(t3.U_Unit,''),isnull(t3.U_Price,0),isnull(t3.U_FType,''),t2.U_TeType  " & vbLf &
                                "  )t1   " & vbLf &
                                "   union all  " & vbLf &
                                "    Select  类型,t1.材料编码,t1.项目材料,t1.材料名称,t1.单位,t1.数量,t1.单价,t1.合价,材料类别  " & vbLf &
                                "   from(  " & vbLf &
                                "    select '材料' 类型,cast(cast(sum((t1.U_SumQty*t3.U_Quantity)* isnull(t3.U_Price,0))as numeric) as varchar) 材料编码,'主材'项目材料, cast(cast(主材 as numeric) as varchar) 材料名称,  " & vbLf &
                                "   '辅材'单位,cast(辅材 as varchar) 数量,'' 单价,'' 合价,'' 材料类别   " & vbLf &
                                "   from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 On t0.DocEntry=t1.DocEntry   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE] t2 on t2.DocNum=t1.U_TEName   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry   " & vbLf &
                                "   Left Join(    " & vbLf &
                                "       select sum((t1.U_SumQty*t3.U_Quantity) * isnull(t3.U_Price, 0))主材,t0.U_TkDoc  " & vbLf &
                                "       from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 On t0.DocEntry=t1.DocEntry   " & vbLf &
                                "       Left Join [@SJ_MMSPRTE] t2 on t2.DocNum=t1.U_TEName   " & vbLf &
                                "       Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry  " & vbLf &
                                "       where isnull(t3.U_FType,'')='B' and t2.U_TeType ='B'  and t0.U_PratCode='" & strPratCode & "'  " & vbLf &
                                "       group by t0.U_TkDoc, t0.U_PratCode, t0.U_PratName  " & vbLf &
                                "   )ta on ta.U_TkDoc=t0.U_TkDoc    " & vbLf &
                                "  Left Join(  " & vbLf &
                                "       select sum((t1.U_SumQty*t3.U_Quantity) * isnull(t3.U_Price, 0))辅材,t0.U_TkDoc  " & vbLf &
                                "       from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 On t0.DocEntry=t1.DocEntry   " & vbLf &
                                "       Left Join [@SJ_MMSPRTE] t2 on t2.DocNum=t1.U_TEName   " & vbLf &
                                "       Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry  " & vbLf &
                                "       where isnull(t3.U_FType,'')='C' and t2.U_TeType ='B'  and t0.U_PratCode='" & strPratCode & "'  " & vbLf &
                                "       group by t0.U_TkDoc, t0.U_PratCode, t0.U_PratName  " & vbLf &
                                "   )tb on tb.U_TkDoc=t0.U_TkDoc  " & vbLf &
                                "   where isnull(t3.U_FType,'')<>'A' and t2.U_TeType ='B' and t0.U_PratCode='" & strPratCode & "'  " & vbLf &
                                "   group by t0.U_PratCode, t0.U_PratName, t0.U_TkDoc, 主材, 辅材  " & vbLf &
                                "   union all  " & vbLf &
                                "   Select '' 类型,t3.U_Code 材料编码,isnull(t3.U_PItemCode,'')项目材料,isnull(t3.U_Name,'')材料名称,   " & vbLf &
                                "   isnull(t3.U_Unit,'')单位,cast(sum(t1.U_SumQty*t3.U_Quantity)as varchar) 数量,cast(isnull(t3.U_Price,0)as varchar)单价,cast(sum(t1.U_SumQty*t3.U_Quantity)* isnull(t3.U_Price,0)as varchar)合价,   " & vbLf &
                                "   case when isnull(t3.U_FType,'')='A'then '人工'when isnull(t3.U_FType,'')='B'then '主材'when isnull(t3.U_FType,'')='C'then '辅材' end 材料类别   " & vbLf &
                                "   from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 on t0.DocEntry=t1.DocEntry   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE] t2 on t2.DocNum=t1.U_TEName   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE1] t3 On t2.DocEntry=t3.DocEntry   " & vbLf &
                                "   Left Join OSCN t4 on t0.U_PratCode=t4.CardCode And t3.U_Code=t4.ItemCode   " & vbLf &
                                "   Left Join OITM t5 on t3.U_Code=t5.ItemCode  " & vbLf &
                                "   where isnull(t3.U_FType,'')<>'A'and t2.U_TeType ='B'and t0.U_PratCode='" & strPratCode & "'  " & vbLf &
                                "   group by t3.U_Code, isnull(t3.U_PItemCode,''),isnull(t3.U_Name,''),isnull(t3.U_Unit,''),isnull(t3.U_Price,0),isnull(t3.U_FType,''),t2.U_TeType,t0.U_TkDoc,t0.U_PratCode,t0.U_PratName  " & vbLf &
                                "  )t1  " & vbLf &
                                "  union all  " & vbLf &
                                "   Select  类型,t1.材料编码,t1.项目材料,t1.材料名称,t1.单位,t1.数量,t1.单价,t1.合价,材料类别  " & vbLf &
                                "   from(  " & vbLf &
                                "    select  '专包' 类型,cast(cast(sum((t1.U_SumQty*t3.U_Quantity)* isnull(t2.U_Price,0))as numeric) as varchar) 材料编码,''项目材料,''材料名称,  " & vbLf &
                                "   ''单位,'' 数量,''单价,'' 合价,'' 材料类别      " & vbLf &
                                "   from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 On t0.DocEntry=t1.DocEntry   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE] t2 On t2.DocNum=t1.U_TEName   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry    " & vbLf &
                                "   Left Join OSCN t4 on t0.U_PratCode=t4.CardCode And t3.U_Code=t4.ItemCode    " & vbLf &
                                "   Left Join OITM t5 on t3.U_Code=t5.ItemCode   " & vbLf &
                                "   where t2.U_TeType ='A' and isnull(t3.U_FType,'')='A' and t0.U_PratCode='" & strPratCode & "'  " & vbLf &
                                "   group by t0.U_PratCode, t0.U_PratName  " & vbLf &
                                "   union all  " & vbLf &
                                "   Select '' 类型,isnull(t2.U_OPCode,'') 材料编码,''项目材料,isnull(t2.U_Name,'')材料名称,isnull(t2.U_Unit,'')单位,  " & vbLf &
                                "   cast(sum(t1.U_SumQty * t3.U_Quantity)as varchar) 数量,cast(isnull(t2.U_Price,0)as varchar)单价,cast(sum(t1.U_SumQty*t3.U_Quantity)* isnull(t2.U_Price,0)as varchar)合价,'专包'材料类别    " & vbLf &
                                "   from [@SJ_MMSTASK] t0 left join [@SJ_MMSTASK1] t1 On t0.DocEntry=t1.DocEntry   " & vbLf &
                                "   Left Join [@SJ_MMSPRTE] t2 On t2.DocNum=t1.U_TEName    " & vbLf &
                                "   Left Join [@SJ_MMSPRTE1] t3 on t2.DocEntry=t3.DocEntry   " & vbLf &
                                "   Left Join OSCN t4 On t0.U_PratCode=t4.CardCode And t3.U_Code=t4.ItemCode   " & vbLf &
                                "   Left Join OITM t5 on t3.U_Code=t5.ItemCode " & vbLf &
                                "   where t2.U_TeType ='A' and isnull(t3.U_FType,'')='A' and t0.U_PratCode='" & strPratCode & "'  " & vbLf &
                                "   group by t0.U_PratCode, t0.U_PratName, t2.U_OPCode, isnull(t3.U_PItemCode,''),isnull(t2.U_Name,''),  " & vbLf &
                                "   isnull(t2.U_Unit,''),isnull(t2.U_Price,0),t2.U_TeType,t0.U_PratCode,t0.U_PratName  " & vbLf &
                                "   )t1  " & vbLf &
                                "   )t1  " & vbLf &
                                ""
                            ' Get_DataRow is used only to learn whether the query returns rows.
                            ' When it does, the same SQL runs a second time through the form data
                            ' table that feeds the grid, so the grid always shows the second run's
                            ' result.
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                ' The form is frozen so that rebinding the grid and changing each
                                ' column repaint the form once. It is unfrozen after the column
                                ' loop.
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid3").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                ' The grid's columns come from the query's column aliases. Because
                                ' of this, the names looked up below (材料编码 and the others) must
                                ' match the SQL aliases exactly, or Columns.Item throws.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                ' Every tab binds its grid to the same form data table, DataTable.
                                ' Each tab query therefore replaces the result of the previous tab
                                ' in that table.
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' CObj makes the call late-bound, so the column can be used as a
                                ' link column and given LinkedObjectType "4". In the labour and
                                ' subcontract header rows, this column holds a money total rather
                                ' than a code.
                                CObj(oGrd.Columns.Item("材料编码")).LinkedObjectType = "4"
                                ' Runs after the link type is set, with the grid and the
                                ' connection.
                                PublicFun.Set_GirdLinkedButtom(oGrd, GlobalObject.Connection)
                                ' Every column becomes sortable by its title and read-only, so the
                                ' report cannot be edited in place.
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).TitleObject.Sortable = True
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                ' When there are no rows, a short non-error status message
                                ' appears. The grid is rebound to the shared data table and
                                ' cleared, so no earlier result stays visible in this pane.
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid3").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                        ElseIf pVal.ItemUID = "F4" Then
                            ' Pane 4 shows a one-row progress summary for the project in SGrid4.
                            oForm.PaneLevel = 4
                            Dim sSqlstr As String
                            ' Output value is the sum of task U_CmpTotal; list amount is the sum
                            ' of U_SumTotal; cost is the sum of non-cancelled purchase invoice
                            ' line totals; the client-declared value is the sum of non-cancelled
                            ' sales invoice line totals, each per project. Full outer joins keep a
                            ' project that appears in only one source. For example, with 30000 /
                            ' 120000 = 0.25 (25%) and cost 24000 / 120000 = 0.2 (20%), the ratio
                            ' is 0.25 / 0.2, shown as 125%. When the list amount is 0, both
                            ' progress values become 0, and so does the ratio.
                            sSqlstr = "select 项目编号,t2.U_PratName 项目名称,t3.CardCode 甲方编码,t2.U_CardName 甲方名称,系统报量的系统产值,项目清单的系统总金额, " & vbLf &
                                "       cast(cast(t1.产值进度*100 As float) As varchar) + '%' '产值进度',t1.不含管理费的成本,cast(cast(t1.成本进度*100 as float) as varchar) + '%' '成本进度', " & vbLf &
                                "       cast(cast((Case When isnull(成本进度,0)=0 Then 0 Else 产值进度/成本进度 End)*100 As float) As varchar) + '%' '产值进度与成本进度的百分比', " & vbLf &
                                "       t1.甲方申报核定产值,t2.U_Status 合同状态,t2.U_StartDate 合同开工时间,t2.U_EndDate 合同竣工时间,t2.U_ActStDate 开工日期,t2.U_ActEdDate 完工日期 " & vbLf &
                                "   from ( " & vbLf &
                                "       select case when isnull(t1.项目编号,'')<>'' then t1.项目编号 when isnull(t2.Project,'')<>''then t2.Project end 项目编号, " & vbLf &
                                "           isnull(系统报量的系统产值,0) '系统报量的系统产值',isnull(项目清单的系统总金额,0) '项目清单的系统总金额',isnull(产值进度,0) 产值进度, " & vbLf &
                                "           isnull(不含管理费的成本,0)'不含管理费的成本',isnull(成本进度,0) 成本进度,isnull(甲方申报核定产值,0) '甲方申报核定产值' " & vbLf &
                                "       from ( " & vbLf &
                                "           select case when isnull(t0.U_PratCode,'')<>'' then t0.U_PratCode when isnull(t1.Project,'')<>''then t1.Project end 项目编号, " & vbLf &
                                "               系统报量的系统产值,项目清单的系统总金额, " & vbLf &
                                "               case when isnull(项目清单的系统总金额,0)=0 then 0 else isnull(系统报量的系统产值,0)/isnull(项目清单的系统总金额,0) end '产值进度', " & vbLf &
                                "               不含管理费的成本, " & vbLf &
                                "               case when isnull(项目清单的系统总金额,0)=0 then 0 else isnull(不含管理费的成本,0)/isnull(项目清单的系统总金额,0) end '成本进度' " & vbLf &
                                "           from ( " & vbLf &
                                "               select t0.U_PratCode,isnull(sum(t0.U_CmpTotal),0)系统报量的系统产值,isnull(sum(t0.U_SumTotal),0)项目清单的系统总金额 " & vbLf &
                                "               from [@SJ_MMSTASK] t0 " & vbLf &
                                "               group by t0.U_PratCode " & vbLf &
                                "           )t0 full outer join ( " & vbLf &
                                "               select t1.Project,isnull(sum(t1.LineTotal),0) 不含管理费的成本 " & vbLf &
                                "               from OPCH t0 left join PCH1 t1 on t1.DocEntry=t0.DocEntry " & vbLf &
                                "               where t0.CANCELED='N'    " & vbLf &
                                "               group by t1.Project " & vbLf &
                                "           )t1 On t0.U_PratCode=t1.Project " & vbLf &
                                "       )t1 full outer join ( " & vbLf &
                                "           Select t1.Project,isnull(sum(t1.LineTotal),0) 甲方申报核定产值 " & vbLf &
                                "           from OINV t0 left join inv1 t1 on t1.DocEntry=t0.DocEntry " & vbLf &
                                "           where t0.CANCELED='N'  " & vbLf &
                                "           group by t1.Project " & vbLf &
                                "       )t2 On 项目编号=t2.Project " & vbLf &
                                "   )t1" & vbTab & "left join [@SJ_MMSPRAT] t2 on t1.项目编号=t2.U_PratCode " & vbLf &
                                "   left join OCRD t3 on t3.CardCode=t2.U_CardCode " & vbLf &
                                "   where isnull(项目编号,'')<>'' " & vbLf &
                                " and 项目编号= '" & strPratCode & "' " & vbLf

                            ' The same check-then-fill pattern as the other tabs. This grid is
                            ' only made read-only; it gets no link columns and no sortable titles.
                            Dim rs_PS As DataRow() = PublicFun.Get_DataRow(sSqlstr, GlobalObject.Connection, "")
                            If rs_PS.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid4").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSqlstr)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid4").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                        ElseIf pVal.ItemUID = "F5" Then
                            ' Pane 5 lists production operations for the project's production
                            ' orders in SGrid5.
                            oForm.PaneLevel = 5
                            Dim strSql As String
                            ' Planned operations come from @SJ_MMSWOPAT, excluding rows with
                            ' U_IsCancel = 'Y'. Feedback from @SJ_MMSFBAK1 is summed per order and
                            ' operation sequence: quantities and hours are summed, unit times take
                            ' the maximum. Completion rate is reported quantity / planned quantity
                            ' × 100, and pass rate is passed / reported × 100, both rounded to 2
                            ' places. The project filter reads OWOR through the feedback's order
                            ' number, so an operation with no feedback rows has no match and is
                            ' left out.
                            strSql = " select t1.U_OWORNO 生产订单,t1.U_OpOrder 工序序号,t1.U_OpCode 工序代码,   " & vbLf &
                            "        t1.U_OPName 工序名称,U_OPDesc 工序内容,t1.U_Qty 计划数量,t2.报工数量, " & vbLf &
                            "        Round((t2.报工数量/t1.U_Qty)*100,2) '完工率(%)',t2.合格数量, " & vbLf &
                            "        Round((t2.合格数量/t2.报工数量)*100,2) '合格率(%)',t2.排版单件工时,t2.标准单件工时,   " & vbLf &
                            "        t2.报工工时,t1.U_SDate 计划开始日期,t1.U_EDate 计划结束日期  " & vbLf &
                            "    from ( " & vbLf &
                            "        select U_OPOrder,U_Rout,U_DEPTNO,U_OWORNO,DocEntry,U_Qty, " & vbLf &
                            "            U_OPCode,U_OPName,U_OPDesc,U_SDate,U_EDate     " & vbLf &
                            "        from [@SJ_MMSWOPAT]    " & vbLf &
                            "        where  U_IsCancel <> 'Y' --and U_SalesDoc = @SDoc and U_SalesLine = @SLine  " & vbLf &
                            "        )t1    " & vbLf &
                            "    left join ( " & vbLf &
                            "        SELECT DISTINCT    " & vbLf &
                            "            Sum(T1.U_NFeeQty) 报工数量,   " & vbLf &
                            "            Sum(T1.U_QuaQty) 合格数量,    " & vbLf &
                            "            Max(T1.U_NowBsTime) 排版单件工时,    " & vbLf &
                            "            Max(T1.U_STime) 标准单件工时,    " & vbLf &
                            "            --max(T1.U_PTime) 准备时间,    " & vbLf &
                            "            Sum(T1.U_NSumTime) 报工工时 ,    " & vbLf &
                            "            T1.U_OpOrder 工序序号,   " & vbLf &
                            "            T1.U_WODoc 生产订单   " & vbLf &
                            "        FROM [@SJ_MMSFBAK] T0 inner join [@SJ_MMSFBAK1] T1 ON T0.DocEntry = T1.DocEntry   " & vbLf &
                            "        --WHERE  U_SalesDoc = @SDoc and U_SalesLine = @SLine   " & vbLf &
                            "        group by  T1.U_OpOrder,T1.U_WODoc     " & vbLf &
                            "        )t2   " & vbLf &
                            "    On t1.U_OWORNO = t2.生产订单 And t1.U_OpOrder = t2.工序序号  " & vbLf &
                            "    left join OWOR t3 On t2.生产订单=t3.DocEntry " & vbLf &
                            "    where t3.Project='" & strPratCode & "' " & vbLf &
                            "    order by t1.U_OWORNO,t1.U_OpOrder" & vbLf
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid5").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' The 生产订单 column becomes a link column with object type "202".
                                CObj(oGrd.Columns.Item("生产订单")).LinkedObjectType = "202"
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid5").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                            ''Chuck BillInfo
                        ElseIf pVal.ItemUID = "F6" Then
                            ' Pane 6 shows receivable and payable invoices for the project in
                            ' SGrid6.
                            oForm.PaneLevel = 6
                            Dim strSql As String
                            ' The receivable block and the payable block each start with a summary
                            ' row (类型 应收 or 应付) and then list each document. Invoices count
                            ' positive and credit notes negative. For example, an invoice of 1130
                            ' with VAT 130 and 500 paid, together with a credit note of 226 with
                            ' VAT 26, gives a summary of 800 net, 104 VAT, 904 gross, 500 paid and
                            ' 404 unpaid. The summaries pick documents through IN, so each
                            ' document counts once. Detail rows join the document lines and use
                            ' DISTINCT, so a document whose lines carry two tax groups appears
                            ' once per group. Dates use style 102 (yyyy.mm.dd).
                            strSql = " select * from (  " & vbLf &
                            " select '应收'类型,''发票单号,''发票日期,''到期日,'' 业务伙伴编码,'' 业务伙伴名称,sum(未税金额)未税金额,sum(税额)税额,sum(含税金额)含税金额, " & vbLf &
                            " sum(已付款)已付款,sum(未付款)未付款,''税率 from ( " & vbLf &
                            " select isnull(sum(t0.DocTotal-t0.VatSum),0) 未税金额,isnull(sum(t0.VatSum),0) 税额,isnull(sum(t0.DocTotal),0) 含税金额, " & vbLf &
                            " isnull(sum(t0.PaidToDate),0) 已付款,isnull((sum(t0.DocTotal-t0.PaidToDate)),0) 未付款 " & vbLf &
                            " from OINV t0 where t0.DocEntry in (select t1.DocEntry from INV1 t1 " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "') " & vbLf &
                            " union all " & vbLf &
                            " select isnull(-sum(t0.DocTotal-t0.VatSum),0) 未税金额,isnull(-sum(t0.VatSum),0) 税额,isnull(-sum(t0.DocTotal),0) 含税金额, " & vbLf &
                            " isnull(-sum(t0.PaidToDate),0) 已付款,isnull((-sum(t0.DocTotal-t0.PaidToDate)),0) 未付款 " & vbLf &
                            " from ORIN t0 where t0.DocEntry in (select t1.DocEntry from RIN1 t1 " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "') )t1 " & vbLf &
                            " union all    " & vbLf &
                            " select distinct ''类型,t0.DocEntry 发票单号,CONVERT(varchar(100),t0.DocDate,102) 发票日期,CONVERT(varchar(100),t0.DocDueDate,102) 到期日,t0.CardCode 业务伙伴编码,t0.CardName 业务伙伴名称, " & vbLf &
                            " t0.DocTotal-t0.VatSum 未税金额,t0.VatSum 税额,t0.DocTotal 含税金额,t0.PaidToDate 已付款,t0.DocTotal-t0.PaidToDate 未付款,t2.Name 税率  " & vbLf &
                            " from OINV t0 left join INV1 t1 on t0.DocEntry=t1.DocEntry " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "' " & vbLf &
                            " union all " & vbLf &
                            " select distinct ''类型,t0.DocEntry 发票单号,CONVERT(varchar(100),t0.DocDate,102) 发票日期,CONVERT(varchar(100),t0.DocDueDate,102) 到期日,t0.CardCode 业务伙伴编码,t0.CardName 业务伙伴名称, " & vbLf &
                            " -(t0.DocTotal-t0.VatSum) 未税金额,-t0.VatSum 税额,-t0.DocTotal 含税金额,-t0.PaidToDate 已付款,-(t0.DocTotal-t0.PaidToDate) 未付款,t2.Name 税率  " & vbLf &
                            " from ORIN t0 left join RIN1 t1 on t0.DocEntry=t1.DocEntry " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "' )t1 " & vbLf &
                            " union all " & vbLf &
                            " select * from (  " & vbLf &
                            " select '应付'类型,''发票单号,''发票日期,''到期日,'' 业务伙伴编码,'' 业务伙伴名称,sum(未税金额)未税金额,sum(税额)税额,sum(含税金额)含税金额, " & vbLf &
                            " sum(已付款)已付款,sum(未付款)未付款,''税率 from ( " & vbLf &
                            " select isnull(sum(t0.DocTotal-t0.VatSum),0) 未税金额,isnull(sum(t0.VatSum),0) 税额,isnull(sum(t0.DocTotal),0) 含税金额, " & vbLf &
                            " isnull(sum(t0.PaidToDate),0) 已付款,isnull((sum(t0.DocTotal-t0.PaidToDate)),0) 未付款 " & vbLf &
                            " from OPCH t0 where t0.DocEntry in (select t1.DocEntry from pch1 t1 " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "') " & vbLf &
                            " union all " & vbLf &
                            " select isnull(-sum(t0.DocTotal-t0.VatSum),0) 未税金额,isnull(-sum(t0.VatSum),0) 税额,isnull(-sum(t0.DocTotal),0) 含税金额, " & vbLf &
                            " isnull(-sum(t0.PaidToDate),0) 已付款,isnull((-sum(t0.DocTotal-t0.PaidToDate)),0) 未付款 " & vbLf &
                            " from ORPC t0 where t0.DocEntry in (select t1.DocEntry from RPC1 t1 " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "') )t1 " & vbLf &
                            " union all    " & vbLf &
                            " select distinct ''类型,t0.DocEntry 发票单号,CONVERT(varchar(100),t0.DocDate,102) 发票日期,CONVERT(varchar(100),t0.DocDueDate,102) 到期日,t0.CardCode 业务伙伴编码,t0.CardName 业务伙伴名称, " & vbLf &
                            " t0.DocTotal-t0.VatSum 未税金额,t0.VatSum 税额,t0.DocTotal 含税金额,t0.PaidToDate 已付款,t0.DocTotal-t0.PaidToDate 未付款,t2.Name 税率  " & vbLf &
                            " from OPCH t0 left join pch1 t1 on t0.DocEntry=t1.DocEntry " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "' " & vbLf &
                            " union all " & vbLf &
                            " select distinct ''类型,t0.DocEntry 发票单号,CONVERT(varchar(100),t0.DocDate,102) 发票日期,CONVERT(varchar(100),t0.DocDueDate,102) 到期日,t0.CardCode 业务伙伴编码,t0.CardName 业务伙伴名称, " & vbLf &
                            " -(t0.DocTotal-t0.VatSum) 未税金额,-t0.VatSum 税额,-t0.DocTotal 含税金额,-t0.PaidToDate 已付款,-(t0.DocTotal-t0.PaidToDate) 未付款,t2.Name 税率  " & vbLf &
                            " from ORPC t0 left join RPC1 t1 on t0.DocEntry=t1.DocEntry " & vbLf &
                            " left join OVTG t2 on t1.VatGroup=t2.Code " & vbLf &
                            " where isnull(t1.Project,'')<>'' and t1.Project= '" & strPratCode & "' )t1  " & vbLf &
                            ""
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid6").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' The business partner code column becomes a link column with
                                ' object type "2". The summary rows leave this column empty.
                                CObj(oGrd.Columns.Item("业务伙伴编码")).LinkedObjectType = "2"
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).TitleObject.Sortable = True
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid6").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                        ElseIf pVal.ItemUID = "F7" Then
                            ' Pane 7 shows the output of the stored procedure SJ_XMSY for the
                            ' project in SGrid7.
                            oForm.PaneLevel = 7
                            Dim strSql As String
                            ' The procedure gets the escaped project code as its only argument.
                            ' The grid's columns are whatever the procedure returns, so no column
                            ' is looked up by name here.
                            strSql = " EXEC SJ_XMSY '" & strPratCode & "'" & vbLf
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid7").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).TitleObject.Sortable = True
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid7").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                        ElseIf pVal.ItemUID = "F8" Then
                            ' Pane 8 only changes the pane; no grid is refreshed for it in this
                            ' handler.
                            oForm.PaneLevel = 8
                            ''Prat Receipt List
                        ElseIf pVal.ItemUID = "F9" Then
                            ' Pane 9 lists receipt postings for the project in SGrid9.
                            oForm.PaneLevel = 9
                            Dim strSql As String
                            ' Journal entries with TransType 24 are read, keeping only the lines
                            ' that carry a non-zero debit and the project code. Each such line
                            ' gives one row. The amount column is the entry header's SysTotal, so
                            ' an entry with two matching debit lines shows its full total twice.
                            strSql = "select t0.BaseRef 收款单号,t0.RefDate 收款日期,t1.ContraAct 建设单位,t3.CardName 单位名称, " & vbLf &
                                    " t1.Account 收款科目,t2.AcctName 科目名称,t0.SysTotal 收款金额,t0.Memo 备注    " & vbLf &
                                    " from OJDT t0 left join JDT1 t1 on t0.TransId=t1.TransId    " & vbLf &
                                    " left join OACT t2 on t1.Account=t2.AcctCode  " & vbLf &
                                    " left join OCRD t3 on t1.ContraAct=t3.CardCode " & vbLf &
                                    " where t0.TransType=24 and isnull(t1.Debit,0)<>0 and t1.Project= '" & strPratCode & "'  " & vbLf
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid9").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Three link columns are set: the receipt number with type "24",
                                ' the counterpart account with "2" and the posting account with
                                ' "1".
                                CObj(oGrd.Columns.Item("收款单号")).LinkedObjectType = "24"
                                CObj(oGrd.Columns.Item("建设单位")).LinkedObjectType = "2"
                                CObj(oGrd.Columns.Item("收款科目")).LinkedObjectType = "1"
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).TitleObject.Sortable = True
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid9").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                            ''Prat Payment List
                        ElseIf pVal.ItemUID = "F10" Then
                            ' Pane 10 lists payment postings for the project in SGrid10.
                            oForm.PaneLevel = 10
                            Dim strSql As String
                            ' The mirror of the receipt query: TransType 46 and lines with a
                            ' non-zero credit. The counterpart code and name columns use quoted
                            ' aliases, because the names contain a slash.
                            strSql = "select t0.BaseRef 付款单号,t0.RefDate 付款日期,t1.ContraAct '供应商/分包方编码',t3.CardName '供应商/分包方名称', " & vbLf &
                                    " t1.Account 付款科目,t2.AcctName 科目名称,t0.SysTotal 付款金额,t0.Memo 备注" & vbLf &
                                    " from OJDT t0 left join JDT1 t1 on t0.TransId=t1.TransId    " & vbLf &
                                    " left join OACT t2 on t1.Account=t2.AcctCode  " & vbLf &
                                    " left join OCRD t3 on t1.ContraAct=t3.CardCode " & vbLf &
                                    " where t0.TransType=46 and isnull(t1.Credit,0)<>0 and t1.Project= '" & strPratCode & "'  " & vbLf
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid10").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' The link columns use type "46" for the payment number, "2" for
                                ' the counterpart and "1" for the account. The lookups use the
                                ' quoted aliases, including the slash.
                                CObj(oGrd.Columns.Item("付款单号")).LinkedObjectType = "46"
                                CObj(oGrd.Columns.Item("供应商/分包方编码")).LinkedObjectType = "2"
                                CObj(oGrd.Columns.Item("付款科目")).LinkedObjectType = "1"
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).TitleObject.Sortable = True
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid10").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                            ''Detail Production Info Page
                        ElseIf pVal.ItemUID = "F11" Then
                            ' Pane 11 lists task-list lines with their output value for the
                            ' project in SGrid11.
                            oForm.PaneLevel = 11
                            Dim strSql As String
                            ' The first row totals the project: output share = sum(U_cmptotal) /
                            ' sum(U_SumTotal) × 100. For example, 45000 / 150000 gives 30%. The
                            ' text columns of this first row are empty strings. Each task line
                            ' follows with its numbers cast to text and its own U_CmpRate with '%'
                            ' appended. Only the 产值 column stays numeric in both parts.
                            strSql = "select t0.U_PratCode 项目编号,''单元名称,'' 任务清单编码,'' 任务名称,'' 单位,'' 工程量,'' 单价,'' 合价,'' 单元数,'' 总数量,'' 总合价,  " & vbLf &
                                " cast(cast(sum(t0.U_cmptotal)/sum(t0.U_SumTotal)*100 as float) as varchar)+'%' 产值比例,sum(t0.U_cmptotal)产值 " & vbLf &
                               " from [@SJ_MMSTASK] t0    " & vbLf &
                               " where t0.U_PratCode= '" & strPratCode & "'  " & vbLf &
                               " group by t0.U_PratCode " & vbLf &
                               " union all " & vbLf &
                               " select t0.U_PratCode 项目编号,isnull(t0.U_Cell,'') 单元名称,t0.U_TaskCode 任务清单编码,t0.U_TaskName 任务名称,t0.U_unit 单位,  " & vbLf &
                               " cast(t0.U_Quantity as varchar) 工程量,cast(t0.U_Price as varchar) 单价,cast(t0.U_Total as varchar)合价,cast(t0.U_CellQty as varchar)单元数, " & vbLf &
                               " cast(t0.U_SumQty as varchar)总数量,cast(t0.U_SumTotal as varchar)总合价,cast(cast(isnull(t0.U_CmpRate,0) as float) as varchar) + '%' 产值比例,t0.U_cmptotal 产值 " & vbLf &
                               " from [@SJ_MMSTASK] t0 " & vbLf &
                               " where t0.U_PratCode= '" & strPratCode & "' " & vbLf
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid11").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid11").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                            ''Attachment
                        ElseIf pVal.ItemUID = "F12" Then
                            ' Pane 12 lists attachments in SGrid.
                            oForm.PaneLevel = 12
                            ' Attachments are stored in the SJ_Files table of the separate
                            ' SBOFiles database. They are keyed by this form's TypeEx and the
                            ' project code, so the same project under another form type shows
                            ' other files. The code is read and escaped again here rather than
                            ' reusing strPratCode.
                            Dim strSql As String = "Select FileType 文件类型, FilesName 文件名称,ImpUser 上传用户, ImpUser 上传时间, ID 位置标示 " &
                                                   " from SBOFiles..SJ_Files where ModType = '" & oForm.TypeEx & "' and PrjCode = '" & Replace(oForm.Items.Item("PratCode").Specific.String, "'", "''") & "'"
                            Dim rs_AT As DataRow() = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                            If rs_AT.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrd As SAPbouiCOM.Grid = oForm.Items.Item("SGrid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                For ColumNum As Integer = 0 To oGrd.Columns.Count - 1
                                    oGrd.Columns.Item(ColumNum).Editable = False
                                Next
                                ' CollapseLevel 1 groups the grid by its first column, so the
                                ' files are grouped under 文件类型.
                                oGrd.CollapseLevel = 1
                                oForm.Freeze(False)
                            Else
                                ' The attachment tab has its own empty-result message; the
                                ' clearing of the grid matches the other tabs.
                                GlobalObject.SboApplication.SetStatusBarMessage("当前附件无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrd As SAPbouiCOM.Grid
                                oGrd = oForm.Items.Item("SGrid").Specific
                                oGrd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrd.DataTable.Clear()
                            End If
                        End If
                    ElseIf pVal.BeforeAction = True Then
                        ' Before the main button "1" acts in add or update mode, the project code
                        ' must not be empty.
                        If pVal.ItemUID = "1" And ((oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Or (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE)) Then
                            If oForm.Items.Item("PratCode").Specific.String = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' Cancelling the bubble stops the add or update. Exit Sub skips
                                ' the rest of the handler, and the status message is shown as an
                                ' error.
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Choose-from-list results are copied into the header fields after the selection.
                ' The column names passed to Get_CHOOSE_FROM_LIST_Value must exist in the chosen
                ' object's data, and index 0 takes the first selected row.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim sObjectType As String
                    sObjectType = ""
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "CardCode" Then
                            ' Each field assignment has its own Try with an empty Catch, so a
                            ' missing value or a failed assignment for one field does not stop the
                            ' next field and shows no message.
                            Try
                                oForm.Items.Item("CardCode").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                            ' The refresh shows the new header values after the assignments.
                            oForm.Refresh()
                        ElseIf pVal.ItemUID = "USERID" Then
                            Try
                                oForm.Items.Item("USERID").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "USER_CODE", 0)
                            Catch ex As Exception
                            End Try
                            oForm.Refresh()
                        ElseIf pVal.ItemUID = "TaxCode" Then
                            If pVal.BeforeAction = False Then
                                Try
                                    ' The tax code and its name are filled from the Code and Name
                                    ' columns of the selection.
                                    oForm.Items.Item("TaxCode").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oForm.Items.Item("TaxName").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' ex.ToString includes the stack trace. This is the only error report for failures in
            ' the tab queries and grid binding.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Picks the helper by menu UID: 1282 for add, 1281 for find, and 1290, 1288, 1289 or 1291 for
    ''' navigation. The before-action and after-action passes both reach the helpers, and each
    ''' helper decides which pass it acts on. BubbleEvent is never changed here.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "1282" Then ''add new record
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then ''find record
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" _
        Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            Menu_Navigate(pVal)
        End If
    End Sub

    ''' <summary>
    ''' Runs on both passes and turns the add and find menus back on after a move between records,
    ''' undoing the disabling done by Menu_Add or Menu_Find.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm()
        oForm.EnableMenu("1282", True) ''add new record
        oForm.EnableMenu("1281", True) ''find record
    End Sub

    ''' <summary>
    ''' After find mode starts, the add menu is enabled and the find menu disabled, so find cannot
    ''' be chosen again while searching.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.ActiveForm()
            oForm.EnableMenu("1282", True) ''add new record
            oForm.EnableMenu("1281", False) ''find record
        End If
    End Sub

    ''' <summary>
    ''' After the add menu runs, the add menu is disabled and find enabled. Set_FormData then forces
    ''' add mode and pane 1 on the active form.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm()
            oForm.EnableMenu("1282", False) ''add new record
            oForm.EnableMenu("1281", True) ''find record
            Set_FormData(oForm)
        End If
    End Sub

    ''' <summary>
    ''' Creates and shows the form on the after-action pass of its opening menu. docFormXml is the
    ''' manifest resource name of the form's XML inside this assembly. The user's rights decide
    ''' whether the form opens editable in add mode or read-only with find.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)

        Dim docFormXmlDoc As XmlDocument
        Dim oForm As SAPbouiCOM.Form
        docFormXmlDoc = New XmlDocument

        ' Acting only after the menu has been handled means the form is built once per menu
        ' selection, not also on the before-action pass.
        If Not pVal.BeforeAction Then

            '---------------------------------------------------------------------------------------------
            'If there is no such form then create it
            '---------------------------------------------------------------------------------------------

            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            ' Super users skip the rights check and go straight to add mode.
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                ' Other users need the right value "F" for SJ_PRAT to get every mode and the
                ' add-mode setup. Any other value, including an empty one, gives the read-only
                ' branch.
                If PublicFun.Get_FormRight("SJ_PRAT", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    ' The form opens in OK mode. The += adds find to view in SupportedModes, so a
                    ' limited user can browse and search but cannot add or update.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The form is made visible only after the mode and menu setup, so it first appears in
            ' its final state.
            oForm.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Puts a form into add mode with pane 1 showing. The add menu is disabled while already
    ''' adding. The programmatic click on F1 goes through ItemEvent's after-action click path, which
    ''' sets PaneLevel 1 and reads PratCode, so the PratCode item must exist on the form.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        oForm.EnableMenu("1282", False) ''add new record
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Freeze(False)
    End Sub

#Region " app item status  "
    ''' <summary>
    ''' Turns the editable state of the five header fields on or off at once. The form is frozen for
    ''' the changes so it repaints once.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("PratCode").Enabled = bBoolean
        oForm.Items.Item("PratName").Enabled = bBoolean
        oForm.Items.Item("CodeType").Enabled = bBoolean
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("CardName").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub
#End Region

    ''' <summary>
    ''' After any data event of the form's business object, the pane behind WL_XL is shown and the
    ''' header is unlocked only for WddStatus values R or N. Any other value, or none, locks it.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix

        If BusinessObjectInfo.BeforeAction = False Then

            ' The form comes from BusinessObjectInfo.FormUID, so the update applies to the form
            ' whose record changed, not to the active form.
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRAT")
            Try
                oForm.Freeze(True)
                ' Clicking WL_XL runs that item's own click handling as if the user had clicked
                ' it.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' Selected.Value throws when nothing is selected in WddStatus. The empty Catch
                ' then leaves the header fields as they were.
                If (oForm.Items.Item("WddStatus").Specific.Selected.Value = "R") Or (oForm.Items.Item("WddStatus").Specific.Selected.Value = "N") Then
                    App_ItemStatus(True, oForm)
                Else
                    App_ItemStatus(False, oForm)
                End If
            Catch ex As Exception
            Finally
                ' Finally unfreezes the form on every path, including when the click or the status
                ' read fails, so the form does not stay frozen.
                oForm.Freeze(False)
            End Try

        End If
    End Sub

End Class
End Namespace
