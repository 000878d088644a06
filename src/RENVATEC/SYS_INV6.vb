' Extends an instalment form with a button that fills the instalment rows from percentage fields
' on the linked document's user-field form, and it keeps the link between the two forms. The
' FORM_ACTIVATE handler binds this form's UID to its document form by moving the entry stored
' under "D_01" in SYS_Module_FormModuleHas. The click handler depends on that entry to find the
' document form. FORM_CLOSE removes the binding from both maps. Get_Forst is a separate helper
' that runs a query over an OleDb connection and returns the matching rows.
Imports System.Data.OleDb

Namespace RENVATEC
Public Class SYS_INV6
    Inherits BaseForm
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sPath As String = ""
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)

        Dim oMat As SAPbouiCOM.Matrix


        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                Dim oItem As SAPbouiCOM.Item
                Dim oButton As SAPbouiCOM.Button
                If pVal.BeforeAction = False Then
                    Try
                        oForm.Freeze(True)

                        ' Narrows item 8 by 10 so that the new button, which takes item 8's width,
                        ' fits to its left.
                        oForm.Items.Item("8").Width = oForm.Items.Item("8").Width - 10

                        oItem = oForm.Items.Add("DataLoad", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("8").Width
                        ' The left edge is item 8's left minus its width plus 5, which puts the
                        ' button directly left of item 8 with a 5-pixel gap.
                        oItem.Left = oForm.Items.Item("8").Left - (oForm.Items.Item("8").Width + 5)

                        oItem.Visible = True
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "自动更新分期"
                        oButton.Item.LinkTo = "8"
                        ' The button is editable only while the form is in OK mode.
                        oItem.SetAutoManagedAttribute(SAPbouiCOM.BoAutoManagedAttr.ama_Editable, SAPbouiCOM.BoAutoFormMode.afm_Ok, SAPbouiCOM.BoModeVisualBehavior.mvb_True)

                        Try
                            oForm.DefButton = "DataLoad"
                        Catch ex As Exception

                        End Try

                    Catch ex As Exception

                    Finally
                        ' Runs whether or not the layout steps fail, so the form is never left
                        ' frozen.
                        oForm.Freeze(False)
                    End Try

                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "DataLoad" Then
                        ' oDocForm is the document form linked to this instalment form, and oUdfForm
                        ' is its user-field form, which holds the U_ percentage fields.
                        Dim oDocForm = SboApplication.Forms.Item(SYS_Module_FormModuleHas(pVal.FormUID))
                        Dim oUdfForm As SAPbouiCOM.Form = SboApplication.Forms.Item(oDocForm.UDFFormUID)
                        oMat = oForm.Items.Item("3").Specific

                        Dim Invoice As Double = 0
                        Dim Qty1 As Double = 0
                        Dim Qty2 As Double = 0
                        Dim Qty3 As Double = 0
                        Dim Qty4 As Double = 0
                        Dim Qty5 As Double = 0
                        Dim Advance As Double = 0
                        Dim Back As Double = 0
                        ' Each blank field counts as zero, and any other text is converted to
                        ' Double implicitly; text that is not a number raises an exception, which
                        ' the Catch below shows on the status bar.
                        Try
                            '定金/预付款
                            Advance = IIf(Trim(oUdfForm.Items.Item("U_AdvDelPro").Specific.String) = "", 0, oUdfForm.Items.Item("U_AdvDelPro").Specific.String)

                            '尾款
                            Back = IIf(Trim(oUdfForm.Items.Item("U_BefDelPro").Specific.String) = "", 0, oUdfForm.Items.Item("U_BefDelPro").Specific.String)

                            '发票到货后半个月付款天数
                            Invoice = IIf(Trim(oUdfForm.Items.Item("U_RecDays").Specific.String) = "", 0, oUdfForm.Items.Item("U_RecDays").Specific.String)

                            '发票到货后半个月付款信用期付款比例
                            Qty1 = IIf(Trim(oUdfForm.Items.Item("U_RecDayPro").Specific.String) = "", 0, oUdfForm.Items.Item("U_RecDayPro").Specific.String)

                            '设备安装后信用期
                            Qty2 = IIf(Trim(oUdfForm.Items.Item("U_InsDays").Specific.String) = "", 0, oUdfForm.Items.Item("U_InsDays").Specific.String)

                            '设备安装后信用期付款比例
                            Qty3 = IIf(Trim(oUdfForm.Items.Item("U_InsDayPro").Specific.String) = "", 0, oUdfForm.Items.Item("U_InsDayPro").Specific.String)

                            '质保金付款信用期
                            Qty4 = IIf(Trim(oUdfForm.Items.Item("U_WarDays").Specific.String) = "", 0, oUdfForm.Items.Item("U_WarDays").Specific.String)

                            '质保金付款信用期付款比例
                            Qty5 = IIf(Trim(oUdfForm.Items.Item("U_WarDayPro").Specific.String) = "", 0, oUdfForm.Items.Item("U_WarDayPro").Specific.String)

                            ' There is one instalment per positive proportion among Qty1, Qty3 and
                            ' Qty5, with at least one; for example 40, 0, 10 gives 2.
                            Dim InstMent As Integer = 0
                            If Qty1 > 0 Then
                                InstMent += 1
                            End If
                            If Qty3 > 0 Then
                                InstMent += 1
                            End If
                            If Qty5 > 0 Then
                                InstMent += 1
                            End If

                            If InstMent < 1 Then
                                InstMent = 1
                            End If

                            ' Writes the count into item 5 so the user sees how many rows the
                            ' matrix must hold.
                            oForm.Items.Item("5").Specific.string = InstMent

                            Dim PayTerms As Double = 0
                            ' Drops the last three characters of the trimmed item 29 text and
                            ' converts the rest, so "700.00ABC" gives 700; text shorter than three
                            ' characters makes the length negative, and Left raises an exception.
                            PayTerms = Left(Trim(oDocForm.Items.Item("29").Specific.String), Len(Trim(oDocForm.Items.Item("29").Specific.String)) - 3)

                            Dim PerLast As Double = 0
                            ' Scales PayTerms back to the whole base. With Advance 30, Back 0,
                            ' Qty1 40, Qty3 20 and Qty5 10, the instalments are 70 of 100, so 700
                            ' / 0.7 gives PerLast 1000, and the rows then receive 400, 200 and
                            ' 100.
                            PerLast = PayTerms / ((Qty1 + Qty3 + Qty5) / (Advance + Back + Qty1 + Qty3 + Qty5))

                            ' Rows are written only when the matrix already shows exactly InstMent
                            ' rows; otherwise the user is told to set the count by hand and click
                            ' again.
                            If oMat.VisualRowCount = InstMent Then
                                Dim k As Integer = 0
                                Dim Percent As Double = 0
                                ' Rows are filled in the order A, B, C, and zero proportions are
                                ' skipped. k is the next zero-based row, so each row is dated
                                ' today plus k days; with Qty1 at 0, the B row becomes row 1 and
                                ' is dated today.
                                If Qty1 > 0 Then

                                    oMat.Columns.Item("1").Cells.Item(k + 1).Specific.string = Now.ToString("yyyyMMdd")
                                    oMat.Columns.Item("19").Cells.Item(k + 1).Specific.string = PerLast * (Qty1 / 100)
                                    ' SetCellWithoutValidation writes the instalment tag without
                                    ' raising the cell's validation.
                                    oMat.SetCellWithoutValidation(k + 1, "U_InstMent", "A")
                                    Percent += Math.Floor(Qty1 / (Qty1 + Qty3 + Qty5) * 10000) / 100
                                    k += 1
                                End If

                                If Qty3 > 0 Then
                                    oMat.Columns.Item("1").Cells.Item(k + 1).Specific.string = DateAdd(DateInterval.Day, k, Now).ToString("yyyyMMdd")
                                    oMat.Columns.Item("19").Cells.Item(k + 1).Specific.string = PerLast * (Qty3 / 100)
                                    oMat.SetCellWithoutValidation(k + 1, "U_InstMent", "B")
                                    Percent += Math.Floor(Qty3 / (Qty1 + Qty3 + Qty5) * 10000) / 100
                                    k += 1
                                End If

                                If Qty5 > 0 Then
                                    oMat.Columns.Item("1").Cells.Item(k + 1).Specific.string = DateAdd(DateInterval.Day, k, Now).ToString("yyyyMMdd")
                                    oMat.Columns.Item("19").Cells.Item(k + 1).Specific.string = PerLast * (Qty5 / 100)
                                    oMat.SetCellWithoutValidation(k + 1, "U_InstMent", "C")
                                End If
                            Else
                                SboApplication.SetStatusBarMessage("无法设置分期付款的期数，请手工设置期数为 - [" & InstMent.ToString & "], 并重新进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Select
                            End If

                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage("ex - [" & ex.ToString & "]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Select
                        End Try
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                If pVal.BeforeAction = False Then

                    LastinvoiceModeFormUID = pVal.FormUID
                    ' On this form's first activation, the document form UID stored under the key
                    ' "D_01" is moved to this form's real UID, and the reverse map is pointed at
                    ' this form. "D_01" must be filled before the form first activates.
                    If Not SYS_Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        SYS_Module_FormModuleHas.Add(pVal.FormUID, SYS_Module_FormModuleHas.Item("D_01"))
                        SYS_Form_ModuleHas.Item(SYS_Module_FormModuleHas.Item("D_01")) = pVal.FormUID
                        SYS_Module_FormModuleHas.Remove("D_01")
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Both maps are cleared before the close proceeds, so a form later activated with
                ' the same UID binds afresh.
                If pVal.BeforeAction Then
                    If SYS_Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        SYS_Form_ModuleHas.Remove(SYS_Module_FormModuleHas.Item(pVal.FormUID).ToString)
                        SYS_Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
            Case SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE
        End Select
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Function Get_Forst(ByVal sStr As String, Connection As OleDbConnection, Optional ByVal sCon As String = "") As DataRow()
        Dim dt As New DataTable
        Dim Adp As OleDbDataAdapter
        Dim pricePoint = 5


        With Connection
            Dim command As New OleDbCommand(sStr, Connection)
            command.Parameters.AddWithValue("@pricePoint", pricePoint)
            ' bOpened makes the Finally close the connection only if Open succeeded.
            Dim bOpened As Boolean = False
            Try
                Connection.Open()
                bOpened = True
                Dim reader As OleDbDataReader = command.ExecuteReader()
                While reader.Read()
                    Console.WriteLine(vbTab & "{0}" & vbTab & "{1}" & vbTab & "{2}",
                        reader(0), reader(1), reader(2))
                End While
                reader.Close()
            Catch ex As Exception
            Finally
                If bOpened Then Connection.Close()
            End Try
        End With


        ' The adapter's command carries no parameter, and Fill opens and closes the connection
        ' itself when it is closed.
        Adp = New OleDbDataAdapter(sStr, Connection)
        ' CommandTimeout is measured in seconds.
        Adp.SelectCommand.CommandTimeout = 600000000

        Adp.Fill(dt)
        Return dt.Select(sCon)
    End Function

End Class
End Namespace
