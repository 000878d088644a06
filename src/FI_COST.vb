' Runs a period cost-calculation document on a form: it recalculates a month's costs into two line
' matrices, posts a journal entry from the account lines, and then revalues inventory from the
' item lines. User actions enter through ItemEvent (the buttons DataLoad, Operation and CostAllo)
' and through MenuEvent, while MenuEvent_FormCreate builds the form and applies user rights, and
' Set_FormData resets it to defaults. State lives in the form's data sources (the @SJ_COST header,
' @SJ_COST1 behind Mat1 and @SJ_COST2 behind Mat2) and in the header's U_Status. The buttons work
' in sequence: DataLoad needs status P, Operation sets G on a saved document that is not yet
' posted, and CostAllo needs G and sets F.
Imports System.Xml
Imports PublicClass

Namespace MMS
''' <summary>
''' Declares no fields. The handlers keep their state in the form's data sources and in the
''' database, which they reach through the SboApplication, SboCompany and Connection members used
''' below.
''' </summary>
Public Class FI_COST : Inherits BaseForm

    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a T-SQL string literal built by
    ''' concatenation; for example a'b becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function

    ''' <summary>
    ''' One dispatcher for every item event of this form: the period choose-from-list, the tab
    ''' clicks, the three action buttons and resizing. Each branch acts only after the event, when
    ''' BeforeAction is False.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oMatrix, odMatrix As SAPbouiCOM.Matrix
        Dim oDbDatasource, oDbDatasource1, oDbDatasource2 As SAPbouiCOM.DBDataSource
        Dim strSQL As String = ""
        ' The form is looked up once by FormUID, and every branch below reads its items and data
        ' sources through it.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' After a pick in the list on PostPerd, the Code value that
                ' PublicFun.Get_CHOOSE_FROM_LIST_Value returns is written as the period text. Any
                ' exception is swallowed, which leaves the field as it was.
                If pVal.BeforeAction = False And pVal.ItemUID = "PostPerd" Then
                    Try
                        oForm.Items.Item("PostPerd").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                    Catch ex As Exception
                    End Try
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' The tab buttons F1 and F2 choose which pane level of the form is shown.
                If pVal.BeforeAction = False AndAlso pVal.ItemUID = "F1" Then
                    oForm.PaneLevel = 1
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "F2" Then
                    oForm.PaneLevel = 2
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "DataLoad" Then

                    ' DataLoad reruns the period calculation and refills both matrices. Its guards
                    ' read the status from the form's data source rather than the database, and
                    ' they require status P and a chosen period.
                    oDbDatasource = oForm.DataSources.DBDataSources.Item("@SJ_COST")
                    If Trim(oDbDatasource.GetValue("U_Status", 0)) <> "P" Then
                        SboApplication.SetStatusBarMessage("只有计划状态的单据才可以进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    ElseIf Trim(oForm.Items.Item("PostPerd").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("请选选择要核算的会计期间，字段 -[期间]!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' The company connection is prepared through PublicFun.SetCompany before
                    ' recordsets are requested from SboCompany below.
                    PublicFun.SetCompany(True, SboApplication, SboCompany)
                    ' PostPerd holds a year-month text, and appending "-01" turns it into the
                    ' first day of that month; a period YYYY-MM becomes YYYY-MM-01, the only
                    ' argument passed to the procedure.
                    Dim strDate As String = Trim(oForm.Items.Item("PostPerd").Specific.String) + "-01"

                    oMatrix = oForm.Items.Item("Mat1").Specific
                    odMatrix = oForm.Items.Item("Mat2").Specific
                    oDbDatasource1 = oForm.DataSources.DBDataSources.Item("@SJ_COST1")
                    oDbDatasource2 = oForm.DataSources.DBDataSources.Item("@SJ_COST2")

                    ' oRec serves the procedure call and the four balance checks, and orec1
                    ' carries the two result sets that are copied into the data sources.
                    Dim oRec As SAPbobsCOM.Recordset, orec1 As SAPbobsCOM.Recordset
                    oRec = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    orec1 = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' If anything inside fails, including a SQL error from the procedure or a
                    ' check, the Catch clears both line sources. The Finally reloads both matrices
                    ' on every exit path. After a failed check the matrices are therefore redrawn
                    ' from unchanged sources, because the sources are cleared only once all four
                    ' checks pass.
                    Try
                        SboApplication.SetStatusBarMessage("当前操作可能需要需要几分钟，正在计算发生费用,请稍后... ...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' Executes [dbo].[SJ_Cost_GYCX] with the first day of the period. The
                        ' checks and loads after it read SJ_Cost_OIGN_Total and SJ_Cost_OJDT, so
                        ' they see those tables as this call left them.
                        strSQL = "[dbo].[SJ_Cost_GYCX] '" + SqlText(strDate) + "'"
                        oRec.DoQuery(strSQL)

                        ' First balance check. An aggregate with HAVING and no GROUP BY returns
                        ' one row only when the condition holds, so RecordCount > 0 means a
                        ' mismatch. Here the JZFee total of all groups other than '产成品' must equal
                        ' the WIPTotal of the top '产成品' row after rounding to whole units; 1000.4
                        ' against 1000.3 both round to 1000 and pass. If no such rows exist, the
                        ' sum is NULL, no row returns, and the check passes.
                        strSQL = "select Sum(JZFee) 半成品转入产品的制造费用, 
 (select top 1 WIPTotal from [SJ_Cost_OIGN_Total]  where ItemGroup = '产成品')  产品被转入半成品制造费用 
from [SJ_Cost_OIGN_Total]  where ItemGroup <> '产成品' 
having Round(Sum(JZFee),0) <> Round((select top 1 WIPTotal from [SJ_Cost_OIGN_Total]  where ItemGroup = '产成品'),0) "
                        oRec.DoQuery(strSQL)
                        If oRec.RecordCount > 0 Then
                            SboApplication.SetStatusBarMessage("半成品转入产成品的制造费用异常!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Second check, again over the non-'产成品' rows. The sum of the seven fee
                        ' columns ManFee, JJMFee, SDFee, ZJFee, WXFee, OTFee and ZLFee, with NULL
                        ' counted as 0, must round to the same whole number as Sum(JZFee) +
                        ' Sum(CGFee). Fees totalling 5000 against JZFee 3000 and CGFee 2000 pass.
                        strSQL = "select Sum(Isnull(ManFee,0)) + Sum(Isnull(JJMFee,0)) + Sum(Isnull(SDFee,0))  
	+ Sum(Isnull(ZJFee,0))  + Sum(Isnull(WXFee,0)) + Sum(Isnull(OTFee,0)) + Sum(Isnull(ZLFee,0))  半成品所有费用累计  
	,Sum(JZFee) + Sum(CGFee) '半成品转入库存商品+转出销售成本'  
from [SJ_Cost_OIGN_Total]   
where ItemGroup <> '产成品'  
having Round(Sum(Isnull(ManFee,0)) + Sum(Isnull(JJMFee,0)) + Sum(Isnull(SDFee,0))   
	+ Sum(Isnull(ZJFee,0))  + Sum(Isnull(WXFee,0)) + Sum(Isnull(OTFee,0)) + Sum(Isnull(ZLFee,0)),0)   <> Round(Sum(JZFee) + Sum(CGFee),0) "
                        oRec.DoQuery(strSQL)
                        If oRec.RecordCount > 0 Then
                            SboApplication.SetStatusBarMessage("半成品的所有费用累计不等于重估费用和结转费用!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Third check, over the '产成品' rows only: their seven fee sums plus the
                        ' group's WIPTotal must match Sum(JZFee) + Sum(CGFee) after rounding. The
                        ' WIPTotal subquery uses select distinct, so if those rows carry more than
                        ' one distinct WIPTotal, SQL Server raises an error and control goes to
                        ' the Catch instead of to a mismatch message.
                        strSQL = "select Sum(Isnull(ManFee,0)) + Sum(Isnull(JJMFee,0)) + Sum(Isnull(SDFee,0)) + Sum(Isnull(ZJFee,0))   
			+ Sum(Isnull(WXFee,0)) + Sum(Isnull(OTFee,0)) + Sum(Isnull(ZLFee,0)) +  
			(select distinct WIPTotal from [SJ_Cost_OIGN_Total] where ItemGroup = '产成品' )  
										'半成品所有费用累计,包含半成品转入制造费用' 
	,Sum(JZFee) + Sum(CGFee) '成品转入库存商品+转出销售成本' 
from [SJ_Cost_OIGN_Total]  
where ItemGroup = '产成品' 
having Round(Sum(Isnull(ManFee,0)) + Sum(Isnull(JJMFee,0)) + Sum(Isnull(SDFee,0)) + Sum(Isnull(ZJFee,0))   
			+ Sum(Isnull(WXFee,0)) + Sum(Isnull(OTFee,0)) + Sum(Isnull(ZLFee,0))+  
			(select distinct WIPTotal from [SJ_Cost_OIGN_Total] where ItemGroup = '产成品' ) ,0) 
			<> Round(Sum(JZFee) + Sum(CGFee),0) "
                        oRec.DoQuery(strSQL)
                        If oRec.RecordCount > 0 Then
                            SboApplication.SetStatusBarMessage("产成品的重估费用+结转销售成本费用 不等于 所有费用 +  结转半成品制造费用!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Fourth check, across all rows. The seven fee sums must round to the same
                        ' whole number as Sum(Total) from SJ_COST_OJDT, and the difference of the
                        ' two rounded values must be exactly 0. Fees of 12000.6 round to 12001, a
                        ' journal total of 12000.9 also rounds to 12001, and the check passes.
                        strSQL = "select Sum(Isnull(ManFee,0)) + Sum(Isnull(JJMFee,0)) + Sum(Isnull(SDFee,0)) + Sum(Isnull(ZJFee,0))    
	 + Sum(Isnull(WXFee,0)) + Sum(Isnull(ZLFee,0)) + Sum(Isnull(OTFee,0))  '所有半成品、产成品费用总计'   
 , (select Sum(Total) from SJ_COST_OJDT)  '制造费用总计,不包含：直接原材料、制造费用、在制品差异'   
from [SJ_Cost_OIGN_Total]    
having Round(Sum(Isnull(ManFee,0)) + Sum(Isnull(JJMFee,0)) + Sum(Isnull(SDFee,0)) + Sum(Isnull(ZJFee,0)) + Sum(Isnull(ZLFee,0))   
	 + Sum(Isnull(WXFee,0)) + Sum(Isnull(OTFee,0)),0) - Round((select Sum(Total) from SJ_COST_OJDT),0)  <> 0 "
                        oRec.DoQuery(strSQL)
                        If oRec.RecordCount > 0 Then
                            SboApplication.SetStatusBarMessage("所有费用与凭证费用不一致!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Account-level rows. The loop below reads these seven columns by
                        ' position, Fields.Item(0) to (6), so the select order must match its
                        ' SetValue order. NULLs become '' or 0 before they reach SetValue.
                        strSQL = "select	isnull([CostCenter],'') 车间, 
		isnull([CostType],'') 成本类型, 
		isnull([AcctCode],'') 科目代码, 
		isnull([AcctName],'') 科目名称, 
		isnull([Debit],0) 期间借方发生额, 
		isnull([Credit],0) 期间贷方发生额, 
		isnull([Total],0)期末借方余额   
from [SJ_Cost_OJDT] "
                        orec1.DoQuery(strSQL)
                        ' Both line sources are emptied only at this point, after all four checks
                        ' passed, so a failed check leaves the previous lines in place.
                        oDbDatasource1.Clear()
                        oDbDatasource2.Clear()
                        ' An empty SJ_Cost_OJDT result stops the load with both sources cleared.
                        ' Item rows are fetched only when account rows exist.
                        If orec1.RecordCount > 0 Then
                            Dim i As Integer = 0
                            orec1.MoveFirst()
                            ' Each row is inserted at index i with Visorder set to i + 1, so three
                            ' result rows fill indexes 0, 1 and 2 with Visorder 1, 2 and 3. The
                            ' progress message shows the same 1-based position against
                            ' RecordCount.
                            While Not (orec1.EoF)
                                SboApplication.SetStatusBarMessage("正在加载运算结果,请稍后... ...!  - [" + (i + 1).ToString + "/" + orec1.RecordCount.ToString + "]", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oDbDatasource1.InsertRecord(i)
                                oDbDatasource1.SetValue("Visorder", i, CStr(i + 1))
                                oDbDatasource1.SetValue("U_WorkShop", i, orec1.Fields.Item(0).Value)
                                oDbDatasource1.SetValue("U_CostType", i, orec1.Fields.Item(1).Value)
                                oDbDatasource1.SetValue("U_AcctCode", i, orec1.Fields.Item(2).Value)
                                oDbDatasource1.SetValue("U_AcctName", i, orec1.Fields.Item(3).Value)
                                oDbDatasource1.SetValue("U_BalanceND", i, orec1.Fields.Item(4).Value)
                                oDbDatasource1.SetValue("U_BalanceNC", i, orec1.Fields.Item(5).Value)
                                oDbDatasource1.SetValue("U_BalanceNM", i, orec1.Fields.Item(6).Value)
                                orec1.MoveNext()
                                i += 1
                            End While

                            ' A fresh recordset replaces orec1 before the item query, so the
                            ' second result set does not reuse the cursor of the first.
                            orec1 = Nothing
                            orec1 = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' Item-level rows with 29 columns, read by position as Fields.Item(0)
                            ' to (28). The commented-out CHFee line is not a column, so ZLFee is
                            ' index 27 and ItemGroup is index 28. Adding, removing or reordering a
                            ' column here shifts every later index in the loop below.
                            strSQL = "SELECT isnull([ItemCode],'')  '物料代码' 
      ,Isnull([ItemName],'')  '物料名称' 
      ,Isnull([IssQty],0)    '从当月入库的发出数' 
      ,Isnull([WIPQty],0)    '产成品的半成品发料数' 
      ,Isnull([Rate],0)      '产成品数占比' 
      ,Isnull([Qty] ,0)      '生产成品入库箱量' 
      ,Isnull([CmpltQty],0)  '生产成品入库包数' 
      ,Isnull([EOnhand] ,0)  '期末库存' 
      ,Isnull([BOnhand] ,0)  '期初库存' 
      ,Isnull([IOnhand] ,0)  '当月出入库合计' 
      ,Isnull([YOnhand] ,0)  '异常出入库合计' 
      ,Isnull([NowOnhand],0) '当前核算库存' 
      ,Isnull([ManFee] ,0)   '直接人工费' 
      ,Isnull([JJMFee] ,0)   '间接人工费' 
      ,Isnull([SDFee] ,0)    '水电费' 
      ,Isnull([ZJFee] ,0)    '折旧费' 
      ,Isnull([WXFee] ,0)    '维修费' 
      ,Isnull([OTFee] ,0)    '其它费' 
      ,Isnull([Total] ,0)    '费用合计' 
      ,Isnull([Price] ,0)    '制造费用单价' 
      ,Isnull([WIPPrice],0)  '分摊到产成品的半成品制造费单价' 
      ,Isnull([WIPTotal],0)  '分摊到产成品的半成品制造费总计' 
      ,Isnull([AvgPrice],0)  '制造费用单价+半成品制造费用单价' 
      ,Isnull([MatPrice],0)  '结转前系统成本' 
      ,Isnull([EndPrice],0)  '最终核算成本' 
      ,Isnull([CGFee] ,0)    '需结转库存商品总计' 
      ,Isnull([JZFee],0)     '需结转销售成本总计' 
      --,Isnull([CHFee] ,0)    '需冲回销售成本费用总计' 
      ,Isnull([ZLFee] ,0)    '租赁费用' 
      ,Isnull([ItemGroup] ,0)    '物料组' 
  FROM [SJ_Cost_OIGN_Total]  "

                            orec1.DoQuery(strSQL)
                            If orec1.RecordCount > 0 Then
                                i = 0
                                orec1.MoveFirst()
                                While Not (orec1.EoF)
                                    SboApplication.SetStatusBarMessage("分摊完成正在加载,请稍后... ...!  - [" + (i + 1).ToString + "/" + orec1.RecordCount.ToString + "]", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' Several values land under other names: AvgPrice (22) goes to
                                    ' U_CostOneP, MatPrice (23) to U_CostOneB, EndPrice (24) to
                                    ' U_CostItem and CGFee (25) to U_CostItemF. CostAllo later
                                    ' revalues by U_CostItemF and selects lines where U_CostItem
                                    ' equals U_CostOneB, so these pairings decide what it posts.
                                    oDbDatasource2.InsertRecord(i)
                                    oDbDatasource2.SetValue("Visorder", i, CStr(i + 1))
                                    oDbDatasource2.SetValue("U_ItemCode", i, orec1.Fields.Item(0).Value)
                                    oDbDatasource2.SetValue("U_ItemName", i, orec1.Fields.Item(1).Value)
                                    oDbDatasource2.SetValue("U_DurstQty", i, orec1.Fields.Item(2).Value)
                                    oDbDatasource2.SetValue("U_DTpacks", i, orec1.Fields.Item(3).Value)
                                    oDbDatasource2.SetValue("U_AccoPack", i, orec1.Fields.Item(4).Value)
                                    oDbDatasource2.SetValue("U_BoxQty", i, orec1.Fields.Item(5).Value)
                                    oDbDatasource2.SetValue("U_CmpltQty", i, orec1.Fields.Item(6).Value)
                                    oDbDatasource2.SetValue("U_EOnhand", i, orec1.Fields.Item(7).Value)
                                    oDbDatasource2.SetValue("U_BOnhand", i, orec1.Fields.Item(8).Value)
                                    oDbDatasource2.SetValue("U_IOnhand", i, orec1.Fields.Item(9).Value)
                                    oDbDatasource2.SetValue("U_YOnhand", i, orec1.Fields.Item(10).Value)
                                    oDbDatasource2.SetValue("U_NowOnhand", i, orec1.Fields.Item(11).Value)
                                    oDbDatasource2.SetValue("U_ManFee", i, orec1.Fields.Item(12).Value)
                                    oDbDatasource2.SetValue("U_JJMFee", i, orec1.Fields.Item(13).Value)
                                    oDbDatasource2.SetValue("U_SDFee", i, orec1.Fields.Item(14).Value)
                                    oDbDatasource2.SetValue("U_ZJFee", i, orec1.Fields.Item(15).Value)
                                    oDbDatasource2.SetValue("U_WXFee", i, orec1.Fields.Item(16).Value)
                                    oDbDatasource2.SetValue("U_OTFee", i, orec1.Fields.Item(17).Value)
                                    oDbDatasource2.SetValue("U_CostSum", i, orec1.Fields.Item(18).Value)
                                    oDbDatasource2.SetValue("U_QBY1", i, orec1.Fields.Item(19).Value)
                                    oDbDatasource2.SetValue("U_WIPPrice", i, orec1.Fields.Item(20).Value)
                                    oDbDatasource2.SetValue("U_WorkSum", i, orec1.Fields.Item(21).Value)
                                    oDbDatasource2.SetValue("U_CostOneP", i, orec1.Fields.Item(22).Value)
                                    oDbDatasource2.SetValue("U_CostOneB", i, orec1.Fields.Item(23).Value)
                                    oDbDatasource2.SetValue("U_CostItem", i, orec1.Fields.Item(24).Value)
                                    oDbDatasource2.SetValue("U_CostItemF", i, orec1.Fields.Item(25).Value)
                                    oDbDatasource2.SetValue("U_JZFee", i, orec1.Fields.Item(26).Value)
                                    oDbDatasource2.SetValue("U_ZLFee", i, orec1.Fields.Item(27).Value)
                                    oDbDatasource2.SetValue("U_ItemGroup", i, orec1.Fields.Item(28).Value)
                                    orec1.MoveNext()
                                    i += 1
                                End While

                            Else
                                ' With account rows present but no item rows, both sources are
                                ' still cleared and the load stops.
                                oDbDatasource1.Clear()
                                oDbDatasource2.Clear()
                                SboApplication.SetStatusBarMessage("无法获取要结转的当期费用，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            oDbDatasource1.Clear()
                            oDbDatasource2.Clear()
                            SboApplication.SetStatusBarMessage("无法获取要结转的当期费用，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' The matrices are redrawn from the filled sources before the success
                        ' message.
                        oMatrix.LoadFromDataSource()
                        odMatrix.LoadFromDataSource()
                        SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Catch ex As Exception
                        ' On an exception both sources are cleared and its message shown. The Exit
                        ' Sub still passes through the Finally, which redraws the now empty
                        ' matrices.
                        oDbDatasource1.Clear()
                        oDbDatasource2.Clear()
                        SboApplication.SetStatusBarMessage("计算失败！" + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Finally
                        oMatrix.LoadFromDataSource()
                        odMatrix.LoadFromDataSource()
                    End Try

                    ' Loaded rows change the form's data, so a form in OK mode is switched to
                    ' update mode, which lets the user save the lines. Operation and CostAllo
                    ' refuse to run until the form is back in OK mode.
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If

                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Operation" Then

                    ' Operation posts a single journal entry from the account lines. It requires
                    ' OK mode, so the lines it reads carry no unsaved edits, and it also requires
                    ' a posting date and a transfer account on the header.
                    oDbDatasource1 = oForm.DataSources.DBDataSources.Item("@SJ_COST1")
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    If Trim(oForm.Items.Item("TaxDate").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("过账日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False : Exit Sub
                    End If
                    If Trim(oForm.Items.Item("AcctCode").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("结转科目不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' A document already at G or F has its journal entry. Stopping here keeps a
                    ' second entry from being posted for it.
                    strSQL = "select DocNum from  [@SJ_COST] where   DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "' AND  U_Status IN (N'G', N'F') "
                    Dim oRows As DataRow() = PublicFun.Get_DataRow(strSQL, Connection, "")
                    If oRows.Length > 0 Then
                        SboApplication.SetStatusBarMessage("此单据已过账,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' Status C or a CANCELED flag of Y also blocks posting. Both checks query
                    ' [@SJ_COST] by DocNum instead of trusting the form's copy of the status.
                    strSQL = "select  DocNum from  [@SJ_COST] where   DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "' AND  (U_Status = N'C' OR  CANCELED = N'Y') "
                    oRows = PublicFun.Get_DataRow(strSQL, Connection, "")
                    If oRows.Length > 0 Then
                        SboApplication.SetStatusBarMessage("此单据已取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False : Exit Sub
                    End If

                    ' Zero rows, or one row with an empty U_AcctCode (a blank matrix row), counts
                    ' as no account data. With two or more rows nothing is checked here, and
                    ' blank-account rows are skipped in the loop below.
                    If oDbDatasource1.Size = 0 Then
                        SboApplication.SetStatusBarMessage("未发现有效的 明细科目，请先查询加载科目数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    ElseIf oDbDatasource1.Size = 1 Then
                        If Trim(oDbDatasource1.GetValue("U_AcctCode", 0)) = "" Then
                            SboApplication.SetStatusBarMessage("未发现有效的 明细科目，请先查询加载科目数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If

                    PublicFun.SetCompany(True, SboApplication, SboCompany)
                    ' The form's DocDate goes to the entry's TaxDate and the form's TaxDate to its
                    ' ReferenceDate. The memo carries the document number, which ties the entry to
                    ' this cost document.
                    Dim oPV As SAPbobsCOM.JournalEntries = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oJournalEntries)
                    Dim Sum As Double = 0
                    oPV.TaxDate = oForm.Items.Item("DocDate").Specific.String
                    oPV.ReferenceDate = oForm.Items.Item("TaxDate").Specific.String
                    oPV.Memo = "成本核算 - 自动过账 核算编号[" + Trim(oForm.Items.Item("DocNum").Specific.String) + "]"
                    Dim i As Integer = 0
                    ' Each line with an account and a non-zero U_BalanceNM becomes a credit of
                    ' that amount on its own account, and VB converts the string from GetValue for
                    ' the comparison and the sum. The amounts add up into one balancing debit on
                    ' the header's AcctCode. Balances of 100, 0 and -30 give credits of 100 and
                    ' -30, skip the zero row, and leave Sum = 70, so one debit of 70 follows.
                    For i = 0 To oDbDatasource1.Size - 1
                        SboApplication.SetStatusBarMessage("正在创建分录 - [" + (i + 1).ToString + "/" + oDbDatasource1.Size.ToString + "]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        If Trim(oDbDatasource1.GetValue("U_AcctCode", i)) <> "" Then
                            If oDbDatasource1.GetValue("U_BalanceNM", i) <> 0 Then
                                oPV.Lines.AccountCode = Trim(oDbDatasource1.GetValue("U_AcctCode", i))
                                oPV.Lines.Credit = oDbDatasource1.GetValue("U_BalanceNM", i)
                                oPV.Lines.Add()
                                Sum += oDbDatasource1.GetValue("U_BalanceNM", i)
                            End If
                        End If
                    Next
                    ' If every balance was zero or empty, no debit line is added.
                    If Sum <> 0 Then
                        oPV.Lines.AccountCode = Trim(oForm.Items.Item("AcctCode").Specific.String)
                        oPV.Lines.Debit = Sum
                        oPV.Lines.Add()
                    End If

                    ' A non-zero return from Add means the DI API rejected the entry. GetLastError
                    ' supplies the text, and the header status is left unchanged.
                    If oPV.Add <> 0 Then
                        Dim nErr As Integer
                        Dim errMsg As String = ""
                        SboCompany.GetLastError(nErr, errMsg)
                        SboApplication.MessageBox("创建日记账分录失败!  " + errMsg, 1, "Ok", "", "")
                        Exit Sub
                    Else
                        Dim JrnId As String = ""
                        ' GetNewObjectCode returns the key of the entry just added. It is stored
                        ' in U_JourEnt with status G, which CostAllo requires and which makes this
                        ' branch refuse a second run.
                        SboCompany.GetNewObjectCode(JrnId)

                        strSQL = "UPDATE [@SJ_COST] SET U_Status = 'G' ,U_JourEnt = '" + JrnId + "' WHERE  DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "'"
                        PublicFun.RecordSet(strSQL, Connection, "")
                        SboApplication.ActivateMenuItem("1304")
                        SboApplication.MessageBox("过账完毕！", 1, "Ok", "", "")
                    End If
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "CostAllo" Then
                    ' CostAllo revalues the item lines, posts a reversal entry and adjusts
                    ' zero-stock items inside one DI transaction. The header checks match
                    ' Operation's. The first status query then stops any status other than G, and
                    ' the F and cancel queries repeat the guard for those cases.
                    oDbDatasource2 = oForm.DataSources.DBDataSources.Item("@SJ_COST2")
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    If Trim(oForm.Items.Item("TaxDate").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("过账日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(oForm.Items.Item("AcctCode").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("结转科目不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    strSQL = "select DocNum from  [@SJ_COST] where   DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "' AND  U_Status <> N'G' "
                    Dim oRows As DataRow() = PublicFun.Get_DataRow(strSQL, Connection, "")
                    If oRows.Length > 0 Then
                        SboApplication.SetStatusBarMessage("请先进行费用结转，再执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    strSQL = "select DocNum from  [@SJ_COST] where   DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "' AND  U_Status = N'F' "
                    oRows = PublicFun.Get_DataRow(strSQL, Connection, "")
                    If oRows.Length > 0 Then
                        SboApplication.SetStatusBarMessage("此单据已重估,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    strSQL = "select  DocNum from  [@SJ_COST] where   DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "' AND  (U_Status = N'C' OR  CANCELED = N'Y') "
                    oRows = PublicFun.Get_DataRow(strSQL, Connection, "")
                    If oRows.Length > 0 Then
                        SboApplication.SetStatusBarMessage("此单据已取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' The same emptiness rule as in Operation, this time keyed on U_ItemCode.
                    If oDbDatasource2.Size = 0 Then
                        SboApplication.SetStatusBarMessage("未发现有效的 明细科目，请先查询加载科目数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    ElseIf oDbDatasource2.Size = 1 Then
                        If Trim(oDbDatasource2.GetValue("U_ItemCode", 0)) = "" Then
                            SboApplication.SetStatusBarMessage("未发现有效的 明细科目，请先查询加载科目数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If

                    PublicFun.SetCompany(True, SboApplication, SboCompany)
                    Dim oRec As SAPbobsCOM.Recordset
                    oRec = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                    ' The revaluation, the reversal entry, the status update through oRec, and the
                    ' receipt and issue documents are committed only at EndTransaction below. A
                    ' failed Add rolls them all back before its Exit Sub.
                    SboCompany.StartTransaction()
                    ' Selects this document's item lines with zero closing stock (U_EOnhand = 0),
                    ' an item code starting with '0' and U_CostItem equal to U_CostOneB. Each row
                    ' carries CostItem = U_CostOneB + U_CostOneP, with NULL as 0, and the form's
                    ' DocDate text cut to at most 10 characters, which becomes the batch prefix.
                    ' This list feeds the goods receipt.
                    strSQL = "select U_ItemCode,Convert(nvarchar(10),'" & SqlText(oForm.Items.Item("DocDate").Specific.String) & "' ,112) DocDate, Isnull(U_CostOneB,0) + Isnull(U_CostOneP,0) CostItem  from [@SJ_COST2] t1 left join [@SJ_COST] t2 on t1.DocEntry = t2.DocEntry  " & Chr(10) & " where t2.DocNum = '" & SqlText(oForm.Items.Item("DocNum").Specific.String) & "' and U_EOnhand = 0 and Left(t1.U_ItemCode,1) = '0' and U_CostItem = U_CostOneB "
                    Dim spitemcode As DataRow() = PublicFun.Get_DataRow(strSQL, Connection, "")

                    ' The same filter again; this list feeds the goods issue. Both lists are read
                    ' before any document is added, so the later U_CostItem update cannot change
                    ' them.
                    strSQL = "select U_ItemCode,Convert(nvarchar(10),'" & SqlText(oForm.Items.Item("DocDate").Specific.String) & "' ,112) DocDate, Isnull(U_CostOneB,0) + Isnull(U_CostOneP,0) CostItem from [@SJ_COST2] t1 left join [@SJ_COST] t2 on t1.DocEntry = t2.DocEntry  " & Chr(10) & " where t2.DocNum = '" & SqlText(oForm.Items.Item("DocNum").Specific.String) & "' and U_EOnhand = 0 and Left(t1.U_ItemCode,1) = '0'  and U_CostItem = U_CostOneB  "
                    Dim spitemcode1 As DataRow() = PublicFun.Get_DataRow(strSQL, Connection, "")

                    Try
                        Dim ZBFee As Double = 0
                        Dim oMR As SAPbobsCOM.MaterialRevaluation
                        oMR = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMaterialRevaluation)
                        ' The form's DocDate goes to the revaluation's TaxDate and the form's
                        ' TaxDate to its DocDate. The journal memo comes from MareMemo, and
                        ' RevalType is set to "M".
                        oMR.TaxDate = oForm.Items.Item("DocDate").Specific.String
                        oMR.DocDate = oForm.Items.Item("TaxDate").Specific.String
                        oMR.RevalType = "M"
                        oMR.JournalMemo = Trim(oForm.Items.Item("MareMemo").Specific.String)
                        Dim Sum As Double = 0
                        Dim i As Integer = 0

                        ' Each item with a code and a non-zero U_CostItemF (the CGFee value that
                        ' DataLoad stored) becomes one revaluation line of quantity 1, with that
                        ' amount as DebitCredit and AcctCode as both the increment and the
                        ' decrement account. Sum keeps the signed total, so lines of +50 and -20
                        ' give 30.
                        For i = 0 To oDbDatasource2.Size - 1
                            SboApplication.SetStatusBarMessage("正在创建重估分录 - [" + (i + 1).ToString + "/" + oDbDatasource2.Size.ToString + "]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            If Trim(oDbDatasource2.GetValue("U_ItemCode", i)) <> "" Then
                                If oDbDatasource2.GetValue("U_CostItemF", i) <> 0 Then
                                    Sum += oDbDatasource2.GetValue("U_CostItemF", i)
                                    oMR.Lines.ItemCode = Trim(oDbDatasource2.GetValue("U_ItemCode", i))
                                    oMR.Lines.Quantity = 1
                                    oMR.Lines.DebitCredit = oDbDatasource2.GetValue("U_CostItemF", i)
                                    oMR.Lines.RevaluationIncrementAccount = Trim(oForm.Items.Item("AcctCode").Specific.String)
                                    oMR.Lines.RevaluationDecrementAccount = Trim(oForm.Items.Item("AcctCode").Specific.String)
                                    oMR.Lines.Add()
                                End If
                            End If
                        Next

                        ' The revaluation is added only when the signed total is positive. Lines
                        ' of +50 and -80 total -30, so no revaluation document is added, while the
                        ' rest of the branch still runs. A failed Add rolls back the transaction,
                        ' and nothing from this click is kept.
                        If Sum > 0 Then
                            If oMR.Add <> 0 Then
                                Dim nErr As Integer
                                Dim errMsg As String = ""
                                SboCompany.GetLastError(nErr, errMsg)
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                SboApplication.MessageBox("创建重估分录失败!  " + errMsg, 1, "Ok", "", "")
                                Exit Sub
                            End If
                        End If

                        ' ReavID is read with GetNewObjectCode right after the revaluation step
                        ' and is stored as U_MareDoc by both status updates below.
                        Dim ReavID As String = ""
                        Dim strSQL1 As String = ""
                        Dim JZFeeSum As Double = 0
                        SboCompany.GetNewObjectCode(ReavID)
                        ' Totals JZFee for the '产成品' group. With one group in the WHERE and
                        ' grouping by ItemGroup, it returns at most one row, and only when the
                        ' total is positive.
                        strSQL1 = "select	ItemGroup 物料组, 
		Sum(Isnull([JZFee],0)) 结转金额  
from [SJ_Cost_OIGN_Total] where ItemGroup = '产成品'  
Group by ItemGroup 
having Sum(Isnull([JZFee],0)) > 0  "

                        RecordSet = PublicFun.Get_DataRow(strSQL1, Connection, "")
                        If RecordSet.Length > 0 Then
                            ' The reversal entry debits "6401" with each row's amount, adds those
                            ' amounts into JZFeeSum, and then credits "500110" with JZFeeSum. A
                            ' total of 1200 gives a debit of 1200 and a credit of 1200.
                            Dim oPV As SAPbobsCOM.JournalEntries = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oJournalEntries)
                            oPV.TaxDate = oForm.Items.Item("DocDate").Specific.String
                            oPV.ReferenceDate = oForm.Items.Item("TaxDate").Specific.String
                            oPV.Memo = "成本核算 - 成本冲销 核算编号[" + Trim(oForm.Items.Item("DocNum").Specific.String) + "]"
                            Dim k As Integer
                            For k = 0 To RecordSet.Length - 1
                                If RecordSet(k).Item("结转金额") <> 0 Then
                                    oPV.Lines.AccountCode = "6401"
                                    oPV.Lines.Debit = RecordSet(k).Item("结转金额")
                                    oPV.Lines.Add()
                                    JZFeeSum += RecordSet(k).Item("结转金额")
                                End If
                            Next

                            oPV.Lines.AccountCode = "500110"
                            oPV.Lines.Credit = JZFeeSum
                            oPV.Lines.Add()
                            ' A failure here rolls back everything, including the revaluation
                            ' added earlier in this transaction.
                            If oPV.Add <> 0 Then
                                Dim nErr As Integer
                                Dim errMsg As String = ""
                                SboCompany.GetLastError(nErr, errMsg)
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                SboApplication.MessageBox("创建日记账分录失败!  " + errMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else
                                Dim JrnId As String = ""
                                SboCompany.GetNewObjectCode(JrnId)

                                ' JrnId is the reversal entry's key. Status F stops any later
                                ' CostAllo run at the checks above.
                                strSQL = "UPDATE [@SJ_COST] SET U_Status = 'F' ,U_MareDoc = '" + ReavID + "' ,U_RevDoc = '" + JrnId + "' WHERE  DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "'"
                                oRec.DoQuery(strSQL)

                                If spitemcode.Length > 0 Then
                                    Dim oInveDoc As SAPbobsCOM.Documents
                                    oInveDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                                    ' The goods receipt has one line per selected item, with
                                    ' quantity 1 at price CostItem and offset account "6999". Each
                                    ' line has one batch of quantity 1 named from the date text
                                    ' plus "-999", so date text D gives batch D-999.
                                    oInveDoc.PaymentGroupCode = "1"
                                    oInveDoc.DocDate = oForm.Items.Item("DocDate").Specific.String
                                    Dim j As Integer
                                    For j = 0 To spitemcode.Length - 1
                                        oInveDoc.Lines.ItemCode = spitemcode(j).Item("U_ItemCode")
                                        oInveDoc.Lines.Quantity = 1
                                        oInveDoc.Lines.Price = spitemcode(j).Item("CostItem")
                                        oInveDoc.Lines.AccountCode = "6999"
                                        oInveDoc.Lines.BatchNumbers.Quantity = 1
                                        oInveDoc.Lines.BatchNumbers.BatchNumber = spitemcode(j).Item("DocDate") + "-999"
                                        oInveDoc.Lines.Add()
                                    Next
                                    If oInveDoc.Add <> 0 Then
                                        Dim nErr As Integer
                                        Dim errMsg As String = ""
                                        SboCompany.GetLastError(nErr, errMsg)
                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        SboApplication.MessageBox(errMsg, 1, "Ok", "", "")
                                        Exit Sub
                                    End If
                                End If

                                If spitemcode1.Length > 0 Then
                                    Dim oInveDoc As SAPbobsCOM.Documents
                                    ' The goods issue is built from the second list: each item
                                    ' with quantity 1 from the same batch name, offset to "6999",
                                    ' with no price set.
                                    oInveDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
                                    oInveDoc.PaymentGroupCode = "1"
                                    oInveDoc.DocDate = oForm.Items.Item("DocDate").Specific.String
                                    Dim j As Integer
                                    For j = 0 To spitemcode1.Length - 1
                                        oInveDoc.Lines.ItemCode = spitemcode1(j).Item("U_ItemCode")
                                        oInveDoc.Lines.Quantity = 1
                                        oInveDoc.Lines.AccountCode = "6999"
                                        oInveDoc.Lines.BatchNumbers.Quantity = 1
                                        oInveDoc.Lines.BatchNumbers.BatchNumber = spitemcode1(j).Item("DocDate") + "-999"
                                        oInveDoc.Lines.Add()
                                    Next
                                    If oInveDoc.Add <> 0 Then
                                        Dim nErr As Integer
                                        Dim errMsg As String = ""
                                        SboCompany.GetLastError(nErr, errMsg)
                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        SboApplication.MessageBox(errMsg, 1, "Ok", "", "")
                                        Exit Sub
                                    End If
                                End If

                                If spitemcode1.Length > 0 Or spitemcode.Length > 0 Then
                                    ' The lines just processed get U_CostItem = U_CostOneB +
                                    ' U_CostOneP, keyed by the header's DocEntry with the same
                                    ' filter. Once U_CostOneP is non-zero, they no longer satisfy
                                    ' U_CostItem = U_CostOneB and drop out of that filter.
                                    strSQL = "update [@SJ_COST2] set U_CostItem = Isnull(U_CostOneB,0) + Isnull(U_CostOneP,0)   " & Chr(10) & " where DocEntry = '" & SqlText(Trim(oForm.DataSources.DBDataSources.Item("@SJ_COST").GetValue("DocEntry", 0))) & "' and U_EOnhand = 0 and Left(U_ItemCode,1) = '0'  and U_CostItem = U_CostOneB  "
                                    PublicFun.Get_DataRow(strSQL, Connection, "")
                                End If

                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                SboApplication.ActivateMenuItem("1304")
                                SboApplication.MessageBox("库存成本重估完毕！", 1, "Ok", "", "")
                            End If

                        Else
                            ' Without a positive '产成品' JZFee total, no reversal, receipt or issue
                            ' is created. Only status F and the revaluation key are written before
                            ' the commit.
                            strSQL = "UPDATE [@SJ_COST] SET U_Status = 'F' ,U_MareDoc = '" + ReavID + "' WHERE  DocNum = '" + SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) + "'"
                            oRec.DoQuery(strSQL)
                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                            SboApplication.ActivateMenuItem("1304")
                            SboApplication.MessageBox("库存成本重估完毕！", 1, "Ok", "", "")
                        End If
                    Catch ex As Exception
                        ' InTransaction is checked because the exception can come after the
                        ' commit, when no transaction is open anymore.
                        If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        SboApplication.MessageBox(ex.Message, 1, "Ok", "", "")
                    End Try

                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                oForm = SboApplication.Forms.Item(FormUID)
                If pVal.BeforeAction = False And oForm.Visible = True Then
                    ' RECT is stretched to frame Mat1, with width = Mat1.Left - RECT.Left +
                    ' Mat1.Width + 5. With RECT at left 10 and Mat1 at left 20 and width 500, RECT
                    ' becomes 515 wide and ends 5 pixels past Mat1's right edge. The height
                    ' follows the same pattern with a 10-pixel margin, and the whole step runs
                    ' only while the form is visible.
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                End If
        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            ' After any of the menus 1288 to 1291, both 1281 and 1282 are enabled.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                ' After 1282, that menu is disabled, 1281 is enabled, and Set_FormData fills in
                ' the defaults; the 1281 branch reverses the two.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then '添加行
                oForm = SboApplication.Forms.ActiveForm
                ' A row is added to Mat1 through PublicFun.Menu_Add_MatrixRow with the AcctCode
                ' column.
                PublicFun.Menu_Add_MatrixRow("@SJ_COST1", "Mat1", oForm, "AcctCode", "")
            ElseIf pVal.MenuUID = "1293" Then  'Delete
                oForm = SboApplication.Forms.ActiveForm
                ' The user confirms before the delete runs. The empty Then branch lets the event
                ' continue, while "no" sets BubbleEvent False and the row stays. The actual
                ' removal happens in the after-action pass.
                If pVal.BeforeAction = True Then
                    If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                Else
                    PublicClass.PublicFun.Menu_Del_MatRow("@SJ_COST1", "Mat1", oForm, "U_AcctCode", "")
                End If

            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Before the menu action, the form is built from the embedded resource named docFormXml.
    ''' Superusers get the defaults. Other users whose FI_COST right is "F" get all modes plus the
    ''' defaults, and anyone else gets OK mode limited to view mode, without defaults. The form is
    ''' shown only after these settings are applied.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oform As SAPbouiCOM.Form
        Dim oXmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        If pVal.BeforeAction = True Then
            oform = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicFun.Get_FormRight("FI_COST", SboApplication.Company.UserName, Connection) = "F" Then
                    oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oform)
                Else
                    oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                End If
            Else
                Set_FormData(oform)
            End If
            oform.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Resets a form to a new-document state: the default transfer account "500110" and its name,
    ''' both line sources emptied and the matrices redrawn, a click on F1, DocUser set to the
    ''' current user, and focus on PostPerd. Freeze stops the form from redrawing at each step. The
    ''' Finally always unfreezes it, even when the empty Catch swallows an exception.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Try
            Dim oMatrix, odMatrix As SAPbouiCOM.Matrix
            Dim oDbDatasource1, oDbDatasource2 As SAPbouiCOM.DBDataSource
            Dim strSQL As String = ""
            oForm.Freeze(True)
            oForm.Items.Item("AcctCode").Specific.String = "500110"
            oForm.Items.Item("AcctName").Specific.String = "生产成本汇总"
            oMatrix = oForm.Items.Item("Mat1").Specific
            odMatrix = oForm.Items.Item("Mat2").Specific
            oDbDatasource1 = oForm.DataSources.DBDataSources.Item("@SJ_COST1")
            oDbDatasource2 = oForm.DataSources.DBDataSources.Item("@SJ_COST2")
            oDbDatasource1.Clear()
            oDbDatasource2.Clear()
            oMatrix.LoadFromDataSource()
            odMatrix.LoadFromDataSource()
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            PublicFun.Set_ItemValue("DocUser", oForm, SboApplication.Company.UserName, "WL_XL")
            oForm.Items.Item("DocDate").Specific.String = 0
            oForm.Items.Item("PostPerd").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

End Class
End Namespace
