' Splits one line of a parent form's matrix into two from a small dialog, and clears shared form
' bookkeeping when the dialog closes. On a click of Split, the dialog reads a 1-based row number,
' the line quantity and the quantity to keep. It finds the parent form through the GlobalObject
' dictionary that maps this dialog's UID to it, and edits the parent's DBDataSource directly. The
' chosen line keeps the entered quantity, and a copied record holding the remainder is inserted
' after it. The parent matrix is then reloaded, put into update mode, the new row is selected and
' the dialog closes.
Namespace MMS
Public Class MPS_OUCK2
    Inherits BaseForm

    ''' <summary>
    ''' Only two cases act: an after-action click on the Split item, and a before-action close of
    ''' this form. Any exception not handled inside is reported on the status bar by the outer
    ''' Catch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Runs after the click has been processed. The three inputs come from this
                    ' dialog's edit texts. PvalRow is the 1-based matrix row, so the matching data
                    ' source record is at index PvalRow - 1.
                    If pVal.ItemUID = "Split" And pVal.BeforeAction = False Then
                        Dim _pvalRow As Integer = CLng(IIf(Trim(oForm.Items.Item("PvalRow").Specific.string) = "", 0, CLng(oForm.Items.Item("PvalRow").Specific.string)))
                        Dim _Qty As Double = IIf(Trim(oForm.Items.Item("Qty").Specific.string) = "", 0, CDbl(oForm.Items.Item("Qty").Specific.string))
                        Dim _PackQty As Double = IIf(Trim(oForm.Items.Item("PackQty").Specific.string) = "", 0, CDbl(oForm.Items.Item("PackQty").Specific.string))

                        ' Both checks return before the parent form is touched, and they leave
                        ' this dialog open so the entry can be corrected.
                        If _PackQty <= 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("拆分基准数量不能小于或等于0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If
                        ' Requires PackQty to be strictly below Qty, so each of the two resulting
                        ' lines gets a positive quantity; for example, Qty 10 with PackQty 10 is
                        ' rejected.
                        If _Qty - _PackQty <= 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("拆分基准数量必须小于装箱数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If

                        ' Remainder for the new line: with Qty 10 and PackQty 4, the original line
                        ' is set to 4 and the inserted line to 6.
                        Dim _NewQty As Double = _Qty - _PackQty

                        ' _Count and _ViewOrder become the bases for the new LineId and VisOrder.
                        ' _RowStep stays 0, so every write below targets index _pvalRow, directly
                        ' after the original record.
                        Dim _Count As Integer = 0
                        Dim _LogID As Integer = 0
                        Dim _ViewOrder As Integer = 0
                        Dim _RowStep As Integer = 0

                        Dim _DisExist As Integer = 0

                        Dim oApp As SAPbobsCOM.IApplication
                        Dim oCmp As SAPbobsCOM.Company

                        Dim oParentForm As SAPbouiCOM.Form
                        Dim oFormMatrix As SAPbouiCOM.Matrix
                        Dim oFormDBDS As SAPbouiCOM.DBDataSource

                        ' The parent form is looked up by this dialog's UID. A missing key throws
                        ' and is reported by the outer Catch before anything is changed.
                        oParentForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        oFormMatrix = oParentForm.Items.Item("Mat1").Specific
                        oFormDBDS = oParentForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")

                        Try
                            ' Flush first so unsaved edits in the matrix reach the data source;
                            ' otherwise the LoadFromDataSource in Finally would overwrite them
                            ' with the older values.
                            oFormMatrix.FlushToDataSource()

                            '更新勾选项数量
                            oFormDBDS.SetValue("U_CheckQty", _pvalRow - 1, _PackQty)

                            '查找当前物流箱内最大行号
                            If _DisExist = 0 Then
                                ' _DisExist is 0 here, so the scan always runs. Each record's
                                ' LineId and VisOrder (read as 0 when blank) plus 2 is compared
                                ' with the running maximum. With LineIds 1, 2 and 5, _Count ends
                                ' at 7 and the new line gets LineId 8, above every existing one.
                                For Idx As Integer = 0 To oFormDBDS.Size - 1
                                    If _Count < CDbl(IIf(IIf(IsDBNull(oFormDBDS.GetValue("LineId", Idx)), "", Trim(oFormDBDS.GetValue("LineId", Idx))) = "", 0, oFormDBDS.GetValue("LineId", Idx))) + 2 Then
                                        _Count = CDbl(IIf(IIf(IsDBNull(oFormDBDS.GetValue("LineId", Idx)), "", Trim(oFormDBDS.GetValue("LineId", Idx))) = "", 0, oFormDBDS.GetValue("LineId", Idx))) + 2
                                    End If
                                    If _ViewOrder < CDbl(IIf(IIf(IsDBNull(oFormDBDS.GetValue("VisOrder", Idx)), "", Trim(oFormDBDS.GetValue("VisOrder", Idx))) = "", 0, oFormDBDS.GetValue("VisOrder", Idx))) + 2 Then
                                        _ViewOrder = CDbl(IIf(IIf(IsDBNull(oFormDBDS.GetValue("VisOrder", Idx)), "", Trim(oFormDBDS.GetValue("VisOrder", Idx))) = "", 0, oFormDBDS.GetValue("VisOrder", Idx))) + 2
                                    End If
                                Next
                                _DisExist = 1
                            End If

                            ' The PackQty < Qty check above already guarantees _NewQty is positive
                            ' here.
                            If _NewQty > 0 Then
                                ' InsertRecord shifts the records from index _pvalRow down by one.
                                ' The new record is then filled field by field from the original
                                ' at _pvalRow - 1: text fields are copied trimmed, numeric fields
                                ' through CDbl, and blank date and time fields become Nothing.
                                ' U_CheckQty takes _NewQty instead of the original's value.
                                oFormDBDS.InsertRecord(_pvalRow + _RowStep)
                                oFormDBDS.SetValue("LineId", _pvalRow + _RowStep, _Count + 1)
                                oFormDBDS.SetValue("VisOrder", _pvalRow + _RowStep, _ViewOrder + 1)
                                '勾选数量
                                oFormDBDS.SetValue("U_IsCheck", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_IsCheck", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_IsCheck", _pvalRow - 1))))
                                '默认数量
                                oFormDBDS.SetValue("U_IsDefault", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_IsDefault", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_IsDefault", _pvalRow - 1))))
                                '已确认数量
                                oFormDBDS.SetValue("U_IsConfirm", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_IsConfirm", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_IsConfirm", _pvalRow - 1))))
                                '已生成
                                oFormDBDS.SetValue("U_IsCreate", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_IsCreate", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_IsCreate", _pvalRow - 1))))
                                '开工单
                                oFormDBDS.SetValue("U_OWORNO", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_OWORNO", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_OWORNO", _pvalRow - 1))))
                                '采购单/生产订单
                                oFormDBDS.SetValue("U_PurDoc", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_PurDoc", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_PurDoc", _pvalRow - 1))))
                                '采购单行
                                oFormDBDS.SetValue("U_PurLine", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_PurLine", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_PurLine", _pvalRow - 1))))
                                '物料代码
                                oFormDBDS.SetValue("U_ItemCode", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_ItemCode", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_ItemCode", _pvalRow - 1))))
                                '物料名称
                                oFormDBDS.SetValue("U_ItemName", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_ItemName", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_ItemName", _pvalRow - 1))))
                                '发票数量
                                oFormDBDS.SetValue("U_OUFBQty", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_OUFBQty", _pvalRow - 1))), 0, CDbl(oFormDBDS.GetValue("U_OUFBQty", _pvalRow - 1))))
                                '装箱数量
                                oFormDBDS.SetValue("U_CheckQty", _pvalRow + _RowStep, _NewQty)
                                '入库仓库
                                oFormDBDS.SetValue("U_WhsCode", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_WhsCode", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_WhsCode", _pvalRow - 1))))
                                '货位
                                oFormDBDS.SetValue("U_Location", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_Location", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_Location", _pvalRow - 1))))
                                '生产批号
                                oFormDBDS.SetValue("U_BatchNo", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_BatchNo", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_BatchNo", _pvalRow - 1))))
                                '到货上报时间 - 日期
                                oFormDBDS.SetValue("U_ClaimDate", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_ClaimDate", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_ClaimDate", _pvalRow - 1))))
                                '到货上报时间 - 时间
                                oFormDBDS.SetValue("U_ClaimTime", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_ClaimTime", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_ClaimTime", _pvalRow - 1))))
                                '检验人员
                                oFormDBDS.SetValue("U_CheckUser", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_CheckUser", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_CheckUser", _pvalRow - 1))))
                                '抽检数量
                                oFormDBDS.SetValue("U_SQty", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_SQty", _pvalRow - 1))), 0, CDbl(oFormDBDS.GetValue("U_SQty", _pvalRow - 1))))
                                '合格数
                                oFormDBDS.SetValue("U_GoodQty", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_GoodQty", _pvalRow - 1))), 0, CDbl(oFormDBDS.GetValue("U_GoodQty", _pvalRow - 1))))
                                '不良数
                                oFormDBDS.SetValue("U_GoodQty2", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_GoodQty2", _pvalRow - 1))), 0, CDbl(oFormDBDS.GetValue("U_GoodQty2", _pvalRow - 1))))
                                '失败数
                                oFormDBDS.SetValue("U_FaiQty", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_FaiQty", _pvalRow - 1))), 0, CDbl(oFormDBDS.GetValue("U_FaiQty", _pvalRow - 1))))
                                '检验结果
                                oFormDBDS.SetValue("U_FResult", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_FResult", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_FResult", _pvalRow - 1))))
                                '上架结果
                                oFormDBDS.SetValue("U_SResult", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_SResult", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_SResult", _pvalRow - 1))))
                                '检验时间 - 日期
                                oFormDBDS.SetValue("U_PlanTDate", _pvalRow + _RowStep, IIf(Trim(oFormDBDS.GetValue("U_PlanTDate", _pvalRow - 1)) = "", Nothing, Trim(oFormDBDS.GetValue("U_PlanTDate", _pvalRow - 1))))
                                '检验时间 - 时间
                                oFormDBDS.SetValue("U_PlanTTime", _pvalRow + _RowStep, IIf(Trim(oFormDBDS.GetValue("U_PlanTTime", _pvalRow - 1)) = "", Nothing, Trim(oFormDBDS.GetValue("U_PlanTTime", _pvalRow - 1))))
                                '上架时间 - 日期
                                oFormDBDS.SetValue("U_DueDate", _pvalRow + _RowStep, IIf(Trim(oFormDBDS.GetValue("U_DueDate", _pvalRow - 1)) = "", Nothing, Trim(oFormDBDS.GetValue("U_DueDate", _pvalRow - 1))))
                                '上架时间 - 时间
                                oFormDBDS.SetValue("U_DueTime", _pvalRow + _RowStep, IIf(Trim(oFormDBDS.GetValue("U_DueTime", _pvalRow - 1)) = "", Nothing, Trim(oFormDBDS.GetValue("U_DueTime", _pvalRow - 1))))
                                '是否退货
                                oFormDBDS.SetValue("U_IsReturn", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_IsReturn", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_IsReturn", _pvalRow - 1))))
                                '转换批号
                                oFormDBDS.SetValue("U_TransLot", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_TransLot", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_TransLot", _pvalRow - 1))))
                                '采购单/退货单
                                oFormDBDS.SetValue("U_RetDoc", _pvalRow + _RowStep, IIf(IsDBNull(Trim(oFormDBDS.GetValue("U_RetDoc", _pvalRow - 1))), "", Trim(oFormDBDS.GetValue("U_RetDoc", _pvalRow - 1))))

                                ' The counters advance so that another insert in the same pass
                                ' would receive the next LineId and VisOrder.
                                _LogID += 1
                                _Count += 1
                                _ViewOrder += 1
                            End If
                        Catch ex As Exception
                            ' A split that fails partway is undone: the new record, if already
                            ' inserted, is removed and the original line gets its quantity back,
                            ' so the matrix reloads as it was. The error is shown on the status bar.
                            If oFormDBDS.Size > oFormMatrix.RowCount Then oFormDBDS.RemoveRecord(_pvalRow + _RowStep)
                            oFormDBDS.SetValue("U_CheckQty", _pvalRow - 1, _Qty)
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            ' Runs after both success and rollback, so the matrix always shows the
                            ' data source's current state.
                            oFormMatrix.LoadFromDataSource()
                            ' Switching from OK to update mode marks the parent form as holding
                            ' changes. Forms already in another mode are left as they are.
                            If oParentForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                oParentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If

                            ' The inserted record sits at index _pvalRow, which is matrix row
                            ' _pvalRow + 1 because matrix rows count from 1. A failed selection is
                            ' ignored so the dialog still closes.
                            Try
                                '更新新增行选择状态
                                oFormMatrix.SelectRow(_pvalRow + _RowStep + 1, True, True)
                            Catch ex As Exception
                            End Try

                            ' The dialog closes after every split attempt, whether it succeeded or
                            ' was rolled back.
                            oForm.Close()
                        End Try
                    End If
                ' Before the close completes, both mappings are dropped. First, Form_ModuleHas
                ' loses the entry keyed by the parent's UID, which is read from
                ' Module_FormModuleHas; then Module_FormModuleHas loses this dialog's own entry.
                ' The order matters because the parent's UID can no longer be found once the
                ' second entry is gone.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Menu events are not handled here. BubbleEvent is left unchanged, so default processing
    ''' continues.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
