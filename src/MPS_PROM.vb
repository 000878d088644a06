' Runs one add-on form. ItemEvent cancels events for a form UID that is a key in Form_ModuleHas
' and brings its mapped form to the front. It also blocks saving when WorkName is empty.
' MenuEvent_FormCreate builds the form from an embedded XML resource and limits its modes by the
' user's rights.
Namespace MMS
Public Class MPS_PROM
    Inherits BaseForm
    Dim sTable As String = ""
    Dim sCol As String = ""
    Public Shared sCardCode As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' The event is cancelled and the mapped form is selected, but execution still goes on into
        ' the Try below.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction Then
                        ' Only before a click on item "1" in add or update mode; clicking WL_XL
                        ' first moves focus away from the current field before WorkName is read.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            oForm.Items.Item("WL_XL").Click()
                            If oForm.Items.Item("WorkName").Specific.[string] = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("车间名称不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' Setting BubbleEvent to False cancels the click, so the record is
                                ' not added or updated.
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
            End Select


        Catch ex As Exception
            ' Any exception is shown as a status bar error instead of propagating to the caller.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New Xml.XmlDocument
        If pVal.BeforeAction = True Then
            ' docFormXml is the manifest resource name of the form XML in this assembly.
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly() _
                                .GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
            ' Super users keep the form's default modes. Other users get all modes only when their
            ' right for "MPS_PROM" is "F"; otherwise the form opens in OK mode with view and find
            ' only.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_PROM", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View

                    ' The mode values are flags, so adding afm_Find to afm_View enables both.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            End If
            oForm.Visible = True

        Else

        End If

    End Sub

End Class
End Namespace
