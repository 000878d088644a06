' Fills the SAP Business One layout key from the active form's DocNum field, trimmed of spaces.
Imports PublicClass
Imports MMS.GlobalObject

Namespace MMS
Partial Public Class SJ_CROP
	Inherits BaseForm

	Private spValItemUID As String = ""
	Private sItemID As String = ""


	Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
		Dim oForm As SAPbouiCOM.Form
		' Uses whichever form has focus, not a stored reference.
		oForm = SboApplication.Forms.ActiveForm

		'문서번호로 설정함
		BOInfo.LayoutKey = Trim(oForm.Items.Item("DocNum").Specific.string)

	End Sub
End Class
End Namespace
