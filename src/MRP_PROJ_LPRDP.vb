' Drives a selection form opened from another form whose matrix Mat1 is bound to @SJ_BEPO1 and
' whose header carries CardCode. The DataLoad button lists open, not cancelled purchase order
' lines of that business partner in the grid, optionally narrowed by document number and posting
' dates. The Select button copies the chosen lines into the parent's matrix and closes this form.
' The parent is found through GlobalObject.Module_FormModuleHas, which maps this form's UID to its
' parent, and the form-close handler removes that link from both shared maps.
Imports PublicClass.PublicFun
Namespace MMS
Public Class MRP_PROJ_LPRDP
    Inherits BaseForm
    Private sTable As String = ""
    Private sCol As String = "U_ItemCode"

    Public Sub New()

    End Sub
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Selected grid rows are turned into keys of the form DocEntry*LineNum;
                    ' nothing happens when no row is selected.
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim sKeyList As String
                        Dim oSelectedRows As SAPbouiCOM.SelectedRows
                        Dim dr() As DataRow
                        Dim sSql As String
                        Dim j As Integer
                        Dim oForm_S As SAPbouiCOM.Form
                        Dim oMat As SAPbouiCOM.Matrix
                        sKeyList = "("

                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelectedRows = oGrid.Rows.SelectedRows
                        If oSelectedRows.Count > 0 Then
                            For j = 0 To oSelectedRows.Count - 1
                                ' GetDataTableRowIndex maps each selected grid row to its data
                                ' table row, which matters once the grid has been sorted.
                                sKeyList = sKeyList + "'" + CStr(oGrid.DataTable.GetValue("采购订单", oGrid.GetDataTableRowIndex(oSelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) + "*" + CStr(oGrid.DataTable.GetValue("采购行", oGrid.GetDataTableRowIndex(oSelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) + "',"

                            Next
                            sKeyList = sKeyList + "'')"

                            ' Lines are read again from POR1 by matching the same DocEntry*LineNum
                            ' text; style 112 turns the order date into yyyyMMdd text.
                            sSql = " select  convert(varchar,t1.DocDate,112)  采购订单日期,t0.DocEntry 采购订单, t0.LineNum 采购行 ,t0.ItemCode 物料代码 ,t0.Dscription 物料描述 ,t0.Quantity 数量,t0.PriceAfVAT 税后单价  ,t0.LineTotal 行总计 from POR1 t0 " + " left join OPOR t1 on t1.DocEntry = t0.DocEntry where cast(t0.DocEntry as nvarchar(20)) + '*' + cast(t0.LineNum as nvarchar(20)) in " + sKeyList
                            dr = Get_DataRow(sSql, GlobalObject.Connection, "")

                            oForm_S = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))

                            oForm_S.Freeze(True)
                            oMat = oForm_S.Items.Item("Mat1").Specific

                            ' Matrix and data source are both cleared, so a new selection replaces
                            ' all earlier lines instead of adding to them.
                            oMat.Clear()
                            Dim dtr As SAPbouiCOM.DBDataSource
                            dtr = oForm_S.DataSources.DBDataSources.Item("@SJ_BEPO1")
                            dtr.Clear()
                            If dr.Length > 0 Then
                                For j = 0 To dr.Length - 1
                                    ' Each record is inserted at position j and filled at the same
                                    ' index; new quantity, price and total start equal to the old
                                    ' values.
                                    dtr.InsertRecord(j)
                                    dtr.SetValue("U_OrderDate", j, dr(j).Item("采购订单日期"))
                                    dtr.SetValue("U_OrderDoc", j, Trim(dr(j).Item("采购订单")))
                                    dtr.SetValue("U_OrderLine", j, Trim(dr(j).Item("采购行")))
                                    dtr.SetValue("U_ItemCode", j, Trim(dr(j).Item("物料代码")))
                                    dtr.SetValue("U_ItemName", j, Trim(dr(j).Item("物料描述")))
                                    dtr.SetValue("U_OldQty", j, dr(j).Item("数量"))
                                    dtr.SetValue("U_OldPrice", j, dr(j).Item("税后单价"))
                                    dtr.SetValue("U_OldTotal", j, dr(j).Item("行总计"))
                                    dtr.SetValue("U_NewQty", j, dr(j).Item("数量"))
                                    dtr.SetValue("U_NewPrice", j, Trim(dr(j).Item("税后单价")))
                                    dtr.SetValue("U_NewTotal", j, Trim(dr(j).Item("行总计")))

                                Next


                            End If
                            ' Pushes the data source into the matrix, then the parent is unfrozen
                            ' and this form closed, which fires the close handler below.
                            oMat.LoadFromDataSource()
                            oForm_S.Freeze(False)
                            oForm.Close()
                        End If

                    End If

                    If pVal.ItemUID = "DataLoad" And Not pVal.BeforeAction Then
                        ' sSql first holds only the WHERE clause, which always filters on open,
                        ' not cancelled orders of the parent's CardCode; each filter field left
                        ' blank adds no condition, and dates are compared as entered.
                        Dim sSql As String = "where t0.CANCELED = 'N' and t0.DocStatus = 'O' "
                        Dim dr() As DataRow
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oForm_S As SAPbouiCOM.Form
                        oForm_S = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))

                        Dim CardCode As String = oForm_S.Items.Item("CardCode").Specific.string
                        Dim docentry As String = oForm.Items.Item("DocEntry").Specific.string
                        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string
                        Dim ToDate As String = oForm.Items.Item("ToDate").Specific.string
                        sSql = sSql + " and t0.CardCode = '" + Replace(CardCode, "'", "''") + "'  "
                        If docentry <> "" Then sSql = sSql + " and t0.DocEntry = '" + Replace(docentry, "'", "''") + "'  "
                        If FrDate <> "" Then sSql = sSql + " and t0.DocDate >= '" + Replace(FrDate, "'", "''") + "'  "
                        If ToDate <> "" Then sSql = sSql + " and t0.DocDate <='" + Replace(ToDate, "'", "''") + "'  "
                        ' The SELECT is put in front of the collected conditions; its aliases
                        ' become the grid column titles used below.
                        sSql = " select t0.DocDate 过账日期, t1.ItemCode 物料代码 ,t1.Dscription 物料描述 ,t1.Quantity 数量,t1.PriceAfVAT 税后单价 
                            ,t1.LineTotal 行总计, t1.DocEntry 采购订单, t1.LineNum 采购行 from POR1 t1 left join OPOR t0 on t1.DocEntry = t0.DocEntry " + "   " + sSql

                        ' The query runs once to check for rows and once more to fill the grid's
                        ' data table.
                        dr = Get_DataRow(sSql, GlobalObject.Connection, "")
                        If dr.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific

                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)

                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Link arrows open the item master (object type 4) and the purchase
                            ' order (object type 22).
                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                            oGrid.Columns.Item("采购订单").LinkedObjectType = "22"

                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True '是否可进行顺反序排列
                            Next
                            oForm.Freeze(False)
                        Else
                            ' With no rows the user is told and the grid's table is emptied, so
                            ' earlier results do not remain.
                            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific

                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()

                        End If
                    End If

                ' Before this form closes, its own entry and the parent's entry are removed from
                ' the two maps, which lets the parent take events again.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString())
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown in full in the status bar instead of being
            ' raised to the caller.
            Call GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Menu events on this form are not handled.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
