Namespace MMS
''' <summary>
''' Acts as a pick list for a parent document: the DataLoad button fills the grid with matching
''' production orders, the Select button copies the chosen orders into the parent form's line
''' matrix, and the form then closes itself.
''' </summary>
Public Class MPS_OUCK1 : Inherits BaseForm
    Public Shared WsType, TransType As String
#Region "ItemEvent"
    ''' <summary>
    ''' Only after-action clicks on the two buttons and the before-action form close are handled;
    ''' any exception, including one rethrown below, ends up in the status bar instead of
    ''' propagating to the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim SQLString, wherein As String
                        Dim i As Integer
                        Dim ItemOrder As SAPbouiCOM.Grid
                        Dim rowOrder As SAPbouiCOM.SelectedRows
                        ' Builds a SQL IN list of quoted order numbers; the closing empty entry
                        ' absorbs the trailing comma, so selecting orders 5 and 7 gives
                        ' ('5','7','').
                        wherein = "("
                        ItemOrder = oForm.Items.Item("Grid").Specific
                        rowOrder = ItemOrder.Rows.SelectedRows()
                        If rowOrder.Count > 0 Then
                            For i = 0 To rowOrder.Count - 1
                                ' GetDataTableRowIndex maps the visible row back to its data-table
                                ' row, which matters because DataLoad makes the columns sortable;
                                ' ot_SelectionOrder walks the rows in the order the user picked
                                ' them.
                                wherein = wherein & "'" & ItemOrder.DataTable.GetValue("生产订单", ItemOrder.GetDataTableRowIndex(rowOrder.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            wherein = wherein & "'')"
                            ' The pending quantity is planned quantity minus U_ChkQty, with a null
                            ' treated as 0, so planned 100 with 30 already checked gives 70.
                            SQLString = "select t2.DocEntry  生产订单, 
		t2.ItemCode 物料代码, 
		isnull(t1.ItemName,'') 物料描述,  
		t2.PlannedQty 计划数量,  
		t2.PlannedQty - Isnull(t2.U_ChkQty,0)  待送检数量 , 
		isnull(t2.U_CardCode,'') 供应商编号, 
		isnull(t2.U_CardName,'') 供应商名称, 
		isnull(t2.OriginNum,'') 销售订单, 
		isnull(t2.Warehouse,'') 仓库编号 
 from OWOR t2 left join OITM t1 on t2.ItemCode = t1.ItemCode   
 WHERE T2.DocEntry in " & wherein & "
ORDER BY t2.ItemCode"
                            Dim rows() As Data.DataRow = PublicClass.PublicFun.Get_DataRow(SQLString, GlobalObject.Connection, "")
                            Dim rowIndex As Integer = 0
                            ' Module_FormModuleHas maps this pick form's UID to the UID of the
                            ' form that opened it, which must still be open for the copy to work.
                            Dim MainForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim MatrixPS1 As SAPbouiCOM.Matrix = MainForm.Items.Item("Mat1").Specific

                            Dim oDBDataSource As SAPbouiCOM.DBDataSource = MainForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")
                            Dim oDBDataSource1 As SAPbouiCOM.DBDataSource = MainForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK")
                            Try
                                If rows.Length > 0 Then
                                    ' Clearing first makes a new selection replace the existing
                                    ' lines rather than append to them; if the query returns
                                    ' nothing, the lines stay as they were but the form still
                                    ' closes.
                                    oDBDataSource.Clear()
                                    For rowIndex = 0 To rows.Length - 1
                                        ' Each record is inserted at the next position, so Size -
                                        ' 1 in the calls below always addresses the record just
                                        ' added.
                                        oDBDataSource.InsertRecord(rowIndex)
                                        oDBDataSource.SetValue("U_OWORNO", oDBDataSource.Size - 1, rows(rowIndex)("生产订单"))
                                        oDBDataSource.SetValue("U_ItemCode", oDBDataSource.Size - 1, rows(rowIndex)("物料代码"))
                                        oDBDataSource.SetValue("U_ItemName", oDBDataSource.Size - 1, rows(rowIndex)("物料描述"))
                                        oDBDataSource.SetValue("U_OUFBQty", oDBDataSource.Size - 1, rows(rowIndex)("待送检数量"))
                                        ' The check quantity starts equal to the full pending
                                        ' quantity, and the user can lower it on the parent form.
                                        oDBDataSource.SetValue("U_CheckQty", oDBDataSource.Size - 1, rows(rowIndex)("待送检数量"))
                                        ' The batch number is looked up per item code, with
                                        ' surrounding spaces trimmed, through a shared helper.
                                        oDBDataSource.SetValue("U_BatchNo", oDBDataSource.Size - 1, PublicClass.PublicFun.Get_BathByItemCode(Trim(rows(rowIndex)("物料代码")), "", ""))
                                        oDBDataSource.SetValue("U_WhsCode", oDBDataSource.Size - 1, rows(rowIndex)("仓库编号"))
                                        oDBDataSource.SetValue("U_CardCode", oDBDataSource.Size - 1, rows(rowIndex)("供应商编号"))
                                        oDBDataSource.SetValue("U_CardName", oDBDataSource.Size - 1, rows(rowIndex)("供应商名称"))
                                        oDBDataSource.SetValue("U_SalesDoc", oDBDataSource.Size - 1, rows(rowIndex)("销售订单"))
                                    Next
                                    For i = 0 To oDBDataSource.Size - 1
                                        oDBDataSource.SetValue("VisOrder", i, i + 1)
                                    Next
                                    ' SetValue only changes the data source; this call pushes
                                    ' those values into the visible matrix.
                                    MatrixPS1.LoadFromDataSource()
                                    ' The remark is written to the first, and only, header record.
                                    oDBDataSource1.SetValue("U_Remark", 0, "基于 委外工单.")
                                End If

                            Catch ex As Exception
                                ' Rethrowing skips oForm.Close, so the pick form stays open and
                                ' the outer handler reports the error.
                                Throw
                            End Try
                            ' Closing raises et_FORM_CLOSE, which removes this form's entries from
                            ' both lookup maps.
                            oForm.Close()
                        ElseIf rowOrder.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sql, wheresql As String
                        Dim i As Integer
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim rows() As Data.DataRow
                        Dim OutReDoc As String = Trim(oForm.Items.Item("OutReDoc").Specific.string)
                        Dim CardCode As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                        Dim PlFFDate As String = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        Dim PlFTDate As String = Trim(oForm.Items.Item("PlFTDate").Specific.string)
                        Dim MainForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource = MainForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK")
                        Dim OutType As String
                        OutType = Trim(oDBDataSource.GetValue("U_OutType", 0))
                        ' An empty field and the value "0" both mean that no single order is
                        ' filtered on.
                        If OutReDoc <> "" Then
                            If OutReDoc <> "0" Then
                                ' Single quotes in the typed value are doubled so that the text
                                ' stays inside the N'...' literal.
                                wheresql = wheresql & " and  CAST(t2.DocEntry AS Nvarchar(30)) = N'" & Replace(OutReDoc, "'", "''") & "'  "
                            End If
                        End If
                        If CardCode <> "" Then
                            wheresql = wheresql & " and  t2.U_CardCode = N'" & Replace(CardCode, "'", "''") & "'  "
                        End If

                        ' Style 112 turns PostDate into yyyyMMdd text, and the typed dates are
                        ' formatted the same way; each bound that is filled in is inclusive, and a
                        ' missing bound is simply left open.
                        If PlFFDate <> "" AndAlso PlFTDate = "" Then
                            wheresql = wheresql & " and  CONVERT(varchar(12),t2.PostDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf PlFFDate = "" AndAlso PlFTDate <> "" Then
                            wheresql = wheresql & " and  CONVERT(varchar(12),t2.PostDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf PlFFDate <> "" AndAlso PlFTDate <> "" Then
                            wheresql = wheresql & " and  CONVERT(varchar(12),t2.PostDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),t2.PostDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""
                        End If
                        ' Only orders with status R, U_OMType B and a pending quantity above zero
                        ' can appear; the optional filters built above are appended to this
                        ' condition.
                        sql = "select t2.DocEntry  生产订单,t2.PostDate  工单日期,t2.ItemCode 物料代码,t1.ItemName 物料描述,  
t2.PlannedQty 计划数量, t2.PlannedQty - Isnull(t2.U_ChkQty,0)  待送检数量  
from OWOR t2 left join OITM t1 on t2.ItemCode = t1.ItemCode   
 where t2.PlannedQty - Isnull(t2.U_ChkQty,0) > 0 and t2.Status = N'R' and Isnull(t2.U_OMType,N'') = N'B'  
" & wheresql & ""
                        ' The query runs once through the helper only to check whether it returns
                        ' any rows; the grid is then filled by running the same SQL again in the
                        ' form's DataTable.
                        rows = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                        If rows.Length > 0 Then
                            ' Freezing the form stops it from redrawing while the grid is rebound
                            ' and its columns are changed.
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim oGrid1DT As SAPbouiCOM.DataTable
                            oGrid1DT = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            For i = 0 To oGrid.Columns.Count - 1
                                ' Sortable columns are the reason the Select handler has to map
                                ' visible rows back to data-table rows.
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无待检验委外单据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Clearing the grid on an empty result keeps rows from an earlier load
                            ' from being selected and copied.
                            oGrid = oForm.Items.Item("Grid").Specific  '清空子表数据
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close, while the key is still valid; Form_ModuleHas
                    ' is keyed by the parent form's UID and Module_FormModuleHas by this form's
                    ' UID.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The full exception text is shown as an error message in the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "MenuEvent"
    ''' <summary>
    ''' No menu events are handled here; the override exists only to satisfy the base form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
#End Region
End Class
End Namespace
