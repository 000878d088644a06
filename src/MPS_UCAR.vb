' Sets which controls of a loaded document can be edited once its form data event has run. The
' current user's U_ProPost flag turns CreateST on or off, the document's U_Status in [@SJ_MMSUCAR]
' locks matrix Mat1 unless it is 'A', and DocNum and Status are disabled.
Imports System.Windows.Forms
Imports PublicClass
Namespace MMS
Partial Public Class MPS_UCAR
    Inherits BaseForm
    Private sTable As String = ""
    Private sCol As String = ""
    Public Shared sCardCode As String

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        ' The before-action pass leaves the form untouched.
        If Not BusinessObjectInfo.BeforeAction Then
            Try
                oForm.Freeze(True)
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Dim sSQL As String = ""
                ' Doubling quotes keeps the user name inside the literal; a null flag counts as
                ' 'N'.
                sSQL = "SELECT ISNULL(U_ProPost,'N') FROM OUSR WHERE USER_CODE = N'" & Replace(Trim(sSysUserName), "'", "''") & "' "
                RecordSet = Get_DataRow(sSQL, Connection, "")
                ' With no OUSR row, CreateST keeps its current state.
                If RecordSet.Length > 0 Then
                    If Trim(RecordSet(0)(0)) = "N" Then
                        oForm.Items.Item("CreateST").Enabled = False
                    Else
                        oForm.Items.Item("CreateST").Enabled = True
                    End If
                End If
                ' A null status counts as 'A', so Mat1 stays editable.
                sSQL = "SELECT TOP 1 1" & _
                       "FROM [@SJ_MMSUCAR] WHERE DocEntry = N'" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' AND ISNULL(U_Status,'A')  <> 'A'"
                RecordSet = Get_DataRow(sSQL, Connection, "")
                If RecordSet.Length > 0 Then
                    oForm.Items.Item("Mat1").Enabled = False
                Else
                    oForm.Items.Item("Mat1").Enabled = True
                End If
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oForm.Items.Item("DocNum").Enabled = False
                oForm.Items.Item("Status").Enabled = False
            Catch ex As Exception
            Finally
                ' Runs even when the empty Catch swallows an error, unfreezing the form.
                oForm.Freeze(False)
            End Try
        End If
    End Sub

End Class
End Namespace
