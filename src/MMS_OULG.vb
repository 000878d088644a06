' Drives an SAP Business One form whose header is the @SJ_OULG data source and whose matrix Mat1
' is backed by @SJ_OULG1. ItemEvent keeps the quantity fields consistent when they are validated,
' stamps check date and time when FResult changes, fills matrix rows from choose-from-list picks,
' and opens linked forms. MenuEvent_FormCreate builds the form from an embedded XML resource,
' narrows its modes by user right and then calls Set_FormData for defaults. A parent and the child
' opened by CopyFrom are linked through GlobalObject.Form_ModuleHas and Module_FormModuleHas: the
' parent is blocked while the link exists, and when the child closes the link is dropped and the
' parent re-finds its document.
Imports System.Xml, System.IO, System.Reflection
Imports PublicClass

Namespace MMS
''' <summary>
''' Handles the form's UI events through the ItemEvent and MenuEvent overrides of BaseForm, and
''' offers the form-creation and layout-key entry points below.
''' </summary>
Public Class MMS_OULG
    Inherits BaseForm
    ''' <summary>
    ''' Shared, so every instance of this class reads and writes the same single value.
    ''' </summary>
    Public Shared sProCode As String
    ''' <summary>
    ''' Routes each event by type; any exception thrown inside the Select, such as CDbl failing on
    ''' non-numeric text in a quantity field, is caught at the end and shown in full on the status
    ''' bar instead of reaching the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        ' The form is looked up before the parent-child guard, so it must still exist in the
        ' application's Forms collection for every event that reaches this handler.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent form to the child form it opened. While a child is open,
        ' the parent's events are cancelled and the child is brought to the front. The Select
        ' below does not run for this event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If
        Try

            Select Case pVal.EventType
                ' No BeforeAction test is made here, so these recalculations run in whichever
                ' phase a changed-item validate event arrives. Every quantity read below treats a
                ' blank field as 0 by replacing an empty trimmed string with 0 before CDbl. For
                ' example, SQty "100" with LQty blank reads as 100 and 0.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.ItemUID = "GoodQty" AndAlso pVal.ItemChanged Then
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                        ' Checks whether GoodQty + GoodQty2 + LQty is more than SQty. For example,
                        ' with SQty 100, GoodQty2 10 and LQty 5, a GoodQty entry of 90 gives 105,
                        ' which is over the limit.
                        If CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                            ' On overflow, GoodQty is cut back to whatever SQty leaves after
                            ' GoodQty2 and LQty: 100 - 10 - 5 = 85 in the example. When that
                            ' remainder is zero or negative, GoodQty becomes 0 instead.
                            If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) > 0 Then
                                oDBDataSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            Else
                                oDBDataSource.SetValue("U_GoodQty", 0, 0)
                            End If
                            GlobalObject.SboApplication.SetStatusBarMessage("合格总数量超出了送检数量，已自动调整数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Else
                            ' Within the limit, LQty absorbs the remainder, so the three fields
                            ' again add up to SQty. For example, GoodQty 80 with GoodQty2 10 and
                            ' SQty 100 sets LQty to 10.
                            oDBDataSource.SetValue("U_LQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                        End If
                        ' The SQty > 0 test keeps the division from running with a zero divisor.
                        ' PassRate is GoodQty as a percentage of SQty, read after the adjustment
                        ' above, so GoodQty 80 of SQty 100 gives 80.
                        If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                            oDBDataSource.SetValue("U_PassRate", 0, CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) * 100)
                        Else
                            oDBDataSource.SetValue("U_PassRate", 0, 0)
                        End If
                        ' ComQty is always ChkQty minus the current LQty. It can come out negative
                        ' here, because no clamp is applied in this branch.
                        oDBDataSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                    ElseIf pVal.ItemUID = "GoodQty2" AndAlso pVal.ItemChanged Then
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                        ' Uses the same overflow test as the GoodQty branch, but the field that
                        ' gets clamped is still GoodQty, not the GoodQty2 value just entered.
                        If CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                            If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) > 0 Then
                                ' For example, with SQty 100, GoodQty 60 and LQty 5, entering
                                ' GoodQty2 50 gives a total of 115, so GoodQty becomes 100 - 50 -
                                ' 5 = 45.
                                oDBDataSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            Else
                                oDBDataSource.SetValue("U_GoodQty", 0, 0)
                            End If
                            ' LQty is then refilled from whatever SQty leaves after both good
                            ' quantities, floored at 0 so it cannot go negative. Continuing the
                            ' example, once GoodQty reads 45 this gives 100 - 45 - 50 = 5.
                            oDBDataSource.SetValue("U_LQty", 0, Math.Max(0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                            oDBDataSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            GlobalObject.SboApplication.SetStatusBarMessage("合格总数量超出了送检数量,已自动调整!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Else
                            ' Within the limit, LQty again takes the remainder, which keeps
                            ' GoodQty + GoodQty2 + LQty equal to SQty.
                            oDBDataSource.SetValue("U_LQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                        End If
                        ' Recomputes PassRate and ComQty in the same way as the GoodQty branch,
                        ' guarding against a zero SQty.
                        If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                            oDBDataSource.SetValue("U_PassRate", 0, CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) * 100)
                        Else
                            oDBDataSource.SetValue("U_PassRate", 0, 0)
                        End If
                        oDBDataSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                    ElseIf pVal.ItemUID = "LQty" AndAlso pVal.ItemChanged Then
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                        ' When LQty is the field that changed, the two good quantities give way to
                        ' it, and LQty itself is never altered.
                        If CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                            ' If SQty minus GoodQty2 minus LQty is still positive, GoodQty takes
                            ' that amount. GoodQty2 is then recomputed from the updated GoodQty,
                            ' so the three fields add up to SQty again.
                            If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) > 0 Then
                                oDBDataSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                oDBDataSource.SetValue("U_GoodQty2", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            Else
                                ' Otherwise GoodQty is zeroed and GoodQty2 keeps what remains,
                                ' floored at 0. For example, SQty 100 with LQty 95 and GoodQty2 10
                                ' leaves 100 - 0 - 95 = 5 for GoodQty2.
                                oDBDataSource.SetValue("U_GoodQty", 0, 0)
                                oDBDataSource.SetValue("U_GoodQty2", 0, Math.Max(0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                            End If
                            GlobalObject.SboApplication.SetStatusBarMessage("合格总数量超出了送检数量,已自动调整!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Else
                            ' Within the limit, GoodQty takes the remainder. For example, SQty
                            ' 100, GoodQty2 10 and LQty 20 set GoodQty to 70.
                            oDBDataSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                        End If
                        If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                            oDBDataSource.SetValue("U_PassRate", 0, CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) * 100)
                        Else
                            oDBDataSource.SetValue("U_PassRate", 0, 0)
                        End If
                        oDBDataSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                        ' FResult follows the freshly written ComQty: a ComQty of exactly 0 sets
                        ' it to N, and any other value, negative ones included, sets it to Y.
                        If CDbl(IIf(Trim(oForm.Items.Item("ComQty").Specific.string) = "", 0, oForm.Items.Item("ComQty").Specific.string)) = 0 Then
                            oDBDataSource.SetValue("U_FResult", 0, "N")
                        Else
                            oDBDataSource.SetValue("U_FResult", 0, "Y")
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Builds an HHmm time string by zero-padding single-digit parts, so 9:05
                    ' becomes "0905" and 14:30 becomes "1430".
                    Dim sHour As String = "", sMin As String = ""
                    If Len(CStr(Now.Hour)) = 1 Then
                        sHour = "0" & Now.Hour
                    Else
                        sHour = Now.Hour
                    End If
                    If Len(CStr(Now.Minute)) = 1 Then
                        sMin = "0" & Now.Minute
                    Else
                        sMin = Now.Minute
                    End If
                    Dim oDBDS As SAPbouiCOM.DBDataSource
                    oDBDS = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                    ' Acts only after FResult's combo selection has been applied, so U_FResult in
                    ' the data source already holds the new choice.
                    If pVal.BeforeAction = False And pVal.ItemUID = "FResult" Then
                        Dim oDs As SAPbouiCOM.DBDataSource
                        Dim sDate As String
                        ' Choosing N stamps the check time and date and forces ComQty to 0.
                        ' Freezing the form keeps it from redrawing between these writes.
                        If Trim(oDBDS.GetValue("U_FResult", 0)) = "N" Then
                            sDate = Get_NowDate(GlobalObject.Connection) '获取当前日期
                            oForm.Freeze(True)
                            Set_ItemValue_DBS("U_ChkTime", oForm, sHour & sMin, "@SJ_OULG", "WL_XL")
                            Set_ItemValue_DBS("U_ChkDate", oForm, sDate, "@SJ_OULG", "WL_XL")
                            oDs = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                            oDs.SetValue("U_ComQty", 0, 0)
                            oForm.Freeze(False)
                        ElseIf Trim(oDBDS.GetValue("U_FResult", 0)) = "Y" Then
                            Dim sCurDate As String = Get_NowDate(GlobalObject.Connection)
                            oForm.Freeze(True)
                            Set_ItemValue_DBS("U_ChkTime", oForm, sHour & sMin, "@SJ_OULG", "WL_XL")
                            Set_ItemValue_DBS("U_ChkDate", oForm, sCurDate, "@SJ_OULG", "WL_XL")
                            Dim oDBDS1 As SAPbouiCOM.DBDataSource
                            oDBDS1 = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                            If CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) >= 0 Then
                                oDBDS1.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("不合格超出了送检数量,已自动调整收货数量为0!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oDBDS1.SetValue("U_ComQty", 0, 0)
                            End If
                            Set_ItemValue_DBS("U_ChkDate", oForm, sCurDate, "@SJ_OULG", "WL_XL")
                            oForm.Freeze(False)
                        End If
                    End If
                ' The matrix is fetched for every choose-from-list event, whichever item raised
                ' it.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMat As SAPbouiCOM.Matrix
                    oMat = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        ' Copies the chosen record's Code, Name, U_InspeType, U_Remark and
                        ' U_FieldType into the picked row. Each copy sits in its own Try, so one
                        ' failing field does not stop the others from being filled.
                        If pVal.ItemUID = "Mat1" AndAlso pVal.ColUID = "DetePro" Then
                            Try
                                oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat.Columns.Item("DeteName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                ' FieldType is a combo, so it is set by selecting the entry whose
                                ' value matches, not by writing text into it.
                                oMat.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception
                            End Try
                            Try
                                ' Appends a fresh row once the picked row has a DetePro, and
                                ' flushes the matrix to @SJ_OULG1 so the data source matches the
                                ' grid. The Finally block moves focus back to the picked row's
                                ' DetePro cell even if adding the row fails.
                                If oMat.VisualRowCount > 0 Then
                                    If Trim(oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                        oMat.AddRow(1)
                                        oMat.FlushToDataSource()
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End Try
                        ElseIf pVal.ItemUID = "BadRes" Then
                            Try
                                ' BadRes and CheckUser take only the chosen record's Code, and a
                                ' failure is swallowed so the field simply stays unchanged.
                                oForm.Items.Item("BadRes").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Both branches here run only after the click. Each of them reassigns oForm to
                    ' the form it opens.
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        ' Comparing the mode with fm_ADD_MODE and then with False makes this true
                        ' whenever the form is not in add mode, which blocks CopyFrom in every
                        ' other mode.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE = False Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' Opens the child list form from an embedded resource and records the link
                        ' in both directions. A second CopyFrom on the same parent would try to
                        ' add a duplicate key, but the guard at the top of the handler blocks the
                        ' parent's events while the child is open.
                        oForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("CXSP.生产订单列表.xml"), GlobalObject.FormCount, "")
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    ElseIf pVal.ItemUID = "LChkPDoc" And pVal.BeforeAction = False Then
                        ' Single quotes in ChkPDoc are doubled so the typed value stays inside the
                        ' SQL string literal. The linked form is opened only when a matching
                        ' DocEntry exists, and it is loaded with the DocEntry from the first row
                        ' of the result.
                        Dim sSql As String = " select TOP 1 DocEntry from [@SJ_INVC] where DocEntry = '" & Replace(CStr(oForm.Items.Item("ChkPDoc").Specific.string), "'", "''") & "'"
                        GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            oForm = FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("CXSP.采购送检单.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "", "DocNum")
                            oForm.Visible = True
                        End If
                    End If
                    ' Before the press on button "1" is processed in add or update mode,
                    ' Menu_Del_MatErrRow is called with Mat1, @SJ_OULG1 and the U_DetePro column.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Menu_Del_MatErrRow("Mat1", "@SJ_OULG1", oForm, "U_DetePro", "", "", "")
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Runs only when the closing form is a child recorded in
                        ' Module_FormModuleHas. Its parent's DocNum is read first, then both map
                        ' entries are removed, which unblocks the parent.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Dim oForm1 As SAPbouiCOM.Form
                            Dim sDocNum As String
                            oForm1 = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            sDocNum = Trim(oForm1.Items.Item("DocNum").Specific.string)
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                            Try
                                oForm1.Freeze(True)
                                oForm1.Refresh()
                                ' When the parent has a document number, it is switched to find
                                ' mode, DocNum is enabled and refilled, and button "1" is clicked
                                ' so the parent reloads that document. Any failure is ignored, and
                                ' the Finally block always unfreezes the parent.
                                If sDocNum <> "" Then
                                    oForm1.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    oForm1.Items.Item("DocNum").Enabled = True
                                    oForm1.Items.Item("DocNum").Specific.string = sDocNum
                                    oForm1.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            Catch ex As Exception

                            Finally
                                oForm1.Freeze(False)
                            End Try

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After button "1" is pressed, a form that is still in add mode with an empty
                    ' ItemCode is closed.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            If Trim(oForm.Items.Item("ItemCode").Specific.String) = "" Then
                                oForm.Close()
                            End If
                        End If
                    End If

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' After menu 1292 is chosen, a row is appended to Mat1 on whichever form is active, keyed on
    ''' the DetePro column.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow("@SJ_OULG1", "Mat1", oForm, "DetePro", "")
        End If
    End Sub
    ''' <summary>
    ''' Uses the active form's DocNum as the layout key, so printing works on the current document.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        'MenuEvent——菜单事件       docFormXml——窗体XML   bModule——是否是模块窗体，布尔类型   
        Dim oForm As SAPbouiCOM.Form
        ' The form is built in the before-action phase from the XML resource named by docFormXml.
        If pVal.BeforeAction = True Then
            oForm = FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            ' Super users keep the modes the form was created with. For other users, right RL_PCIR
            ' equal to F enables every mode; any other value opens the form in OK mode and allows
            ' only find and add.
            If Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If Get_FormRight("RL_PCIR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Find
                    ' SupportedModes is a set of flags, so adding afm_Add to afm_Find lets the
                    ' form support both modes together.
                    oForm.SupportedModes = oForm.SupportedModes + SAPbouiCOM.BoAutoFormMode.afm_Add
                End If
            End If
            Set_FormData(oForm)
            oForm.Visible = True   '显示窗体
        End If
    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDocDate As String, sUser As String
        sDocDate = Get_NowDate(GlobalObject.Connection)
        sUser = GlobalObject.SboApplication.Company.UserName
        oForm.Freeze(True)
        oForm.ReportType = "A002"
        Set_ItemValue_DBS("U_PrtDate", oForm, sDocDate, "@SJ_OULG", "WL_XL")
        Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_OULG", "WL_XL")
        Menu_Add_MatrixRest("@SJ_OULG1", "Mat1", oForm)
        oForm.Freeze(False)
    End Sub
End Class
End Namespace
