' Runs a selection dialog opened from a parent form, found through Module_FormModuleHas by this
' form's UID. DataLoad queries @SJ_MMSDSPH for records with quantity left to report, filtered by
' the parent's RepotType combo and one of three search fields, and shows them in the grid. Select
' reads the chosen grid rows, queries their full details with routing and item data, and writes
' them into the parent's @SJ_MMSFBAK1 data source before closing the dialog. On close, the
' dialog's entries in Module_FormModuleHas and Form_ModuleHas are removed. Every handler reports
' exceptions on the status bar rather than throwing.
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class MPS_LFBAK
    Inherits BaseForm
#Region "ItemEvent"
    ''' <summary>
    ''' The outer Try catches anything the inner handlers do not and shows it as an error on the
    ''' status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    ' Select acts after the click, so the dialog's own button handling has
                    ' finished before rows are copied.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sSGDocEntry As String = ""

                        Dim sSql As String
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oSelectedRows As SAPbouiCOM.SelectedRows
                        Dim i As Integer
                        Dim dr As DataRow()

                        ' sSGDocEntry and sWhere are declared but not used below.
                        Dim sValues As String = "("
                        Dim sWhere As String = "From"
                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelectedRows = oGrid.Rows.SelectedRows

                        If oSelectedRows.Count > 0 Then
                            For i = 0 To oSelectedRows.Count - 1
                                ' Rows are read in the order the user selected them, and
                                ' GetDataTableRowIndex maps each grid row to its data table row so
                                ' sorting the grid does not change which record is read.
                                sValues = sValues & "'" & Trim(oGrid.DataTable.GetValue("施工单编号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "',"
                            Next
                            ' The trailing empty literal closes the list after the last comma,
                            ' e.g. selecting 12 and 15 gives "('12','15','')".
                            sValues = sValues & "'')"

                            ' Remaining quantity is U_SQty minus U_FeeQty, with NULLs read as 0;
                            ' dates use SQL Server style 112 (yyyymmdd) and times style 108
                            ' (hh:mm:ss), and a missing U_OPType reads as 'E'.
                            sSql = " select ISNULL(t1.U_WODoc,'')  [生产订单],ISNULL(t1.DocEntry,'')  施工单号,  
 ISNULL(t1.U_ORNO,'')  " + MMS_INIT.sTitleKeyName + ",ISNULL(t1.U_DTL010,'')  关键字明细,ISNULL(t1.U_ItemCode,'') 物料代码, 
 ISNULL(t1.U_ItemName,'') 物料描述, ISNULL(t1.U_DocType,'') 单据类型,  
 ISNULL(t1.U_SQty,0) - ISNULL(t1.U_FeeQty,0) 剩余报工数量 , 
 ISNULL(t1.U_RTCode,'') 工艺代码,ISNULL(t1.U_RTName,'') 工艺名称, 
 ISNULL(t1.U_OPOrder,'') 报工工序,ISNULL(t1.U_OPCode,'') 工序代码, 
 ISNULL(t1.U_OPName,'') 工序描述,ISNULL(t1.U_OPType2,'') 工序位置,ISNULL(t3.U_BluePrintCode,'') 执行单号, 
 ISNULL(t1.U_NOPCode,'') 下道转入工序, ISNULL(t1.U_OPType,'E') 检验类型, 
 ISNULL(t1.U_CardCode,'') 委外商代码,ISNULL(t1.U_CardName,'') 委外商名称, 
 ISNULL(t1.U_DeptCode,'') 车间代码,ISNULL(t1.U_Wcenter,'') 工作中心, 
 ISNULL(t1.U_Shift,'') 操作方代码,ISNULL(t1.U_TeamName,'') 操作方名称, ISNULL(t1.U_CheckDoc,'') 检验模板,
 isnull(CONVERT(varchar(12),t1.U_FrDate,112),'') 生产开始日期, 
 isnull(CONVERT(varchar(12),t1.U_FrTime,108),'') 生产开始时间, 
 isnull(CONVERT(varchar(12),t1.U_ToDate,112),'') 生产结束日期, 
 isnull(CONVERT(varchar(12),t1.U_ToTime,108),'') 生产结束时间, 
 ISNULL(t1.U_SQty,0) 加工件数, ISNULL(t1.U_Remark,'') 备注, 
 ISNULL(t1.U_WIPQty,0) [WIP数量],ISNULL(t1.U_FeeQty,0) [已报工数量],  
 ISNULL(t1.U_RepaDoc,'') [返修施工工单号],ISNULL(t1.U_FAIHDoc,'') [不良品处理单号],ISNULL(t1.U_FAIHLine,'') [不良品处理行号],  
 ISNULL(t2.U_AccMode,'') [计费模式],ISNULL(t2.U_AccRate,0) [费率]  
 from [@SJ_MMSDSPH] t1 Left Join [@SJ_MMSROUT] T2 on ISNULL(t1.U_RTCode,'') = T2.Code AND ISNULL(t1.U_OPCode,'')  = ISNULL(T2.U_OPCode,'') and t1.U_OPOrder = t2.U_OPOrder   
                       Left Join OITM T3 on ISNULL(t1.U_ItemCode,'') = T3.ItemCode    
 where cast(t1.DocEntry as nvarchar(30)) 
 in  
" + sValues
                            ' dr holds one row per matched DocEntry; the left joins keep a record
                            ' even when no routing or item row matches it.
                            dr = Get_DataRow(sSql, Connection, "")

                            Dim oSboFromGrid As SAPbouiCOM.Form
                            Dim oSboMatrix As SAPbouiCOM.Matrix
                            Dim oDBDS As SAPbouiCOM.DBDataSource
                            ' The parent form is the one mapped to this dialog's UID; its matrix
                            ' "Mat" and data source @SJ_MMSFBAK1 receive the rows.
                            oSboFromGrid = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                            oSboMatrix = oSboFromGrid.Items.Item("Mat").Specific
                            oDBDS = oSboFromGrid.DataSources.DBDataSources.Item("@SJ_MMSFBAK1")
                            ' Clearing first means the parent's existing detail rows are replaced,
                            ' not added to.
                            oDBDS.Clear()
                            oSboFromGrid.Freeze(True)
                            Try
                                If dr.Length > 0 Then
                                    For i = 0 To dr.Length - 1
                                        ' Each row is inserted at index i and then filled by
                                        ' column alias, so the data source order follows the order
                                        ' of dr.
                                        oDBDS.InsertRecord(i)
                                        oDBDS.SetValue("U_WODoc", i, dr(i)("生产订单"))
                                        oDBDS.SetValue("U_SGDoc", i, dr(i)("施工单号"))
                                        ' The U_ORNO column is aliased with MMS_INIT.sTitleKeyName
                                        ' in the query, so it is read back by that same name.
                                        oDBDS.SetValue("U_ORNO", i, dr(i)(MMS_INIT.sTitleKeyName))
                                        oDBDS.SetValue("U_DTL010", i, dr(i)("关键字明细"))
                                        oDBDS.SetValue("U_ItemCode", i, dr(i)("物料代码"))
                                        oDBDS.SetValue("U_ItemName", i, dr(i)("物料描述"))
                                        oDBDS.SetValue("U_DocType", i, dr(i)("单据类型"))
                                        oDBDS.SetValue("U_RTCode", i, dr(i)("工艺代码"))
                                        oDBDS.SetValue("U_RTName", i, dr(i)("工艺名称"))
                                        oDBDS.SetValue("U_OPOrder", i, dr(i)("报工工序"))
                                        oDBDS.SetValue("U_OPCode", i, dr(i)("工序代码"))
                                        oDBDS.SetValue("U_OPName", i, dr(i)("工序描述"))
                                        oDBDS.SetValue("U_OPType2", i, dr(i)("工序位置"))
                                        oDBDS.SetValue("U_NOPCode", i, dr(i)("下道转入工序"))
                                        oDBDS.SetValue("U_OPType", i, dr(i)("检验类型"))
                                        oDBDS.SetValue("U_CardCode", i, dr(i)("委外商代码"))
                                        oDBDS.SetValue("U_CardName", i, dr(i)("委外商名称"))
                                        oDBDS.SetValue("U_DeptCode", i, dr(i)("车间代码"))
                                        oDBDS.SetValue("U_WCenter", i, dr(i)("工作中心"))
                                        oDBDS.SetValue("U_Shift", i, dr(i)("操作方代码"))
                                        oDBDS.SetValue("U_TeamName", i, dr(i)("操作方名称"))
                                        oDBDS.SetValue("U_PlanFDate", i, dr(i)("生产开始日期"))
                                        oDBDS.SetValue("U_PlanFTime", i, dr(i)("生产开始时间"))
                                        oDBDS.SetValue("U_PlanTDate", i, dr(i)("生产结束日期"))
                                        oDBDS.SetValue("U_PlanTTime", i, dr(i)("生产结束时间"))
                                        ' 执行单号 comes from U_BluePrintCode of the joined item
                                        ' record.
                                        oDBDS.SetValue("U_PerDoc", i, dr(i)("执行单号"))
                                        oDBDS.SetValue("U_ProQty", i, dr(i)("加工件数"))
                                        oDBDS.SetValue("U_WIPQty", i, dr(i)("WIP数量"))
                                        oDBDS.SetValue("U_FeeQty", i, dr(i)("已报工数量"))
                                        oDBDS.SetValue("U_CheckDoc", i, dr(i)("检验模板"))
                                        oDBDS.SetValue("U_AccMode", i, dr(i)("计费模式"))
                                        oDBDS.SetValue("U_AccRate", i, dr(i)("费率"))
                                        oDBDS.SetValue("U_Memo", i, dr(i)("备注"))
                                        oDBDS.SetValue("U_DSPHDoc", i, dr(i)("返修施工工单号"))
                                        oDBDS.SetValue("U_FAIHDoc", i, dr(i)("不良品处理单号"))
                                        oDBDS.SetValue("U_FAIHLine", i, dr(i)("不良品处理行号"))
                                    Next
                                End If
                            Catch ex As Exception
                                ' A failure part way leaves the rows already written in oDBDS; the
                                ' Finally block still runs.
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Finally
                                ' Whether copying succeeded or failed, the dialog closes, the
                                ' parent matrix reloads from oDBDS and the parent is unfrozen.
                                oForm.Close()
                                oSboMatrix.LoadFromDataSource()
                                oSboFromGrid.Freeze(False)
                            End Try
                        Else
                            ' Reached only when nothing is selected; the dialog stays open for
                            ' another try.
                            If oSelectedRows.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' DataLoad rebuilds the grid from the search fields; the result feeds
                        ' Select through the 施工单编号 column.
                        Dim sSql As String = ""
                        Dim sWos As String = ""
                        Dim sPr As String = ""
                        Dim sTable As String = ""
                        Dim oGrid As SAPbouiCOM.Grid
                        ' OWORNO is read from the item, while SGDoc and PLDoc come from user data
                        ' sources bound to the dialog.
                        Dim sOWORNO As String = Trim(oForm.Items.Item("OWORNO").Specific.string)
                        Dim sSGDoc As String = Trim(oForm.DataSources.UserDataSources.Item("SGDoc").Value)
                        Dim sPlDoc As String = Trim(oForm.DataSources.UserDataSources.Item("PLDoc").Value)
                        Dim sDocType As String
                        Dim oSboForm As SAPbouiCOM.Form

                        oSboForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                        ' The document type filter is the value selected in the parent form's
                        ' RepotType combo.
                        sDocType = Trim(oSboForm.Items.Item("RepotType").Specific.selected.value)
                        Try
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific

                            ' Binds the grid to the DataTable and clears it, so a search that
                            ' fails or finds nothing leaves the grid empty.
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()

                            ' Only one search field applies: SGDoc wins, then OWORNO, then PLDoc;
                            ' if all are empty only the base filters apply.
                            If sSGDoc <> "" Then
                                sWos = " and t1.DocEntry = '" & Replace(sSGDoc, "'", "''") & "' "
                            ElseIf sSGDoc = "" Then

                                If sOWORNO <> "" Then
                                    sWos = " and t1.U_WODoc = '" & Replace(sOWORNO, "'", "''") & "' "
                                ElseIf sPlDoc <> "" Then
                                    ' Searching by PLDoc joins @SJ_MMSPRLO1 on U_SGDoc and filters
                                    ' by its Code; sTable and sPr stay empty otherwise.
                                    sTable = "INNER JOIN [@SJ_MMSPRLO1] T2 ON T1.DocEntry = T2.U_SGDoc "
                                    sPr = "AND T2.Code = '" & Replace(sPlDoc, "'", "''") & "'"
                                End If
                            End If

                            ' Subcontracted records (U_Subcont 'Y') and those with no remaining
                            ' quantity are excluded; the remaining quantity is converted to int,
                            ' and U_OPType2 values other than F, M or E show as NULL.
                            sSql = " select t1.U_WODoc 生产订单,t1.U_ORNO  " + MMS_INIT.sTitleKeyName + ", t1.DocEntry 施工单编号, 
 t1.U_ItemCode 物料代码, t1.U_ItemName 物料名称, 
 t1.U_RTCode 工艺代码,U_OPCode 报工工序,U_OPName 工序描述, 
 case when U_OPType2 = 'F' then N'首工序' 
      when U_OPType2 = 'M'  then N'中间工序' 
      when U_OPType2 = 'E'  then N'入库工序' 
      end 工序位置, 
 Convert(int,ISNULL(t1.U_sQty,0) - ISNULL(t1.U_FeeQty,0)) 剩余报工数量   
 from [@SJ_MMSDSPH] t1 " & sTable & "where ISNULL(T1.U_Subcont,'N') <> 'Y' AND T1.U_DocType = '" & Replace(sDocType, "'", "''") & "' and ISNULL(t1.U_SQty,0) - ISNULL(t1.U_FeeQty,0) > 0 " & _
vbNewLine & sWos & _
vbNewLine & sPr

                            ' The query is run once through Get_DataRow to check for rows, and
                            ' again on the grid's DataTable only when rows exist.
                            Dim dr As DataRow() = Get_DataRow(sSql, Connection, "")
                            If dr.Length > 0 Then
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)

                                ' Linking these columns to the object types given makes their
                                ' cells show link arrows to those records.
                                oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                                oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                            Else
                                ' With no rows, the grid stays cleared from above and the user is
                                ' told nothing matched.
                                SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                Case BoEventTypes.et_COMBO_SELECT
                    ' Changing the CHType combo clears the grid after the change, so results from
                    ' the earlier choice are not kept.
                    If pVal.ItemUID = "CHType" Then
                        If pVal.BeforeAction = False Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                ' Before the dialog closes, the mapping to its parent is dropped from both
                ' dictionaries; Form_ModuleHas is keyed by the string of the value mapped to this
                ' form's UID.
                Case BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Dim FormID As String
                            Dim FM_PointerOBJ As Object
                            FormID = pVal.FormUID
                            FM_PointerOBJ = Module_FormModuleHas(FormID)
                            Form_ModuleHas.Remove(FM_PointerOBJ.ToString)
                            Module_FormModuleHas.Remove(FormID)
                        End If
                    End If
            End Select

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Menu events reaching this dialog are ignored.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
