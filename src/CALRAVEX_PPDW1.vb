' Implements a pick-list dialog that loads qualifying purchase-inspection lines into a grid and
' copies the selected ones into a parent form's header and detail data sources. Everything runs
' through one ItemEvent handler that branches on event type. Choose-from-list results fill the
' CardCode, CardName and PDDoc user data sources. The DataLoad click queries matching lines into
' the grid. The Select click turns the selected grid rows into an IN list, requeries them, fills
' @SJ_PPDW and @SJ_PPDW1 on the parent form and closes the dialog. The parent is found through
' Module_FormModuleHas keyed by this dialog's UID, and the close handler removes that entry, so
' the lookup has to happen before the dialog closes.
Namespace MMS
 ''' <summary>
 ''' Only ItemEvent does any work; MenuEvent is overridden as an empty handler.
 ''' </summary>
 Public Class CALRAVEX_PPDW1 : Inherits BaseForm
    ''' <summary>
    ''' Every branch acts only on after-action events except FORM_CLOSE, which acts before the form
    ''' goes away; any exception not caught locally ends in the outer Catch as a status-bar message.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Choose-from-list values are read only after the list closes, when the chosen
                    ' record is available in pVal.
                    If pVal.BeforeAction = False Then
                        ' The CardCode and CardName lists both set both fields, so picking by
                        ' either one keeps code and name consistent; each assignment has its own
                        ' Try so a failure reading one column still lets the other be set.
                        If pVal.ItemUID = "CardCode" Then
                            Try
                                oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try

                        ElseIf pVal.ItemUID = "PDDoc" Then
                            Try
                                oForm.DataSources.UserDataSources.Item("PDDoc").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Select pushes the chosen grid rows into the parent form and then closes this
                    ' dialog.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' strKeys collects one quoted literal per selected row, each followed by a
                        ' comma; the closing "'')" adds an empty literal to absorb the trailing
                        ' comma, e.g. two rows give ('12*3','12*5','').
                        Dim strKeys As String = "("
                        Dim rows As SAPbouiCOM.SelectedRows
                        Dim str As String
                        Dim rs As DataRow()
                        Dim rowid As Integer

                        Dim grid As SAPbouiCOM.Grid
                        ' The card code is checked on the form item itself, and the click is
                        ' abandoned with a status message when it is blank.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请重新查询数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        grid = oForm.Items.Item("Grid").Specific
                        ' SelectedRows with ot_SelectionOrder returns grid row indices in the
                        ' order they were clicked, and GetDataTableRowIndex turns each into a
                        ' DataTable row; this mapping matters because DataLoad makes every column
                        ' sortable, so grid order can differ from DataTable order.
                        rows = grid.Rows.SelectedRows
                        If rows.Count > 0 Then
                            ' Type S, or any grid without a 单号 column, keys selections by
                            ' inspection line. Otherwise selections key by 单号 and query delivery
                            ' notices instead.
                            If oForm.DataSources.UserDataSources.Item("Type").Value = "S" OrElse Not GridHasColumn(grid, "单号") Then
                                For rowid = 0 To rows.Count - 1
                                    strKeys = strKeys & "'" & Replace(CStr(grid.DataTable.GetValue("内部编号", grid.GetDataTableRowIndex(rows.Item(rowid, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(grid.DataTable.GetValue("内部行编号", grid.GetDataTableRowIndex(rows.Item(rowid, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                                Next
                                strKeys = strKeys + "'')"
                                ' The lines are requeried instead of read from the grid, so only
                                ' rows that still meet the status, check and quantity filters at
                                ' click time are copied, and extra fields such as 采购订单行, 批次编号 and
                                ' the three warehouses become available. 不合格数量 is U_ChkQty when
                                ' FResult is 'N' and InQty is 0, otherwise U_LQty: with ChkQty 100
                                ' and LQty 20, FResult 'N' with InQty 0 gives 100, and FResult 'Y'
                                ' gives 20. 废品仓 is the same configured warehouse on every row.
                                str = "select" & vbTab & "t0.DocNum as [采购送检单], " & vbLf & _
                        vbTab & vbTab & "t1.VisOrder + 1 as [行次],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_PurDoc,'') as [采购订单],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_PurLine,'') as [采购订单行],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_ItemCode,'') as [物料编码],  " & vbLf & _
                        vbTab & vbTab & "isnull(t2.ItemName,'') as [物料描述],  " & vbLf & _
                        vbTab & vbTab & "isnull(t2.U_ItemGG,'') as [规格],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_ChkQty,0) as [送检数量],  " & vbLf & _
                        vbTab & vbTab & "case when isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0 then t1.U_ChkQty else t1.U_LQty end  as [不合格数量],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_Unit,'')  as [采购计量单位],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_BatchNo,'')  as [批次编号],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_MWarehouse,'') as [MRB仓],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_TWarehouse,'') as [目标仓],  " & vbLf & _
                        vbTab & vbTab & "'" & Replace(MMS_INIT.whsCodeForSRC, "'", "''") & "' as [废品仓],  " & vbLf & _
                        vbTab & vbTab & "isnull(t1.U_MWarehouse,'') as [仓库],  " & vbLf & _
                        vbTab & vbTab & "t0.U_PrtDate as [送检日期],  " & vbLf & _
                        vbTab & vbTab & "t1.U_DueDate as [检验日期],  " & vbLf & _
                        vbTab & vbTab & "isnull(t0.u_cardCode,'') as [供应商编号],  " & vbLf & _
                        vbTab & vbTab & "isnull(t0.u_cardName,'') as [供应商名称],  " & vbLf & _
                        vbTab & vbTab & "t0.DocEntry as [内部编号],  " & vbLf & _
                        vbTab & vbTab & "t1.LineId as [内部行编号]  " & vbLf & _
                        "from [@SJ_PURC] t0" & _
                        " inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry   " & vbLf & _
                        vbTab & "inner join OITM t2 on t2.ItemCode = t1.U_ItemCode " & vbLf & _
                        "where t0.U_Status <> 'C'   " & vbLf & _
                        vbTab & "and t1.U_IsCheck = 'Y'  " & vbLf & _
                        vbTab & "and t1.U_IsCreate = 'Y'  " & vbLf & _
                        vbTab & "and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0)) " & vbLf & _
                        "    and cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in " & strKeys & vbLf & _
                    "order by t0.DocEntry,t1.VisOrder "
                            Else
                                ' In this path the keys are 单号 values and the query reads
                                ' shipment-notice rows from the CRMRL database, joined to OPOR on
                                ' PONUM.
                                For rowid = 0 To rows.Count - 1
                                    strKeys = strKeys & "'" & Replace(CStr(grid.DataTable.GetValue("单号", grid.GetDataTableRowIndex(rows.Item(rowid, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                                Next
                                strKeys = strKeys + "'')"
                                str = " select " & _
                                         "'WBO' 数据类型, Isnull(t1.PONUM,'') 采购单号, Isnull(t1.LineNum,'') 行号,Isnull(t1.ItemCode,'') 产品代码, Isnull(t1.ItemName,'') 名称型号," & _
                                         "Isnull(t1.SQty,0) 待送检数量,Isnull(t1.UM,'') 单位, " & _
                                         "Isnull(t1.ID,'') 单号, Isnull(t1.shipId,'') 送货通知单,Isnull( t2.CardCode,'') 供应商代码, Isnull(t2.CardName,'') 供应商名称 from CRMRL..shiptzd t1 left join OPOR t2 on t1.PONUM = t2.DocEntry where t1.ID in   " & strKeys
                            End If
                            ' Get_DataRow returns an array of rows, so the later code checks
                            ' emptiness with Length.
                            rs = PublicClass.PublicFun.Get_DataRow(str, GlobalObject.Connection, "")
                            Dim oFormParent As SAPbouiCOM.Form
                            ' Module_FormModuleHas maps this dialog's UID to the parent form's
                            ' UID, and that mapping must still exist here, before oForm.Close runs
                            ' the FORM_CLOSE cleanup.
                            oFormParent = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                            ' Freezing the parent stops it redrawing during many SetValue calls;
                            ' both the Catch path and the normal path unfreeze it afterwards.
                            oFormParent.Freeze(True)
                            Dim mat1 As SAPbouiCOM.Matrix = oFormParent.Items.Item("Mat1").Specific
                            ' The matrix and the detail source are cleared so a new selection
                            ' replaces the previous lines instead of adding to them; only the
                            ' header fields set below are overwritten.
                            mat1.Clear()
                            Dim strGroupSql As String = ""
                            Dim dbds_D As SAPbouiCOM.DBDataSource
                            Dim dbds_H As SAPbouiCOM.DBDataSource
                            dbds_D = oFormParent.DataSources.DBDataSources.Item("@SJ_PPDW1")
                            dbds_H = oFormParent.DataSources.DBDataSources.Item("@SJ_PPDW")
                            dbds_D.Clear()

                            Try
                                ' With no rows returned the parent keeps an empty matrix, and the
                                ' dialog still closes.
                                If rs.Length > 0 Then
                                    ' The header takes code and name from this dialog's user data
                                    ' sources, not from the query rows.
                                    dbds_H.SetValue("U_CardCode", 0, Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value))
                                    dbds_H.SetValue("U_CardName", 0, Trim(oForm.DataSources.UserDataSources.Item("CardName").Value))

                                    ' The partner's GroupCode from OCRD goes into U_CadsGroup;
                                    ' this is skipped when the code is blank or no partner
                                    ' matches, and any earlier header value then stays.
                                    If Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value) <> "" Then
                                        strGroupSql = "SELECT GroupCode FROM OCRD  WHERE CardCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value), "'", "''") & "' "
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(strGroupSql, GlobalObject.Connection, "")
                                        If RecordSet.Length > 0 Then
                                            dbds_H.SetValue("U_CadsGroup", 0, Trim(RecordSet(0).Item(0)))
                                        End If
                                    End If
                                    ' Rows are inserted at the same offset that SetValue then
                                    ' targets, so detail order follows the query's ORDER BY on
                                    ' DocEntry and VisOrder.
                                    For rowid = 0 To rs.Length - 1
                                        dbds_D.InsertRecord(rowid)
                                        ' U_PchkDoc gets the user-facing DocNum, while U_PchkLine
                                        ' gets the internal LineId rather than the displayed 行次.
                                        dbds_D.SetValue("U_PchkDoc", rowid, Trim(rs(rowid).Item("采购送检单")))
                                        dbds_D.SetValue("U_PchkLine", rowid, Trim(rs(rowid).Item("内部行编号")))
                                        dbds_D.SetValue("U_PurDoc", rowid, Trim(rs(rowid).Item("采购订单")))
                                        dbds_D.SetValue("U_PurLine", rowid, Trim(rs(rowid).Item("采购订单行")))
                                        dbds_D.SetValue("U_ItemCode", rowid, Trim(rs(rowid).Item("物料编码")))
                                        dbds_D.SetValue("U_ItemName", rowid, Trim(rs(rowid).Item("物料描述")))
                                        dbds_D.SetValue("U_ItemGG", rowid, Trim(rs(rowid).Item("规格")))
                                        dbds_D.SetValue("U_ChkQty", rowid, Trim(rs(rowid).Item("送检数量")))
                                        dbds_D.SetValue("U_LQty", rowid, Trim(rs(rowid).Item("不合格数量")))
                                        ' U_OutQty starts out equal to U_LQty; both are copied
                                        ' from 不合格数量.
                                        dbds_D.SetValue("U_OutQty", rowid, Trim(rs(rowid).Item("不合格数量")))
                                        dbds_D.SetValue("U_BatchNo", rowid, Trim(rs(rowid).Item("批次编号")))
                                        dbds_D.SetValue("U_Unit", rowid, Trim(rs(rowid).Item("采购计量单位")))
                                        dbds_D.SetValue("U_MWhsCode", rowid, Trim(rs(rowid).Item("MRB仓")))
                                        dbds_D.SetValue("U_GWhsCode", rowid, Trim(rs(rowid).Item("目标仓")))
                                        ' 废品仓 is the warehouse literal built into the query, so
                                        ' every detail line gets the same scrap warehouse.
                                        dbds_D.SetValue("U_SWhsCode", rowid, Trim(rs(rowid).Item("废品仓")))
                                        dbds_D.SetValue("U_CardCode", rowid, Trim(rs(rowid).Item("供应商编号")))
                                        dbds_D.SetValue("U_CardName", rowid, Trim(rs(rowid).Item("供应商名称")))
                                    Next
                                    ' LoadFromDataSource copies the filled detail source into the
                                    ' matrix display; without it the matrix would stay empty.
                                    mat1.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                ' On failure the parent is unfrozen before the modal message box
                                ' appears, and execution then continues to the normal unfreeze and
                                ' close below.
                                oFormParent.Freeze(False)
                                SboApplication.MessageBox(ex.Message, 1, "Ok", "", "")
                            End Try

                            oFormParent.Freeze(False)
                            ' Closing raises FORM_CLOSE, whose before-action branch removes this
                            ' dialog from the form maps.
                            oForm.Close()
                        ElseIf rows.Count = 0 Then
                            ' With nothing selected the dialog stays open so the user can pick
                            ' rows.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    End If
                    ' DataLoad fills the grid that Select later reads.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim strwh As String = ""
                        Dim STR As String
                        Dim rs As DataRow()

                        ' At least one of card code or purchase document must be entered; either
                        ' one alone is enough.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            If Trim(oForm.Items.Item("PDDoc").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("请录入要查询的客户编码或采购订单编号！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' strwh adds AND conditions; when both fields are filled, both filters
                        ' apply together.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) <> "" Then
                            strwh = "AND T0.U_CardCode = '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "'"
                        End If
                        If Trim(oForm.Items.Item("PDDoc").Specific.String) <> "" Then
                            strwh = strwh & "AND T0.DocEntry = '" & Replace(Trim(oForm.Items.Item("PDDoc").Specific.String), "'", "''") & "'"
                        End If
                        ' Unlike the Select query, this one leaves out lines with U_IsReturn set
                        ' to 'Y' and shows U_FWarehouse as 仓库. 内部编号 and 内部行编号 are included so
                        ' Select can build its keys from them.
                        STR = "select" & vbTab & "t0.DocNum as [采购送检单], " & vbLf & _
                                        vbTab & vbTab & "t1.VisOrder + 1 as [行次],  " & vbLf & _
                                        vbTab & vbTab & "t1.U_PurDoc as [采购订单],  " & vbLf & _
                                        vbTab & vbTab & "t1.U_ItemCode as [物料编码],  " & vbLf & _
                                        vbTab & vbTab & "isnull(t2.ItemName,'') as [物料描述],  " & vbLf & _
                                        vbTab & vbTab & "isnull(t2.U_ItemGG,'') as [规格],  " & vbLf & _
                                        vbTab & vbTab & "case when isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0 then t1.U_ChkQty else t1.U_LQty end  as [不合格数量],  " & vbLf & _
                                        vbTab & vbTab & "t1.U_FWarehouse as [仓库],  " & vbLf & _
                                        vbTab & vbTab & "t0.U_PrtDate as [送检日期],  " & vbLf & _
                                        vbTab & vbTab & "t1.U_DueDate as [检验日期],  " & vbLf & _
                                        vbTab & vbTab & "t0.DocEntry as [内部编号],  " & vbLf & _
                                        vbTab & vbTab & "t1.LineId as [内部行编号]  " & vbLf & _
                                        "from [@SJ_PURC] t0" & _
                                        " inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry   " & vbLf & _
                                        vbTab & "inner join OITM t2 on t2.ItemCode = t1.U_ItemCode " & vbLf & _
                                        "where t0.U_Status <> 'C'   " & vbLf & _
                                        vbTab & "and t1.U_IsCheck = 'Y'  " & vbLf & _
                                        vbTab & "and t1.U_IsCreate = 'Y'  " & vbLf & _
                                        vbTab & "and isnull(t1.U_IsReturn,'N') = 'N'  " & vbLf & _
                                        vbTab & "and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0)) " & vbLf & _
                                        strwh & _
                                        vbLf & "order by t0.DocEntry,t1.VisOrder "
                        ' The query runs once here to test for rows, and again through
                        ' ExecuteQuery to fill the grid's DataTable.
                        rs = PublicClass.PublicFun.Get_DataRow(STR, GlobalObject.Connection, "")
                        If rs.Length > 0 Then
                            Try
                                oForm.Freeze(True)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(STR)

                                ' Binding the grid to the DataTable named DataTable makes the
                                ' query's columns, including the two key columns, the grid's
                                ' columns.
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                ' Every column is read-only and sortable; sorting is the reason
                                ' Select has to map grid rows back to DataTable rows.
                                For colid = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(colid).Editable = False
                                    oGrid.Columns.Item(colid).TitleObject.Sortable = True
                                Next

                                ' The key columns are hidden but stay in the DataTable, where
                                ' Select reads them.
                                oGrid.Columns.Item("内部编号").Visible = False
                                oGrid.Columns.Item("内部行编号").Visible = False

                                ' LinkedObjectType takes Business One object type codes and puts
                                ' link arrows on the purchase order, item and warehouse columns.
                                CObj(oGrid.Columns.Item("采购订单")).LinkedObjectType = "22"
                                CObj(oGrid.Columns.Item("物料编码")).LinkedObjectType = "4"
                                CObj(oGrid.Columns.Item("仓库")).LinkedObjectType = "64"
                            Catch ex As Exception
                            Finally
                                ' Finally unfreezes the form even when column setup throws, whose
                                ' exception is otherwise dropped.
                                oForm.Freeze(False)
                            End Try
                        Else
                            ' An empty result clears the grid, so rows left from an earlier load
                            ' cannot be selected and sent to the parent.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Form_ModuleHas is keyed by the parent UID string taken from
                        ' Module_FormModuleHas, so it is removed first, while that mapping still
                        ' exists.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' ex.ToString includes the stack trace in the status-bar error text.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the grid's DataTable columns for an exact, case-sensitive name match. The DataLoad
    ''' query here has no 单号 column, so grids filled by it always take the inspection-line path in
    ''' Select.
    ''' </summary>
    Private Function GridHasColumn(ByVal grid As SAPbouiCOM.Grid, ByVal colName As String) As Boolean
        For i As Integer = 0 To grid.DataTable.Columns.Count - 1
            If grid.DataTable.Columns.Item(i).Name = colName Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Menu events reaching this form have no effect, and BubbleEvent is left unchanged.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
