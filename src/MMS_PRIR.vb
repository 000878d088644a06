' Runs an SAP Business One user form whose header is the @SJ_PRIR data source and whose Mat1
' matrix is backed by @SJ_PRIR1. ItemEvent keeps GoodQty, GoodQty2 and LQty in line with SQty as
' they are edited, then recomputes PassRate, ComQty and FResult. It also stamps the check date and
' time when FResult is chosen, fills matrix lines from choose-from-list picks, and opens other
' forms. A child form opened from here is recorded in two shared maps: Form_ModuleHas maps parent
' to child, and Module_FormModuleHas maps child to parent. While the child is open, parent events
' are redirected to it, and when it closes the parent reloads by DocNum. MenuEvent_FormCreate
' builds the form, applies modes from the user's rights, and then Set_FormData fills the defaults.
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Overrides BaseForm's ItemEvent and MenuEvent; LayoutKeyInfo and MenuEvent_FormCreate are
''' separate public entry points.
''' </summary>
Public Class MMS_PRIR
    Inherits BaseForm

    Public Shared sProCode As String
    ''' <summary>
    ''' Handles every item event on the form through one Select Case on event type. The whole body
    ''' is wrapped, so any exception ends as a status-bar message instead of reaching the caller,
    ''' including a CDbl failure on non-numeric text in a quantity field.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' When this form has an open child registered by the CopyFrom click, the event is
        ' cancelled and focus moves to the child, so the parent behaves as if blocked; the code
        ' below still runs for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Quantity rules run after the value is accepted and only when ItemChanged is
                    ' set, so tabbing through an unchanged field does nothing. Every read treats a
                    ' blank field as 0.
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "GoodQty" Then
                            If pVal.ItemChanged = True Then
                                Dim oDBS_Head As SAPbouiCOM.DBDataSource
                                oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")
                                ' If the three portions GoodQty, GoodQty2 and LQty exceed SQty,
                                ' GoodQty is cut back to what is left; otherwise LQty takes the
                                ' remainder. Example: SQty 100, GoodQty2 10, LQty 5 and GoodQty
                                ' typed as 90 gives 105 > 100, so GoodQty becomes 100 - 10 - 5 =
                                ' 85. Typing 50 instead gives 65, so LQty becomes 100 - 50 - 10 =
                                ' 40.
                                If (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                                    ' The remainder is floored at 0, so GoodQty is not set
                                    ' negative when GoodQty2 and LQty alone already reach SQty.
                                    If (CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > 0 Then
                                        oDBS_Head.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                    Else
                                        oDBS_Head.SetValue("U_GoodQty", 0, 0)
                                    End If
                                    ' The warning is shown only on the overflow path, after
                                    ' GoodQty has been trimmed.
                                    SboApplication.SetStatusBarMessage("合格总数量超出了送检数量，已自动调整数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Else
                                    oDBS_Head.SetValue("U_LQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                                End If
                                ' The pass rate is GoodQty as a percentage of SQty, read again
                                ' from the item after the adjustment above; with SQty 100 and
                                ' GoodQty 85 it is 85. A blank or zero SQty gives 0 instead of
                                ' dividing by zero.
                                If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                                    oDBS_Head.SetValue("U_PassRate", 0, (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string))) * 100)
                                Else
                                    oDBS_Head.SetValue("U_PassRate", 0, 0)
                                End If
                                ' ComQty is ChkQty minus LQty with no floor here, unlike the LQty
                                ' branch, which clamps it at 0.
                                oDBS_Head.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            End If
                        ElseIf pVal.ItemUID = "GoodQty2" Then
                            If pVal.ItemChanged = True Then
                                Dim oDBS_Head As SAPbouiCOM.DBDataSource
                                oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")
                                ' Editing GoodQty2 still trims GoodQty, not GoodQty2, when the
                                ' total overflows. Example: SQty 100, GoodQty 80, LQty 5 and
                                ' GoodQty2 typed as 30 gives 115, so GoodQty becomes 100 - 30 - 5
                                ' = 65.
                                If (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                                    If (CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > 0 Then
                                        oDBS_Head.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                    Else
                                        oDBS_Head.SetValue("U_GoodQty", 0, 0)
                                    End If
                                    ' LQty is then recomputed from the other two portions and
                                    ' floored at 0 so it cannot go negative.
                                    oDBS_Head.SetValue("U_LQty", 0, Math.Max(0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                                    SboApplication.SetStatusBarMessage("合格总数量超出了送检数量,已自动调整!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Else
                                    ' Without overflow, LQty takes what SQty leaves after both
                                    ' good quantities, the same as in the GoodQty branch.
                                    oDBS_Head.SetValue("U_LQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                                End If
                                If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                                    oDBS_Head.SetValue("U_PassRate", 0, (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string))) * 100)
                                Else
                                    oDBS_Head.SetValue("U_PassRate", 0, 0)
                                End If
                                oDBS_Head.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            End If
                        ElseIf pVal.ItemUID = "LQty" Then
                            If pVal.ItemChanged = True Then
                                Dim oDBS_Head As SAPbouiCOM.DBDataSource
                                oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")
                                ' Editing LQty with an overflow adjusts both good quantities; each
                                ' one is computed from the item values as they read at that
                                ' moment.
                                If (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                                    If (CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > 0 Then
                                        oDBS_Head.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                        oDBS_Head.SetValue("U_GoodQty2", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                    Else
                                        oDBS_Head.SetValue("U_GoodQty", 0, 0)
                                        ' GoodQty2 takes whatever SQty leaves after GoodQty and
                                        ' LQty, floored at 0.
                                        oDBS_Head.SetValue("U_GoodQty2", 0, Math.Max(0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                                    End If
                                    SboApplication.SetStatusBarMessage("合格总数量超出了送检数量,已自动调整!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Else
                                    ' Without overflow, GoodQty takes the rest: SQty 100, GoodQty2
                                    ' 10 and LQty 20 give GoodQty 70.
                                    oDBS_Head.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                                End If
                                If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                                    oDBS_Head.SetValue("U_PassRate", 0, (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string))) * 100)
                                Else
                                    oDBS_Head.SetValue("U_PassRate", 0, 0)
                                End If
                                ' Here ComQty is clamped: if LQty exceeds ChkQty, ComQty is set to
                                ' 0 and a status message is shown.
                                If (CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) >= 0 Then
                                    oDBS_Head.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                Else
                                    SboApplication.SetStatusBarMessage("不合格超出了送检数量,已自动调整收货数量为0!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oDBS_Head.SetValue("U_ComQty", 0, 0)
                                End If
                                ' FResult follows ComQty as read back from its item: 0 sets N, any
                                ' other value sets Y.
                                If CDbl(IIf(Trim(oForm.Items.Item("ComQty").Specific.string) = "", 0, oForm.Items.Item("ComQty").Specific.string)) = 0 Then
                                    oDBS_Head.SetValue("U_FResult", 0, "N")
                                Else
                                    oDBS_Head.SetValue("U_FResult", 0, "Y")
                                End If
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' The time stamp is built as HHmm from the local clock with each part
                    ' zero-padded, so 9:05 becomes "0905". The date instead comes from Get_NowDate
                    ' using the connection.
                    Dim sHour As String = ""
                    Dim sMinute As String = ""
                    If Len(CStr(Now.Hour)) = 1 Then
                        sHour = "0" & CStr(Now.Hour)
                    Else
                        sHour = CStr(Now.Hour)
                    End If
                    If Len(CStr(Now.Minute)) = 1 Then
                        sMinute = "0" & CStr(Now.Minute)
                    Else
                        sMinute = CStr(Now.Minute)
                    End If

                    Dim oDBS_Head As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")
                    ' Only a completed choice in the FResult combo stamps the check time and date;
                    ' the choice is read from the header data source.
                    If Not pVal.BeforeAction And pVal.ItemUID = "FResult" Then
                        ' N forces ComQty to 0 whatever quantities were entered.
                        If Trim(oDBS_Head.GetValue("U_FResult", 0)) = "N" Then
                            Dim strNow As String = Get_NowDate(Connection)
                            oForm.Freeze(True)
                            Set_ItemValue_DBS("U_ChkTime", oForm, sHour & sMinute, "@SJ_PRIR", "WL_XL")
                            Set_ItemValue_DBS("U_ChkDate", oForm, strNow, "@SJ_PRIR", "WL_XL")
                            oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")
                            oDBS_Head.SetValue("U_ComQty", 0, 0)
                            oForm.Freeze(False)
                        ElseIf Trim(oDBS_Head.GetValue("U_FResult", 0)) = "Y" Then
                            Dim strNow As String = Get_NowDate(Connection)
                            oForm.Freeze(True)
                            Set_ItemValue_DBS("U_ChkTime", oForm, sHour & sMinute, "@SJ_PRIR", "WL_XL")
                            Set_ItemValue_DBS("U_ChkDate", oForm, strNow, "@SJ_PRIR", "WL_XL")
                            Dim oCDBS_Head As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")
                            If (CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) >= 0 Then
                                oCDBS_Head.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            Else
                                SboApplication.SetStatusBarMessage("不合格超出了送检数量,已自动调整收货数量为0!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oCDBS_Head.SetValue("U_ComQty", 0, 0)
                            End If
                            Set_ItemValue_DBS("U_ChkDate", oForm, strNow, "@SJ_PRIR", "WL_XL")
                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The matrix is fetched for every choose-from-list event, before filtering by
                    ' item.
                    Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                    If Not pVal.BeforeAction Then
                        ' Each column is copied in its own Try, so a field missing from the chosen
                        ' record or a column absent from the matrix skips only that cell.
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
                                ' FieldType is a combo, so it is set by selecting the chosen
                                ' U_FieldType value rather than by writing text.
                                oMat.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception
                            End Try
                            Try
                                ' A new row is appended whenever the edited row now has a DetePro
                                ' value. The flush then writes the matrix contents back to
                                ' @SJ_PRIR1.
                                If oMat.VisualRowCount > 0 Then
                                    If Trim(oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                        Call oMat.AddRow(1)
                                        oMat.FlushToDataSource()
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                ' Runs even if adding the row fails and returns focus to the
                                ' DetePro cell of the edited row.
                                oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End Try
                        ElseIf pVal.ItemUID = "BadRes" Then
                            Try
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
                    ' CopyFrom works only in add mode; in any other mode a status message is shown
                    ' and the handler returns.
                    If pVal.ItemUID = "CopyFrom" And Not pVal.BeforeAction Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Return
                        End If
                        ' The opened form is recorded in both directions: parent UID to child UID
                        ' for the redirect at the top of this handler, and child UID to parent UID
                        ' for the reload on close. From here on, oForm refers to the child for the
                        ' rest of this event.
                        oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("CXSP.生产订单列表.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    ElseIf pVal.ItemUID = "LChkPDoc" And Not pVal.BeforeAction Then
                        Dim sSql As String
                        ' Single quotes in the entered number are doubled before it goes into the
                        ' query text. The form opens only if a matching DocEntry exists, and it
                        ' receives that DocEntry with DocNum as the key field.
                        sSql = " select TOP 1 DocEntry from [@SJ_INVC] where DocEntry = '" & Replace(oForm.Items.Item("ChkPDoc").Specific.string, "'", "''") & "'"
                        RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                        If RecordSet.Length > 0 Then
                            oForm = FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("CXSP.采购送检单.xml"), RecordSet(0)(0), FormCount, "", "DocNum")
                            oForm.Visible = True
                        End If
                    End If
                    ' Before button 1 confirms an add or update, Mat1 and @SJ_PRIR1 are handed to
                    ' Menu_Del_MatErrRow with U_DetePro as the column argument. The oForm
                    ' reassignments above happen only after the action, so this test always sees
                    ' the original form.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Call Menu_Del_MatErrRow("Mat1", "@SJ_PRIR1", oForm, "U_DetePro", "", "", "")
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Only a form opened as a child of another has an entry here. Closing it
                        ' removes both map entries, so the parent stops redirecting its events.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Dim oParForm As SAPbouiCOM.Form
                            oParForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim sDocNum As String
                            sDocNum = ""
                            ' The parent's DocNum is read before the maps are cleared. If it is
                            ' not blank, the parent is switched to find mode, the number is typed
                            ' in, and button 1 is clicked so the parent reloads that document.
                            sDocNum = Trim(oParForm.Items.Item("DocNum").Specific.String)
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                            Try
                                oParForm.Freeze(True)
                                oParForm.Refresh()
                                If sDocNum <> "" Then
                                    oParForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    oParForm.Items.Item("DocNum").Enabled = True
                                    oParForm.Items.Item("DocNum").Specific.String = sDocNum
                                    oParForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            Catch ex As Exception

                            Finally
                                ' Unfreezes in Finally so that a failed reload, whose exception is
                                ' swallowed, does not leave the parent frozen.
                                oParForm.Freeze(False)
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pVal.ItemUID = "1" And Not pVal.BeforeAction Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            ' After button 1 in add mode, a blank ItemCode closes the form.
                            If Trim(oForm.Items.Item("ItemCode").Specific.String) = "" Then oForm.Close()
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The full exception text, stack trace included, goes to the status bar as an error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Acts only after menu 1292 has run: it adds a row to Mat1 on whichever form is active,
        ' with DetePro passed as the column argument.
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            Call Menu_Add_MatrixRow("@SJ_PRIR1", "Mat1", oForm, "DetePro", "")
        End If
    End Sub

    ''' <summary>
    ''' Supplies the DocNum shown on the active form as the layout key.
    ''' </summary>
    Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        ' Works only before the menu action. It builds the form from the embedded XML resource
        ' named by docFormXml, applies mode limits, fills defaults and then shows it.
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Superusers keep the modes set by the form definition. Other users get every mode
            ' only when Get_FormRight returns F for RL_PCIR; otherwise the form opens in OK mode
            ' and SupportedModes ends at 12.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("RL_PCIR", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = 4 + 4
                    oForm.SupportedModes += 4
                End If
            Else

            End If
            Call Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDate = Get_NowDate(Connection)
        Dim sDocUser = SboApplication.Company.UserName
        oForm.Freeze(True)
        oForm.ReportType = "A002"
        Call Set_ItemValue_DBS("U_PrtDate", oForm, sDate, "@SJ_PRIR", "WL_XL")
        Call Set_ItemValue_DBS("U_DocUser", oForm, sDocUser, "@SJ_PRIR", "WL_XL")
        Call Menu_Add_MatrixRest("@SJ_PRIR1", "Mat1", oForm)
        oForm.Freeze(False)
    End Sub

End Class
End Namespace
