' Handles a maintenance form loaded from an embedded XML resource. On creation, users who are not
' super users get the allowed modes from their form right. On save in add or update mode, the form
' refuses to proceed while Shift is empty. While Form_ModuleHas holds an entry for this form, its
' events are cancelled and the form stored under that entry is brought forward.
Imports System.Xml
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Reflection
Imports PublicClass
Namespace MMS
Public Class MPS_TEAM
    Inherits BaseForm
    Private sTable As String = "", sCol As String = ""
    Public Shared sCardCode As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This does not exit, so the event handling below still runs even though BubbleEvent is
        ' already False.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Item 1 is the standard add/update button of SAP Business One forms. The
                        ' check runs before the action, so cancelling here stops the save.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            ' WL_XL is clicked before Shift is read, moving focus to it first.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            If oForm.Items.Item("Shift").Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("班组名称不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
    '重载加载窗体事件
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean,
                               ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form

        Dim xmlDoc As New System.Xml.XmlDocument
        '加载窗体
        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, MMS_INIT.sTitleKeyName)

            ' Super users skip this block and keep whatever modes the form definition sets.
            If Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                ' A right of "F" allows every mode. Any other result forces OK mode and a
                ' view-only mode set, with one more mode flag added on top.
                If Get_FormRight("MPS_TEAM", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            ' The form is shown only after its modes are set, so it never appears with modes it
            ' should not have.
            oForm.Visible = True
        End If
    End Sub
End Class
End Namespace
