' Extends a system form with two buttons and handles their clicks. On load it places one button
' that opens the form from the embedded 标准工艺卡.xml resource for the code in item 4, and a second
' that runs SJ_CoutLossRate for that code. The opened form goes to find mode on the existing
' [@SJ_MMSROUM] record. If no record exists, it opens in add mode, prefilled with the code and one
' empty matrix row.
Namespace MMS
Public Class SYS_BOM
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm, oForm2 As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "NRout" And pVal.BeforeAction = False Then
                    ' Nothing happens in find mode or when item 4 is blank after trimming, since
                    ' that code drives the lookup.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then

                        If Trim(oForm.Items.Item("4").Specific.String) <> "" Then
                            Try
                                Dim oMatrix As SAPbouiCOM.Matrix
                                ' The form is built from the XML resource embedded in this
                                ' assembly; FormCount and the title key are passed through to the
                                ' shared creator.
                                oForm2 = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.标准工艺卡.xml"), FormCount, Connection, "", MMS_INIT.sTitleKeyName)
                                oForm2.ReportType = "A005"
                                oForm2.Visible = True
                                oForm2.Freeze(True)
                                ' Only existence matters: any row for the code leads to find mode,
                                ' and no row leads to add mode.
                                Dim xsql As String = "Select U_ItemCode From [@SJ_MMSROUM] Where U_ItemCode = '" & Replace(Trim(oForm.Items.Item("4").Specific.String), "'", "''") & "'"
                                Dim RS As DataRow() = PublicClass.PublicFun.Get_DataRow(xsql, Connection, "")
                                If RS.Length > 0 Then
                                    ' Find path: focus ItemCode, enter the code, then click item 1
                                    ' so the form's find action loads the stored record.
                                    oForm2.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    oForm2.Items.Item("ItemCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    oForm2.Items.Item("ItemCode").Specific.string = Trim(oForm.Items.Item("4").Specific.String)
                                    oForm2.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Else
                                    ' Add path: the code is prefilled and the matrix is reset to a
                                    ' single blank row for entry.
                                    oForm2.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
                                    oForm2.Items.Item("ItemCode").Specific.string = Trim(oForm.Items.Item("4").Specific.String)
                                    oForm2.Items.Item("ItemCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    oMatrix = oForm2.Items.Item("Matrix1").Specific
                                    With oMatrix
                                        .Clear()
                                        .AddRow(1)
                                    End With
                                End If
                            Catch ex As Exception
                                ' The error text goes to a message box, and the Finally block
                                ' still unfreezes the new form.
                                SboApplication.MessageBox(ex.Message, 1, "Ok")
                            Finally
                                oForm2.Freeze(False)
                            End Try
                        End If
                    End If
                ElseIf pVal.ItemUID = "LRCount" And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' Runs only in OK mode, so the form has no unsaved changes when the procedure
                    ' works on the stored data; the code is quote-doubled into the exec string.
                    Dim xsql As String = "exec SJ_CoutLossRate '" & Replace(Trim(oForm.Items.Item("4").Specific.String), "'", "''") & "'"
                    Call PublicClass.PublicFun.RecordSet(xsql, Connection, "")
                    ' Menu 1304 is the standard refresh command, so the form reloads and shows
                    ' what the procedure wrote.
                    SboApplication.ActivateMenuItem("1304")
                    SboApplication.MessageBox("计算完毕！", 1, "Ok")
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                ' Buttons are added before the form finishes loading. NRout takes item 2's top and
                ' height, is 20 wider and sits 10 to its right. For example, item 2 at left 5 and
                ' width 65 puts NRout at left 80 with width 85.
                If pVal.BeforeAction Then
                    Dim oitem As SAPbouiCOM.Item
                    Dim newoitem As SAPbouiCOM.Item
                    newoitem = oForm.Items.Add("NRout", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                    newoitem.AffectsFormMode = True
                    oitem = oForm.Items.Item("2")
                    newoitem.Top = oitem.Top
                    newoitem.Height = oitem.Height
                    newoitem.Width = oitem.Width + 20
                    newoitem.Left = oitem.Left + oitem.Width + 10
                    newoitem.FromPane = 0
                    newoitem.ToPane = 0
                    newoitem.Visible = True
                    Dim oButton As SAPbouiCOM.Button
                    oButton = DirectCast(newoitem.Specific, SAPbouiCOM.Button)
                    oButton.Caption = "标准工艺卡"

                    '计算损耗率按钮在标准工艺卡按钮右侧
                    newoitem = oForm.Items.Add("LRCount", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                    ' LRCount copies NRout's size and sits 5 to its right; with the numbers above,
                    ' it lands at left 170.
                    oitem = oForm.Items.Item("NRout")
                    newoitem.Top = oitem.Top
                    newoitem.Height = oitem.Height
                    newoitem.Width = oitem.Width
                    newoitem.Left = oitem.Left + oitem.Width + 5
                    oButton = DirectCast(newoitem.Specific, SAPbouiCOM.Button)
                    oButton.Caption = "计算损耗率"
                End If
        End Select
    End Sub
    ''' <summary>
    ''' No menu handling; BubbleEvent is left as received.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
