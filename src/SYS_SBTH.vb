' Extends a system form with a button "全部自动选择" that replaces item "16" on screen. Clicking the new
' button repeats, for every matrix row, the clicks a user would make by hand: select the row,
' press "16", and press "1" when the form has switched to update mode. Events for forms listed in
' Form_ModuleHas are cancelled and the mapped form is brought forward.
Imports SAPbouiCOM

Namespace MMS
Public Class SYS_SBTH
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        ' Processing continues after the redirect, so the handlers below still run for such forms.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If


        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If Not pVal.BeforeAction Then
                        ' No button is added when item "7" reads 批次差异. Otherwise the new button
                        ' takes 16's exact position and size, and 16 is moved to Left 2000,
                        ' off-screen but still clickable by code. A failure to move it is ignored.
                        If Trim(oForm.Items.Item("7").Specific.Caption) <> "批次差异" Then
                            Dim oItem As SAPbouiCOM.Item
                            oItem = oForm.Items.Add("AutoS", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                            oItem.Top = oForm.Items.Item("16").Top
                            oItem.Width = oForm.Items.Item("16").Width
                            oItem.Left = oForm.Items.Item("16").Left
                            oItem.Height = oForm.Items.Item("16").Height
                            Try
                                oForm.Items.Item("16").Left = 2000
                            Catch ex As Exception
                            End Try
                            Dim oButton As SAPbouiCOM.Button
                            oButton = oItem.Specific
                            oButton.Caption = "全部自动选择"
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "AutoS" Then
                            Dim ItemMatrix1 As SAPbouiCOM.Matrix
                            ItemMatrix1 = oForm.Items.Item("3").Specific
                            If ItemMatrix1.VisualRowCount > 0 Then
                                ' Matrix rows are 1-based. Clicking column "0" selects the row,
                                ' and "16" is pressed only while it is enabled for that row.
                                ' Saving with "1" in update mode keeps each row's change before
                                ' the next row is selected.
                                For j As Integer = 1 To ItemMatrix1.VisualRowCount
                                    ItemMatrix1.Columns.Item("0").Cells.Item(j).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                    If oForm.Items.Item("16").Enabled Then
                                        oForm.Items.Item("16").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If
                                Next
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try


        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


End Class
End Namespace
