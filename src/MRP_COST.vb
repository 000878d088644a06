' Drives a two-pane cost-run form. Next moves to pane 2 and reveals ten step items with captions,
' one per second, then shows a completion caption; Return goes back to pane 1. The loop only
' displays progress and performs no calculation itself. MenuEvent_FormCreate builds the form from
' an embedded XML resource and sets its modes from the user's rights. FormDataEvent locks or
' unlocks items from the Status combo after each data event, and Form_ModuleHas, shared with other
' forms, redirects events to a linked form.
Imports SAPbouiCOM
Imports System.Reflection

Namespace MMS
    Public Class MRP_COST : Inherits BaseForm
        Dim sTable As String = "@SJ_MMS100L"
        Dim sUpdateStr As String
        Sub New()
        End Sub
        Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(FormUID)

            ' When this form's UID is a key in Form_ModuleHas, the event is cancelled and the form
            ' named by the stored value is selected instead. The Select Case below still runs for
            ' the same event.
            If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
                BubbleEvent = False
                SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
            End If

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Next" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 2
                        Dim htMessage As Hashtable

                        htMessage = New Hashtable
                        htMessage.Add(1, "统计直接\间接人工成本")
                        htMessage.Add(2, "按班组统计发出领用费用")
                        htMessage.Add(3, "统计日记账其他费用")
                        htMessage.Add(4, "统计生产反馈的总工时")
                        htMessage.Add(5, "依据工序统计费用成本")
                        htMessage.Add(6, "依据汇总的所有费用总计按照工时进行分摊")
                        htMessage.Add(7, "统计当月发出原材料")
                        htMessage.Add(8, "逐层统计发出半成品成本")
                        htMessage.Add(9, "统计生产订单对应的异常订单成本")
                        htMessage.Add(10, "成本重估")

                        ' This must match the keys 1 to 10 in htMessage and the item IDs 101 to
                        ' 110. A higher count reads a missing key and a missing item.
                        Dim maxCnt As Integer = 10
                        ' Each pass sleeps one second and then shows item 100+cnt with its
                        ' caption; for example, cnt 3 shows item "103" with the third message.
                        ' With the final sleep, the handler returns only after about 11 seconds.
                        Dim watch = Stopwatch.StartNew
                        For cnt As Integer = 1 To maxCnt
                            System.Threading.Thread.Sleep(1000)
                            watch.Stop()
                            oForm.Items.Item(CStr(100 + cnt)).Visible = True
                            oForm.Items.Item("StepDes").Specific.caption = htMessage(cnt)
                        Next

                        System.Threading.Thread.Sleep(1000)
                        watch.Stop()
                        oForm.Items.Item("StepDes").Specific.caption = "成本核算结束！"

                    ElseIf pVal.ItemUID = "Return" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 1


                    End If
            End Select
        End Sub

        Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        End Sub
        ''' <summary>
        ''' Resets the form to pane 1 inside a freeze so the switch is drawn once. It is called at
        ''' creation and after the add menu.
        ''' </summary>
        Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
            oForm.Freeze(True)

            oForm.PaneLevel = 1

            oForm.Freeze(False)
        End Sub
        ''' <summary>
        ''' Acts only on the before-action pass. A non-superuser with right "F" gets all modes and
        ''' the pane reset. Any other non-superuser is put in OK mode, and the bit of value 2 is
        ''' cleared from SupportedModes, so 7 becomes 5. A superuser gets the pane reset and keeps
        ''' the form's default modes. The form is made visible only after this setup.
        ''' </summary>
        Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)

            If pVal.BeforeAction = True Then

                Dim oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(SboApplication, _
                                                             Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), _
                                                             FormCount, _
                                                             MMS_INIT.sTitleKeyName)
                '判断用户创建或仅仅普通查询
                If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                    If PublicClass.PublicFun.Get_FormRight("MRP_COST", SboApplication.Company.UserName, Connection) = "F" Then
                        oForm.SupportedModes = BoAutoFormMode.afm_All
                        Set_FormData(oForm)
                    Else
                        oForm.Mode = BoFormMode.fm_OK_MODE
                        oForm.SupportedModes = Not 2 And oForm.SupportedModes

                    End If
                Else
                    Set_FormData(oForm)
                End If

                oForm.Visible = True
            End If

        End Sub
        Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)

            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm

            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)

        End Sub

        Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
            If pVal.BeforeAction = False Then
                Dim oForm As SAPbouiCOM.Form
                oForm = SboApplication.Forms.ActiveForm

                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            End If
        End Sub
        ''' <summary>
        ''' After the add menu completes, this also returns the form to pane 1.
        ''' </summary>
        Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
            If pVal.BeforeAction = False Then
                Dim oform As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
                oform.EnableMenu("1282", False)
                oform.EnableMenu("1281", True)

                Set_FormData(oform)
            End If
        End Sub

        Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)

        End Sub

        ''' <summary>
        ''' Runs after each data event. A status of Y or C locks ChkWs and both matrices, N unlocks
        ''' them, and any other value leaves them unchanged. If no status is selected, reading
        ''' .value throws, and the exception text appears on the status bar.
        ''' </summary>
        Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
            If BusinessObjectInfo.BeforeAction = False Then
                Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
                Try

                    If (oform.Items.Item("Status").Specific.selected.value = "Y") Or (oform.Items.Item("Status").Specific.selected.value = "C") Then
                        SetItemStatus(False, oform)
                        oform.Items.Item("Mat1").Enabled = False
                        oform.Items.Item("Mat2").Enabled = False
                    ElseIf oform.Items.Item("Status").Specific.selected.value = "N" Then
                        SetItemStatus(True, oform)
                        oform.Items.Item("Mat1").Enabled = True
                        oform.Items.Item("Mat2").Enabled = True
                    End If


                Catch ex As Exception
                    SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End Try
            End If

        End Sub
        ''' <summary>
        ''' The Finally releases the freeze even when the click or the enable change fails, and such
        ''' errors are dropped without a message.
        ''' </summary>
        Private Sub SetItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)

            Try
                oForm.Freeze(True)
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oForm.Items.Item("ChkWs").Enabled = bBoolean
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try

        End Sub
    End Class
End Namespace
