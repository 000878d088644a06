Namespace MMS
Public Class MPS_SMPI : Inherits BaseForm

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim oDBds As SAPbouiCOM.DBDataSource
        Dim oSForm As SAPbouiCOM.Form
        Dim sDate As String
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' Both buttons act only after the click (BeforeAction False); Clear just resets
                ' the three fields to zero and leaves the dialog open.
                If pVal.ItemUID = "Clear" And pVal.BeforeAction = False Then
                    oForm.DataSources.UserDataSources.Item("Hour").Value = 0
                    oForm.DataSources.UserDataSources.Item("Minute").Value = 0
                    oForm.DataSources.UserDataSources.Item("Second").Value = 0
                ElseIf pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                    Dim dNSumTime As Double = 0
                    ' The three fields are turned into Double here, before the Try block, so the
                    ' Finally block can always write them back.
                    Dim dHour As Double = oForm.DataSources.UserDataSources.Item("Hour").Value
                    Dim dMinute As Double = oForm.DataSources.UserDataSources.Item("Minute").Value
                    Dim dSecond As Double = oForm.DataSources.UserDataSources.Item("Second").Value
                    ' The parent form is found through Module_FormModuleHas, which maps this
                    ' dialog's UID to its parent's UID.
                    oSForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                    ' Only row 0 is written.
                    oDBds = oSForm.DataSources.DBDataSources.Item("@SJ_MMSPRFB")
                    Try
                        ' Freezing stops the parent from redrawing while its four fields are set
                        ' one by one; Finally unfreezes it.
                        oSForm.Freeze(True)
                        ' For example, 1 h 2 min 3 s gives 3600 + 120 + 3 = 3723.
                        dNSumTime = dHour * 3600 + dMinute * 60 + dSecond
                    Catch ex As Exception
                        dNSumTime = 0
                    Finally
                        ' This runs even if the sum fails, so the parent is always written,
                        ' unfrozen and the dialog closed.
                        oDBds.SetValue("U_NSumTime", 0, CStr(dNSumTime))
                        oDBds.SetValue("U_Hour", 0, CStr(dHour))
                        oDBds.SetValue("U_Minute", 0, CStr(dMinute))
                        oDBds.SetValue("U_Second", 0, CStr(dSecond))
                        oSForm.Freeze(False)
                        ' Closing raises et_FORM_CLOSE for this dialog, which drops its entries
                        ' from both maps.
                        oForm.Close()
                    End Try
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Cleanup happens before the close, while this dialog's UID is still the key that
                ' finds its parent.
                If pVal.BeforeAction = True Then
                    ' The check avoids a failed lookup when the dialog has no mapping or has
                    ' already been cleaned up.
                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        ' Form_ModuleHas must be cleared first, because its key is read from
                        ' Module_FormModuleHas.
                        GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString())
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Menu events are ignored, and BubbleEvent is left as it came in.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
