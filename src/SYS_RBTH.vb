' Adds an "AutoS" button to the left of item "234000002" and hides item "36" when the form loads.
' Clicking the button walks each row of matrix "35" and clicks it, so that matrix "3" shows that
' row's detail. It trims "3" to one row and fills that row with a batch from Get_BathByItemCode
' for the item code in column "5", the quantity in column "234000020", today's date and a
' suggested expiry date. In update mode it presses item "1" after each row.
Imports PublicClass.PublicFun
Namespace MMS
Public Class SYS_RBTH
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' While this form has an entry in Form_ModuleHas, its events are cancelled and the linked
        ' form is brought to the front.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oAutoS As SAPbouiCOM.Item = oForm.Items.Add("AutoS", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oAutoS.Top = oForm.Items.Item("234000002").Top
                        oAutoS.Width = oForm.Items.Item("234000002").Width
                        ' The button sits one width to the left with a 5-pixel gap, e.g. Left 300
                        ' and Width 80 give 215.
                        oAutoS.Left = oForm.Items.Item("234000002").Left - oForm.Items.Item("234000002").Width - 5
                        oAutoS.Height = oForm.Items.Item("234000002").Height

                        ' Hiding "36" is wrapped on its own, so a missing item does not stop the
                        ' button setup.
                        Try
                            oForm.Items.Item("36").Visible = False
                        Catch ex As Exception

                        End Try

                        oAutoS.Visible = True
                        Dim oButton As SAPbouiCOM.Button = oAutoS.Specific
                        oButton.Caption = "全部自动创建"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "AutoS" Then
                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("35").Specific
                            Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("3").Specific
                            If oMat.VisualRowCount > 0 Then
                                For i As Integer = 1 To oMat.VisualRowCount
                                    ' Clicking the row's cell selects it, which loads that row's
                                    ' detail into matrix "3".
                                    oMat.Columns.Item("0").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    ' Rows are deleted from the last one until a single row is
                                    ' left.
                                    Do While oMat1.VisualRowCount > 1
                                        oMat1.DeleteRow(oMat1.VisualRowCount)
                                    Loop
                                    If oMat1.VisualRowCount > 0 Then

                                        oMat1.Columns.Item("2").Cells.Item(1).Specific.String = Get_BathByItemCode(Trim(oMat.Columns.Item("5").Cells.Item(i).Specific.String), "", "")

                                        ' The quantity and dates are written only when a batch
                                        ' came back; otherwise the row stays as it is.
                                        If Trim(oMat1.Columns.Item("2").Cells.Item(1).Specific.String) <> "" Then
                                            ' CDbl throws on text that is not a number, which ends
                                            ' the whole loop in the outer Catch.
                                            oMat1.Columns.Item("234000024").Cells.Item(1).Specific.String = CDbl(oMat.Columns.Item("234000020").Cells.Item(i).Specific.String)
                                            oMat1.Columns.Item("11").Cells.Item(1).Specific.String = Now.ToString("yyyy.MM.dd")
                                            ' The expiry date is written as yyyyMMdd, while the
                                            ' date above uses yyyy.MM.dd.
                                            oMat1.Columns.Item("10").Cells.Item(1).Specific.String = Get_SuggestExpDateByItemBatch(Trim(oMat.Columns.Item("5").Cells.Item(i).Specific.String), Now(), "").ToString("yyyyMMdd")
                                        End If
                                    End If
                                    ' Pressing "1" in update mode saves the current row's changes
                                    ' before the next row is clicked.
                                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If
                                Next

                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim sql As String = ""
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Class
End Namespace
