' Handles SAP Business One UI events for this form: after a record loads it clicks the WL_XL item
' and refreshes the matrix states, and on print it supplies the layout key from the DocNum field.
Namespace MMS
Partial Public Class MPS_WOPA
    Inherits BaseForm

    Private sTable As String = "@SJ_MMSWOPAL"
    Private sUpdateStr As String

#Region "FormData Bound"

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oMat2 As SAPbouiCOM.Matrix = Nothing
        Dim oMat1 As SAPbouiCOM.Matrix = Nothing
        oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        oMat2 = oForm.Items.Item("Mat2").Specific
        oMat1 = oForm.Items.Item("Mat1").Specific

        ' Only after-action events are handled, so the loaded record is already on the form when
        ' WL_XL is clicked and SetMatrixStatus runs.
        If BusinessObjectInfo.BeforeAction = False Then
            Try
                ' Freezing suppresses redraws during the changes, and Finally unfreezes even when
                ' an exception is swallowed.
                oForm.Freeze(True)

                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                SetMatrixStatus(oForm)

            Catch ex As Exception

            Finally
                ' This runs on success or failure, so Mat2's first column is read-only after every
                ' load.
                oMat2.Columns.Item(0).Editable = False
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = Nothing
        ' The key is read from whichever form is currently active.
        oForm = GlobalObject.SboApplication.Forms.ActiveForm

        Try
            ' On error the print is cancelled, since LayoutKey cannot be set.
            BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
        Catch ex As Exception
            BubbleEvent = False
        End Try
    End Sub

#End Region

End Class
End Namespace
