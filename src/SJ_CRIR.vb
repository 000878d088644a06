' Drives an SAP Business One UI form whose header lives in the "@SJ_CRIR" data source and whose
' lines live in the Mat1 matrix over "@SJ_CRIR1". ItemEvent keeps the three quantity buckets
' GoodQty, GoodQty2 and LQty within SQty whenever one of them is validated, then recomputes
' PassRate, ComQty and, for LQty, FResult. Choosing FResult stamps the check time and date,
' choose-from-list results fill matrix cells and header fields, and closing the form refreshes a
' linked form. Two dictionaries on GlobalObject, Form_ModuleHas and Module_FormModuleHas, tie this
' form to that linked form. MenuEvent_FormCreate builds the form from an embedded XML resource,
' applies user rights and calls Set_FormData to seed defaults before the form is shown.
Imports System.Reflection

Namespace MMS
Public Class SJ_CRIR
    Inherits BaseForm
    Public Shared sProCode As String
    ''' <summary>
    ''' Routes every item event by type. The whole dispatch sits in one Try, so any exception, such
    ''' as CDbl on non-numeric text, ends as a status bar message and the event is not stopped.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' When this form UID is registered as locked by another form, the event is cancelled and
        ' that form is brought to the front. The Select Case below still runs, and setting
        ' BubbleEvent only has an effect on before-action events.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                '***********************************************
                '验证事件
                '***********************************************
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Validation is handled after the action, so each item's Specific.string
                    ' already holds the value the user typed. Each read turns an empty or blank
                    ' field into 0 through IIf before CDbl.
                    If pVal.BeforeAction = False Then
                        ' GoodQty branch: the sum of all three buckets may not exceed SQty.
                        If pVal.ItemUID = "GoodQty" Then '合格数量
                            If pVal.ItemChanged = True Then
                                Dim oDBSource As SAPbouiCOM.DBDataSource
                                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
                                Dim dChkQty As Double = 0
                                ' dChkQty is GoodQty + GoodQty2 + LQty, the total that is compared
                                ' against SQty.
                                dChkQty = CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) _
                                        + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) _
                                        + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))
                                If dChkQty > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                                    ' On overflow GoodQty is cut to what the other two leave.
                                    ' Example: SQty 100, GoodQty2 30, LQty 10 and an entered
                                    ' GoodQty of 80 give a sum of 120, so GoodQty becomes 100 - 30
                                    ' - 10 = 60. If GoodQty2 + LQty already reach SQty, GoodQty
                                    ' becomes 0.
                                    If (CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > 0 Then
                                        oDBSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                    Else
                                        oDBSource.SetValue("U_GoodQty", 0, 0)
                                    End If
                                    GlobalObject.SboApplication.SetStatusBarMessage("合格总数量超出了送检数量，已自动调整数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Else
                                    ' Within range, LQty takes the remainder. Example: SQty 100,
                                    ' GoodQty 60 and GoodQty2 30 give LQty 10, so the three always
                                    ' add up to SQty.
                                    oDBSource.SetValue("U_LQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                                End If
                                ' PassRate is GoodQty as a percentage of SQty, read back from the
                                ' item after the adjustment above. Example: 60 of 100 gives 60.
                                ' The guard keeps an SQty of 0 or empty from being used as a
                                ' divisor.
                                If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                                    oDBSource.SetValue("U_PassRate", 0, CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) * 100)
                                Else
                                    oDBSource.SetValue("U_PassRate", 0, 0)
                                End If
                                ' ComQty is ChkQty - LQty. In this branch it is written without
                                ' the floor at 0 that the LQty branch applies.
                                oDBSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            End If
                        ElseIf pVal.ItemUID = "GoodQty2" Then       '条件符合
                            ' GoodQty2 branch: same overflow test as above. GoodQty is trimmed
                            ' first, and then LQty is recomputed as described in the existing
                            ' comment.
                            If pVal.ItemChanged = True Then
                                Dim oDBSource As SAPbouiCOM.DBDataSource
                                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
                                Dim dChkQty As Double = 0
                                dChkQty = CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) _
                                            + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) _
                                            + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))
                                If dChkQty > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                                    ' Example: SQty 100, GoodQty 60, LQty 10 and an entered
                                    ' GoodQty2 of 50 give a sum of 120. GoodQty becomes 100 - 50 -
                                    ' 10 = 40, and a remainder of 0 or less sets GoodQty to 0.
                                    If (CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > 0 Then
                                        oDBSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                    Else
                                        oDBSource.SetValue("U_GoodQty", 0, 0)
                                    End If
                                    ' The rejected quantity is then recomputed as the remainder
                                    ' after GoodQty and GoodQty2, floored at 0.
                                    oDBSource.SetValue("U_LQty", 0, Math.Max(0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                                    ' Unlike the GoodQty branch, this message is shown without the
                                    ' error flag.
                                    GlobalObject.SboApplication.SetStatusBarMessage("合格总数量超出了送检数量,已自动调整!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Else
                                    ' Within range, LQty again takes the remainder. Example: SQty
                                    ' 100, GoodQty 40 and GoodQty2 50 give 10.
                                    oDBSource.SetValue("U_LQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string))))
                                End If
                                If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                                    oDBSource.SetValue("U_PassRate", 0, CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) * 100)
                                Else
                                    oDBSource.SetValue("U_PassRate", 0, 0)
                                End If
                                oDBSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            End If
                        ElseIf pVal.ItemUID = "LQty" Then       '例外
                            ' LQty branch: here the user fixed the rejected amount, so on overflow
                            ' both good buckets are adjusted instead of LQty.
                            If pVal.ItemChanged = True Then
                                Dim oDBSource As SAPbouiCOM.DBDataSource
                                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
                                Dim dChkQty As Double = 0
                                dChkQty = CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) _
                                              + CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) _
                                              + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))
                                If dChkQty > CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) Then
                                    If (CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))) > 0 Then
                                        ' GoodQty is set to SQty minus GoodQty2 and LQty. GoodQty2
                                        ' is then computed from the GoodQty item and LQty.
                                        ' Example: SQty 100, GoodQty2 30 and an entered LQty of 20
                                        ' set GoodQty to 50.
                                        oDBSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                        oDBSource.SetValue("U_GoodQty2", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                    Else
                                        ' When GoodQty2 + LQty already use up SQty, GoodQty is
                                        ' zeroed and GoodQty2 is floored at 0, so neither good
                                        ' bucket goes negative.
                                        oDBSource.SetValue("U_GoodQty", 0, 0)
                                        oDBSource.SetValue("U_GoodQty2", 0, Math.Max(0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                                    End If
                                    GlobalObject.SboApplication.SetStatusBarMessage("合格总数量超出了送检数量,已自动调整!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Else
                                    ' Within range, GoodQty takes the remainder. Example: SQty
                                    ' 100, GoodQty2 30 and LQty 20 give 50.
                                    oDBSource.SetValue("U_GoodQty", 0, CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) - (CDbl(IIf(Trim(oForm.Items.Item("GoodQty2").Specific.string) = "", 0, oForm.Items.Item("GoodQty2").Specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string))))
                                End If
                                If CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) > 0 Then
                                    oDBSource.SetValue("U_PassRate", 0, CDbl(IIf(Trim(oForm.Items.Item("GoodQty").Specific.string) = "", 0, oForm.Items.Item("GoodQty").Specific.string)) / CDbl(IIf(Trim(oForm.Items.Item("SQty").Specific.string) = "", 0, oForm.Items.Item("SQty").Specific.string)) * 100)
                                Else
                                    oDBSource.SetValue("U_PassRate", 0, 0)
                                End If
                                ' In this branch ComQty is floored at 0. If LQty exceeds ChkQty,
                                ' the user is told and ComQty is set to 0 instead of a negative
                                ' value.
                                If CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) >= 0 Then
                                    oDBSource.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("不合格超出了送检数量,已自动调整收货数量为0!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oDBSource.SetValue("U_ComQty", 0, 0)
                                End If
                                ' FResult follows ComQty only in this LQty branch. A ComQty of 0
                                ' marks the document "N", and any other value marks it "Y".
                                If CDbl(IIf(Trim(oForm.Items.Item("ComQty").Specific.string) = "", 0, oForm.Items.Item("ComQty").Specific.string)) = 0 Then
                                    oDBSource.SetValue("U_FResult", 0, "N")
                                Else
                                    oDBSource.SetValue("U_FResult", 0, "Y")
                                End If
                            End If
                        End If
                    End If
                    '*******************************************
                    'COMBOBOX SELECT 事件
                    '********************************************
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Builds a zero-padded HHMM stamp. Example: 9:05 gives "09" and "05", so the
                    ' stamp is "0905". The stamp is computed on every combo event, even one that
                    ' is not for FResult.
                    Dim sHour As String = ""
                    Dim sMinute As String = ""
                    Dim oDBSource As SAPbouiCOM.DBDataSource
                    If Len(CStr(Now.Hour)) = 1 Then
                        sHour = "0" & Now.Hour
                    Else
                        sHour = Now.Hour
                    End If
                    If Len(CStr(Now.Minute)) = 1 Then
                        sMinute = "0" & Now.Minute
                    Else
                        sMinute = Now.Minute
                    End If
                    oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
                    ' Only the FResult combo is handled, and only after the selection has been
                    ' written to the data source, so GetValue returns the new choice.
                    If pVal.BeforeAction = False And pVal.ItemUID = "FResult" Then
                        Dim oDBSource_Head As SAPbouiCOM.DBDataSource
                        ' "N" stamps ChkTime and ChkDate and forces ComQty to 0. The form is
                        ' frozen around these updates so it redraws once.
                        If Trim(oDBSource.GetValue("U_FResult", 0)) = "N" Then
                            Dim sDate As String
                            ' The date comes from Get_NowDate with the shared connection, not from
                            ' Now, but the time above comes from the local clock.
                            sDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
                            oForm.Freeze(True)
                            PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oForm, sHour & sMinute, "@SJ_CRIR", "WL_XL")
                            PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, sDate, "@SJ_CRIR", "WL_XL")
                            ' This is the same "@SJ_CRIR" data source as oDBSource, fetched again
                            ' under a second name.
                            oDBSource_Head = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
                            oDBSource_Head.SetValue("U_ComQty", 0, 0)
                            oForm.Freeze(False)
                        ElseIf Trim(oDBSource.GetValue("U_FResult", 0)) = "Y" Then
                            Dim sDate As String
                            sDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
                            oForm.Freeze(True)
                            PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oForm, sHour & sMinute, "@SJ_CRIR", "WL_XL")
                            PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, sDate, "@SJ_CRIR", "WL_XL")
                            oDBSource_Head = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
                            If CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)) >= 0 Then
                                oDBSource_Head.SetValue("U_ComQty", 0, CDbl(IIf(Trim(oForm.Items.Item("ChkQty").Specific.string) = "", 0, oForm.Items.Item("ChkQty").Specific.string)) - CDbl(IIf(Trim(oForm.Items.Item("LQty").Specific.string) = "", 0, oForm.Items.Item("LQty").Specific.string)))
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("不合格超出了送检数量,已自动调整收货数量为0!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oDBSource_Head.SetValue("U_ComQty", 0, 0)
                            End If
                            PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, sDate, "@SJ_CRIR", "WL_XL")
                            oForm.Freeze(False)
                        End If
                    End If
                    '***************************************************
                    '选择框事件
                    '****************************************************
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The matrix is fetched for every choose-from-list event, although only the
                    ' Mat1 case uses it.
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            ' Picking a DetePro value copies fields of the first selected record
                            ' into the same row. Each column is set in its own Try, so a column
                            ' that fails or is missing does not stop the others.
                            If pVal.ColUID = "DetePro" Then
                                Try
                                    oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' FieldType is filled through Select by value rather than by
                                    ' setting its text, so the chosen value must already exist
                                    ' among that column's valid values.
                                    oMatrix.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' Once the row holds a DetePro code, a blank row is appended
                                    ' and the matrix is flushed to "@SJ_CRIR1", so the user always
                                    ' has a next row to fill in.
                                    If oMatrix.VisualRowCount > 0 Then
                                        If Trim(oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                            oMatrix.AddRow(1)
                                            oMatrix.FlushToDataSource()
                                        End If
                                    End If
                                Catch ex As Exception

                                Finally
                                    ' The Finally block puts focus back on the edited row's
                                    ' DetePro cell whether or not a row was added.
                                    oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "BadRes" Then '不合格根源
                            Try
                                ' BadRes and CheckUser each take only the Code of the first
                                ' selected record.
                                oForm.Items.Item("BadRes").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                    '**************************************************
                    '按钮点击事件 
                    '**************************************************
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Handled before the action, so this runs ahead of the add or update triggered
                    ' by item "1". It passes Mat1, its line table and U_DetePro as the key column
                    ' to Menu_Del_MatErrRow.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_CRIR1", oForm, "U_DetePro", "", "", "")
                        End If
                    End If
                ' Before this form closes, it releases the form it was linked to.
                ' Module_FormModuleHas maps this form's UID to that form, and Form_ModuleHas holds
                ' the reverse entry checked at the top of ItemEvent.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Dim oChildForm As SAPbouiCOM.Form
                            Dim sFNo As String
                            oChildForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                            ' DocNum is read before the refresh so it can be used to reload the
                            ' same document afterwards.
                            sFNo = Trim(oChildForm.Items.Item("DocNum").Specific.String)
                            ' Both map entries are removed first. The check at the top of
                            ' ItemEvent would otherwise keep cancelling events for a form that is
                            ' still listed.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                            Try
                                oChildForm.Freeze(True)
                                oChildForm.Refresh()
                                If sFNo <> "" Then
                                    ' The document is reloaded by switching to Find mode, entering
                                    ' DocNum and pressing "1". A linked form with an empty DocNum
                                    ' is only refreshed.
                                    oChildForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    oChildForm.Items.Item("DocNum").Enabled = True
                                    oChildForm.Items.Item("DocNum").Specific.String = sFNo
                                    oChildForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            Catch ex As Exception

                            Finally
                                ' The Freeze is released in Finally, so the linked form is
                                ' unfrozen even if the reload throws. Errors in the reload are
                                ' swallowed.
                                oChildForm.Freeze(False)
                            End Try


                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    '*****************************************************
                    '新增模式下物料代码为空时关闭窗口
                    '*****************************************************
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            If Trim(oForm.Items.Item("ItemCode").Specific.String) = "" Then
                                oForm.Close()
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the full exception text, stack included, and flags it as an error.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' For menu UID "1292", after the action, adds a Mat1 row on whichever form is active, keyed on
    ''' the DetePro column.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_CRIR1", "Mat1", oForm, "DetePro", "")
        End If
    End Sub
    ''' <summary>
    ''' Uses the active form's DocNum as the layout key, so a print layout is run for the document
    ''' currently shown.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub
    ''' <summary>
    ''' Builds the form on the before-action pass from the embedded resource named by docFormXml,
    ''' through FormCreate_AddFields with the shared connection and form counter.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form

            oForm = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            ' Super users skip the rights check and keep the modes given by the form XML. Other
            ' users get every mode only when Get_FormRight returns "F" for "RL_PCIR". Anyone else
            ' opens in OK mode with view-only modes.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("RL_PCIR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            ' Defaults are written while the form is still hidden, and the form is made visible
            ' last.
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Seeds a new form: the print date from Get_NowDate, the document user from the company
    ''' session's user name, and the initial Mat1 rows through Menu_Add_MatrixRest. Everything is
    ''' done under one Freeze so the form redraws once.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sNowDate As String
        Dim sUserName As String
        sNowDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        sUserName = GlobalObject.SboApplication.Company.UserName
        oForm.Freeze(True)
        oForm.ReportType = "A002" '设置缺省的PRINT方式
        PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, sNowDate, "@SJ_CRIR", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_CRIR", "WL_XL")
        '*********加载矩阵*******
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_CRIR1", "Mat1", oForm)
        oForm.Freeze(False)
    End Sub
End Class
End Namespace
