' Drives a pick-list form that feeds the form stored for it in Module_FormModuleHas. DataLoad
' fills the grid with lines of [@SJ_MMSFBAK1] whose U_NFeeQty still exceeds U_CheckQty, optionally
' filtered by document and U_SGDoc. Select rereads the first selected line and copies it into the
' target form's header data source. When that line names a template, it also fills the detail data
' source and the matrix from the template. Module_FormModuleHas maps this form to the target, and
' Form_ModuleHas is keyed by the target; both entries are dropped when this form closes.
Imports System.Linq
Imports System.Data.SqlClient
Imports PublicClass
Namespace MMS
Public Class MPS_QCLSL
    Inherits BaseForm
    ''' <summary>
    ''' Both buttons act only after the click has been processed (BeforeAction False). Any exception
    ''' not caught inside a branch reaches the outer Catch and is shown as an error in the status
    ''' bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sSql As String, sChkSql As String = "", sDocEntry As String = "", sLineId As String = ""
                        Dim rowsArr() As DataRow, rowsArr1() As DataRow
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        ' Selected rows are read here, but only the first one in selection order
                        ' is used further down, so selecting several rows still loads a single
                        ' line.
                        Dim oRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows()
                        If oRows.Count > 0 Then
                            ' Module_FormModuleHas must hold an entry for this form; if it does
                            ' not, the lookup throws and the outer Catch reports it.
                            Dim oInspForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix = oInspForm.Items.Item("Mat1").Specific
                            Dim oDBDS_H As SAPbouiCOM.DBDataSource = oInspForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS")
                            Dim oDBDS_D As SAPbouiCOM.DBDataSource = oInspForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS1")
                            ' GetDataTableRowIndex turns the visible grid row into its data table
                            ' row, so the right line is read even when the grid is sorted or
                            ' grouped.
                            sDocEntry = Trim(oGrid.DataTable.GetValue("报工单号", oGrid.GetDataTableRowIndex(oRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                            sLineId = Trim(oGrid.DataTable.GetValue("报工行号", oGrid.GetDataTableRowIndex(oRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                            ' The line is reread with the same open-quantity test used by
                            ' DataLoad, so a line checked in full since the grid was loaded now
                            ' returns nothing; e.g. U_NFeeQty 10 with U_CheckQty 4 still
                            ' qualifies, while 10 with 10 does not. Embedded quotes are doubled to
                            ' keep the literal intact.
                            sSql = " SELECT ISNULL(T1.DocEntry,'') 报工单号, 
	   ISNULL(T1.U_PLDoc,'') 排版单号, 
	   ISNULL(T0.LineId,'') 报工行号, 
       ISNULL(T0.U_SGDoc,'') 施工单号, 
       ISNULL(T0.U_DocType,'') 施工单类型, 
       ISNULL(T0.U_WODoc,'') 生产单号,  
       ISNULL(T0.U_ProQty,0) 加工数量, 
       ISNULL(T0.U_NFeeQty,0) 本次报工数量, 
       ISNULL(T0.U_ItemCode,'') 物料代码, 
       ISNULL(T0.U_ItemName,'') 物料描述, 
       ISNULL(T0.U_ModeSpec,'') 规格型号, 
       ISNULL(T0.U_RTCode,'') 工艺代码, 
       ISNULL(T0.U_RTName,'') 工艺名称, 
       ISNULL(T0.U_OPOrder,'') 工序序号, 
       ISNULL(T0.U_OPCode,'') 工序代码, 
       ISNULL(T0.U_OPName,'') 工序名称, 
       ISNULL(T0.U_OPDesc,'') 工序内容, 
       ISNULL(T0.U_Shift,'') 班组编码, 
       ISNULL(T0.U_WCRes,'') 机群代码, 
       ISNULL(T0.U_CheckDoc,'') 检验模版, 
       ISNULL(T0.U_OPType,'E') 检验类型, 
       ISNULL(T0.U_DODCode,'') 难度等级, 
       ISNULL(T0.U_ItemArea,0) 工件面积, 
       ISNULL(T0.U_FrPRFB,'') 来源报工单,ISNULL(T0.U_STime,0)  单件标准工时, ISNULL(T0.U_PTime,0)  准备时间 
 FROM [@SJ_MMSFBAK1] T0 JOIN [@SJ_MMSFBAK] T1 ON T0.DocEntry = T1.DocEntry WHERE ISNULL(T0.U_NFeeQty,0) - ISNULL(T0.U_CheckQty,0) > 0 And T0.DocEntry = '" & Replace(sDocEntry, "'", "''") & "' And T0.LineId = '" & Replace(sLineId, "'", "''") & "' "

                            rowsArr = Get_DataRow(sSql, Connection, "")
                            Try
                                ' Freezing stops the target form redrawing while many fields
                                ' change; the Finally block unfreezes it on every path.
                                oInspForm.Freeze(True)
                                ' The detail rows are cleared first, so earlier template lines
                                ' never survive, even when the query finds no row.
                                oDBDS_D.Clear()
                                If rowsArr.Length > 0 Then
                                    ' Header values always go to record 0 of the header data
                                    ' source.
                                    oDBDS_H.SetValue("U_ItemCode", 0, rowsArr(0)("物料代码"))
                                    oDBDS_H.SetValue("U_ItemName", 0, rowsArr(0)("物料描述"))
                                    oDBDS_H.SetValue("U_ModeSpec", 0, rowsArr(0)("规格型号"))
                                    oDBDS_H.SetValue("U_WODoc", 0, rowsArr(0)("生产单号"))
                                    oDBDS_H.SetValue("U_JobDoc", 0, rowsArr(0)("施工单号"))
                                    oDBDS_H.SetValue("U_RWDoc", 0, rowsArr(0)("报工单号"))
                                    oDBDS_H.SetValue("U_RWLineId", 0, rowsArr(0)("报工行号"))
                                    oDBDS_H.SetValue("U_DocType", 0, rowsArr(0)("施工单类型"))
                                    oDBDS_H.SetValue("U_SQty", 0, rowsArr(0)("加工数量"))
                                    oDBDS_H.SetValue("U_NFeeQty", 0, rowsArr(0)("本次报工数量"))
                                    oDBDS_H.SetValue("U_RTCode", 0, rowsArr(0)("工艺代码"))
                                    oDBDS_H.SetValue("U_RTName", 0, rowsArr(0)("工艺名称"))
                                    oDBDS_H.SetValue("U_OPOrder", 0, rowsArr(0)("工序序号"))
                                    oDBDS_H.SetValue("U_OPCode", 0, rowsArr(0)("工序代码"))
                                    oDBDS_H.SetValue("U_OPName", 0, rowsArr(0)("工序名称"))
                                    oDBDS_H.SetValue("U_FrPRFB", 0, rowsArr(0)("来源报工单"))
                                    oDBDS_H.SetValue("U_OPType", 0, rowsArr(0)("检验类型"))
                                    oDBDS_H.SetValue("U_STime", 0, rowsArr(0)("单件标准工时"))
                                    oDBDS_H.SetValue("U_PTime", 0, rowsArr(0)("准备时间"))
                                    oDBDS_H.SetValue("U_Shift", 0, rowsArr(0)("班组编码"))
                                    oDBDS_H.SetValue("U_WCRes", 0, rowsArr(0)("机群代码"))
                                    oDBDS_H.SetValue("U_PLDoc", 0, rowsArr(0)("排版单号"))
                                    oDBDS_H.SetValue("U_DODCode", 0, rowsArr(0)("难度等级"))
                                    oDBDS_H.SetValue("U_ItemArea", 0, rowsArr(0)("工件面积"))

                                    If Trim(rowsArr(0)("检验模版")) <> "" Then
                                        ' Because of the LEFT JOIN, a template with no detail
                                        ' lines still returns one row, with empty text and zero
                                        ' limits. That row becomes one blank-looking matrix line
                                        ' rather than taking the empty branch.
                                        sChkSql = " SELECT  ISNULL(T0.U_ImageName,'') 检图名称, 
 		ISNULL(T0.U_ImageTT,'') 检图路径, 
 		ISNULL(T1.U_CheckPoint,'') 检验点, 
 		ISNULL(T1.U_InspeCode,'') 检验项代码, 
 		ISNULL(T1.U_InspeName,'') 检验项描述, 
 		ISNULL(T1.U_InspeType,'') 检验类别, 
 		ISNULL(T1.U_FieldType,'') 检验值类型, 
 		ISNULL(T1.U_TolUpLim,0) 公差上限, 
 		ISNULL(T1.U_TolLowLim,0) 公差下限, 
 		ISNULL(T1.U_RequirVal,0) 要求数值, 
 		ISNULL(T1.U_SubRemark,'') 备注 
 FROM [@SJ_MMSMMTS] T0 LEFT JOIN [@SJ_MMSMMTS1] T1 ON T0.DocEntry = T1.DocEntry 
 WHERE T0.DocEntry = '" & Replace(Trim(rowsArr(0)("检验模版")), "'", "''") & "'"
                                        rowsArr1 = Get_DataRow(sChkSql, Connection, "")
                                        If rowsArr1.Length > 0 Then
                                            oDBDS_H.SetValue("U_ImageName", 0, Trim(rowsArr1(0)("检图名称")))
                                            oDBDS_H.SetValue("U_OPName", 0, Trim(rowsArr1(0)("检图路径")))
                                            ' After the Clear above, each InsertRecord(index) is
                                            ' followed by SetValue at the same index, so the
                                            ' detail records keep query order; e.g. three template
                                            ' lines fill records 0, 1 and 2.
                                            For index = 0 To rowsArr1.Length - 1
                                                oDBDS_D.InsertRecord(index)
                                                oDBDS_D.SetValue("U_CheckPoint", index, rowsArr1(index)("检验点"))
                                                oDBDS_D.SetValue("U_InspeCode", index, rowsArr1(index)("检验项代码"))
                                                oDBDS_D.SetValue("U_InspeName", index, rowsArr1(index)("检验项描述"))
                                                oDBDS_D.SetValue("U_InspeType", index, rowsArr1(index)("检验类别"))
                                                oDBDS_D.SetValue("U_FieldType", index, rowsArr1(index)("检验值类型"))
                                                oDBDS_D.SetValue("U_TolUpLim", index, rowsArr1(index)("公差上限"))
                                                oDBDS_D.SetValue("U_TolLowLim", index, rowsArr1(index)("公差下限"))
                                                oDBDS_D.SetValue("U_RequirVal", index, rowsArr1(index)("要求数值"))
                                                oDBDS_D.SetValue("U_SubRemark", index, rowsArr1(index)("备注"))
                                            Next
                                            ' The matrix shows the detail data source only after
                                            ' LoadFromDataSource, so this must come after the
                                            ' loop.
                                            oMatrix.LoadFromDataSource()
                                            oInspForm.Items.Item("ImageTT").Specific.Picture = Trim(rowsArr1(0)("检图路径"))
                                        Else
                                            ' An empty matrix would leave no line to edit, so it
                                            ' is cleared and given one blank row.
                                            oMatrix.Clear()
                                            oMatrix.AddRow()
                                        End If
                                    Else
                                        oMatrix.Clear()
                                        oMatrix.AddRow()
                                    End If
                                End If
                            Catch ex As Exception

                            Finally
                                ' U_OPType defaults to 'E' in the query. For type "D", the check
                                ' quantity is fixed at 1 and the result quantities are locked.
                                ' Otherwise, the check quantity equals the quantity reported this
                                ' time (for example, 10 reported gives ChkQty 10). A line with no
                                ' open quantity left returns no row and sets neither.
                                If rowsArr.Length > 0 Then
                                    ' The comparison is exact, so a value such as "d" or " D"
                                    ' takes the Else branch.
                                    If rowsArr(0)("检验类型") = "D" Then
                                        oDBDS_H.SetValue("U_ChkQty", 0, 1)
                                        oInspForm.Items.Item("QuaQty").Enabled = False
                                        oInspForm.Items.Item("FaiQty").Enabled = False
                                        oInspForm.Items.Item("ScrQty").Enabled = False
                                    Else
                                        oDBDS_H.SetValue("U_ChkQty", 0, rowsArr(0)("本次报工数量"))
                                        oInspForm.Items.Item("QuaQty").Enabled = True
                                        oInspForm.Items.Item("FaiQty").Enabled = True
                                        oInspForm.Items.Item("ScrQty").Enabled = True
                                    End If
                                End If
                                ' The pick-list closes whether or not a line was loaded, and the
                                ' target form is unfrozen after that.
                                oForm.Close()
                                oInspForm.Freeze(False)
                            End Try
                        ElseIf oRows.Count = 0 Then
                            ' With nothing selected, a short status-bar message is shown and the
                            ' pick-list stays open.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSql As String = "", sRWDoc As String = "", sSGDoc As String = ""
                        Dim oGrid As SAPbouiCOM.Grid
                        ' Both filters are optional; an empty value adds no clause to the query.
                        Dim sFrDoc As String = Trim(oForm.Items.Item("ToFBAKDoc").Specific.string), sTSGDoc As String = Trim(oForm.DataSources.UserDataSources.Item("SGDoc").Value)
                        Dim rowsArr() As DataRow
                        Dim oInspForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Try
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' The grid is rebound and cleared first, so rows from an earlier load
                            ' disappear even when nothing matches now.
                            oGrid.DataTable.Clear()
                            If sFrDoc <> "" Then
                                ' e.g. a value of 15 adds "and DocEntry = '15'" after the
                                ' open-quantity test.
                                sRWDoc = " and DocEntry = '" & Replace(sFrDoc, "'", "''") & "' "
                            End If
                            If sTSGDoc <> "" Then
                                sSGDoc = " and U_SGDoc = '" & Replace(sTSGDoc, "'", "''") & "' "
                            End If
                            ' The two optional clauses are joined with a line feed; both start
                            ' with "and", so either may be empty.
                            sSql = " SELECT ISNULL(DocEntry,'') 报工单号, 
        ISNULL(LineId,'') 报工行号, 
        ISNULL(U_SGDoc,'') 施工单号, 
        ISNULL(U_WODoc,'') 生产订单,  
        ISNULL(U_ItemCode,'') 物料代码, 
        ISNULL(U_ItemName,'') 物料描述, 
        ISNULL(U_RTCode,'') 工艺代码, 
        ISNULL(U_RTName,'') 工艺名称, 
        ISNULL(U_OPCode,'') 工序代码, 
        ISNULL(U_OPName,'') 工序名称, 
        ISNULL(U_OPDesc,'') 工序内容 
 FROM [@SJ_MMSFBAK1] WHERE  ISNULL(U_NFeeQty,0) - ISNULL(U_CheckQty,0) > 0 " & sRWDoc & vbLf & sSGDoc
                            rowsArr = Get_DataRow(sSql, Connection, "")
                            ' The rows fetched here only test whether anything matches; the grid
                            ' itself is filled by running the same text through ExecuteQuery.
                            If rowsArr.Length > 0 Then
                                Dim oDataTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                                ' Grid columns exist only once ExecuteQuery has run, so link types
                                ' can be set only afterwards.
                                CObj(oGrid.Columns.Item("生产订单")).LinkedObjectType = "202"
                                CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"
                            Else
                                SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception

                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Form_ModuleHas is cleared using the value from Module_FormModuleHas, so it
                    ' must be removed before that entry is.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
