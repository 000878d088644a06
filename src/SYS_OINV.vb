' Keeps the most recently activated form of this type registered under the fixed key "D_01" in the
' two SYS_ maps, so that key points to one form at a time. Clicks only record the clicked item's
' UID in sClickedItemUID.
Namespace MMS
Public Class SYS_OINV
    Inherits BaseForm
    Private sClickedItemUID As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sFormUID As String = FormUID
        oForm = SboApplication.Forms.Item(FormUID)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                sClickedItemUID = pVal.ItemUID
            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                If pVal.BeforeAction = False Then
                    LastinvoiceFormUID = pVal.FormUID
                    ' A form that is already registered is left as it is.
                    If (SYS_Form_ModuleHas.ContainsKey(LastinvoiceFormUID)) Then
                    Else
                        If (SYS_Form_ModuleHas.ContainsValue("D_01")) Then

                            Dim dict As Hashtable = New Hashtable
                            'dic多对一，所以遍历用数组 
                            Dim count As Integer = SYS_Form_ModuleHas.Count
                            ' The loop walks a copy of the entries, because removing from a map
                            ' while looping over it directly would fail.
                            Dim array(count - 1) As Object
                            SYS_Form_ModuleHas.CopyTo(array, 0)
                            For Each de As DictionaryEntry In array
                                ' Every form mapped to "D_01" is removed, so a form that was
                                ' activated earlier loses its registration.
                                If (de.Value = "D_01") Then
                                    SYS_Form_ModuleHas.Remove(de.Key)
                                End If
                                If (SYS_Module_FormModuleHas.ContainsKey("D_01")) Then
                                    SYS_Module_FormModuleHas.Remove("D_01")
                                End If

                            Next
                        End If
                        ' Add throws on a duplicate key, so the removals above must run before
                        ' these two calls.
                        SYS_Form_ModuleHas.Add(LastinvoiceFormUID, "D_01")
                        SYS_Module_FormModuleHas.Add("D_01", LastinvoiceFormUID)
                    End If

                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE
        End Select
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
