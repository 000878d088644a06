' Works as a picker that copies the selected material rows of its grid into the @SJ_MMSMEIS2 data
' source behind Mat2 on the form that opened it, then closes itself. For each copied row it also
' looks up the item's default warehouse and a stock figure there from OITM and OITW.
' GlobalObject.Module_FormModuleHas maps this form's UID to the opening form's UID, and the
' before-close handler removes that entry and the matching Form_ModuleHas entry.
Namespace MMS
Public Class MPS_MEIS2
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oSelectRows As SAPbouiCOM.SelectedRows
                        Dim strSearch As String = ""
                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelectRows = oGrid.Rows.SelectedRows
                        If oSelectRows.Count > 0 Then
                            Dim oMForm As SAPbouiCOM.Form
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                            oMatrix = oMForm.Items.Item("Mat2").Specific
                            Dim ods As SAPbouiCOM.DBDataSource = oMForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS2")
                            ' Clears the data source so Select replaces the matrix contents. Each
                            ' selected row, in selection order, then gets its own record.
                            ods.Clear()
                            oMForm.Freeze(True)
                            Try
                                For iLop = 0 To oSelectRows.Count - 1
                                    ods.InsertRecord(iLop)
                                    ods.SetValue("U_ItemCode", ods.Size - 1, Trim(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oSelectRows.Item(iLop, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                    ods.SetValue("U_ItemName", ods.Size - 1, Trim(oGrid.DataTable.GetValue("物料名称", oGrid.GetDataTableRowIndex(oSelectRows.Item(iLop, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                    ' Quantities are converted with CDbl and back to text before
                                    ' they are written to the data source.
                                    ods.SetValue("U_PlanUseQty", ods.Size - 1, Trim(CStr(CDbl(oGrid.DataTable.GetValue("计划数量", oGrid.GetDataTableRowIndex(oSelectRows.Item(iLop, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))))
                                    ods.SetValue("U_IssuedQty", ods.Size - 1, Trim(CStr(CDbl(oGrid.DataTable.GetValue("已发货数量", oGrid.GetDataTableRowIndex(oSelectRows.Item(iLop, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))))

                                    ' The left join keeps the item row when there is no OITW
                                    ' record at its default warehouse, and ISNULL turns the
                                    ' missing amounts into 0. With OnHand 100, OnOrder 20 and
                                    ' IsCommited 30, the figure is 90.
                                    strSearch = " SELECT  TOP 1 ISNULL(T0.DfltWH,'') ,ISNULL(T1.OnHand,0)+ISNULL(T1.OnOrder,0)-ISNULL(T1.IsCommited,0)   " & vbLf &
                                        " FROM OITM T0 LEFT JOIN OITW T1 ON T0.DfltWH = T1.WhsCode AND T0.ItemCode = T1.ItemCode " & vbLf &
                                        " WHERE T0.ItemCode = '" & Replace(Trim(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oSelectRows.Item(iLop, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "' "
                                    Dim oDataRow() As System.Data.DataRow
                                    oDataRow = PublicClass.PublicFun.Get_DataRow(strSearch, GlobalObject.Connection, "")
                                    If oDataRow.Length > 0 Then
                                        ' Each write has its own Try, so a failed warehouse write
                                        ' does not stop the quantity write. A failed write leaves
                                        ' its field as it was.
                                        Try
                                            ods.SetValue("U_Warehouse", ods.Size - 1, oDataRow(0).Item(0))
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            ods.SetValue("U_EffQty", ods.Size - 1, IIf(IsDBNull(oDataRow(0).Item(1)), 0, CDbl(oDataRow(0).Item(1))))
                                        Catch ex As Exception

                                        End Try

                                    End If
                                Next
                            Catch ex As Exception
                            Finally
                                ' Runs even after a failure, because the Catch is empty. The
                                ' picker closes and Mat2 shows the records written so far.
                                oForm.Close()
                                oMatrix.LoadFromDataSource()
                                oMForm.Freeze(False)
                            End Try
                        Else
                            ' With no selection the picker stays open and only a message is shown.
                            If oSelectRows.Count = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Reads the opening form's UID before removing this form's entry, since that
                    ' UID is the key removed from Form_ModuleHas.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
