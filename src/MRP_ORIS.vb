' Reuses the system form opened by menu 3079: the menu hook retitles it as production material
' issue and adds a button beside item "2", while the item and menu events do nothing.
Namespace MMS
Public Class MRP_ORIS : Inherits BaseForm
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then '窗体事前
            Dim oForm As SAPbouiCOM.Form
            GlobalObject.SboApplication.Menus.Item("3079").Activate()
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            oForm.Title = "生产发料"
            Dim oItem As SAPbouiCOM.Item
            oItem = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ' The new button keeps item "2"'s top and height, sits 5 units to its right and is 20
            ' units wider; e.g. left 80 and width 65 give left 150 and width 85.
            oItem.Top = oForm.Items.Item("2").Top
            oItem.Width = oForm.Items.Item("2").Width + 20
            oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
            oItem.Height = oForm.Items.Item("2").Height
            Dim oBtn As SAPbouiCOM.Button
            oBtn = oItem.Specific
            oBtn.Caption = "生产发料"
        End If
    End Sub
End Class
End Namespace
