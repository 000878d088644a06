' Adds two buttons to a SAP Business One form when it loads, and opens a picker form from each
' one. Each button works only in add mode. The picker is built from an XML resource embedded in
' the assembly, and its UID is recorded against this form's UID both ways: in Form_ModuleHas (this
' form to picker) and in Module_FormModuleHas (picker to this form). While this form has an entry,
' its item events are marked not to bubble and the picker is brought to the front. The "CopyFrom"
' picker is filled with open request documents before it is shown.
Namespace MMS
Public Class SYS_DIVE
    Inherits BaseForm
    Private sDoc As String = ""
    Public iDeleteRow As Integer

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim moForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        ' A form with a registered picker cannot be worked on. The event is stopped and focus
        ' moves to the picker until both map entries are removed.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD

                    ' This runs after load, so item "2" already exists and can be measured. If "2"
                    ' sits at Left 80 with Width 65, "Select" lands at Left 150 with Width 85.
                    ' "CopyFrom" then lands at Left 240 with Width 95, since it takes the width of
                    ' "2" plus 30.
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '检验入库按钮在取消按钮"2"右侧，复制从申请按钮再在其右侧
                        oItem = moForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = moForm.Items.Item("2").Top
                        oItem.Width = moForm.Items.Item("2").Width + 20
                        oItem.Left = moForm.Items.Item("2").Left + moForm.Items.Item("2").Width + 5
                        oItem.Height = moForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "检验入库"

                        oItem = moForm.Items.Add("CopyFrom", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = moForm.Items.Item("Select").Top
                        oItem.Width = moForm.Items.Item("2").Width + 30
                        oItem.Left = moForm.Items.Item("Select").Left + moForm.Items.Item("Select").Width + 5
                        oItem.Height = moForm.Items.Item("Select").Height
                        oButton = oItem.Specific
                        oButton.Caption = "复制从申请"
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' This is read before the click on item "1" is processed, and only while the
                    ' form is in update mode.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = True And moForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        sDoc = moForm.Items.Item("7").Specific.string
                    End If

                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Both buttons do nothing outside add mode; a status message asks the user
                        ' to switch.
                        If Not moForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                        ' FormCreate loads the picker layout from the embedded resource. The two
                        ' Add calls link picker and parent in both directions, so either side can
                        ' find the other by UID.
                        moForm = PublicClass.PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.检验入库_选择.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, moForm.UniqueID)
                        Module_FormModuleHas.Add(moForm.UniqueID, pVal.FormUID)
                    ElseIf pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then '复制其他QC 清单
                        If Not moForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' UDFFormUID is empty while the user-defined-fields side form is closed.
                        ' In that case the user is told to open it and no picker is created.
                        If moForm.UDFFormUID = "" Then
                            Dim iResult As Integer
                            iResult = SboApplication.MessageBox("请打开用户自定义字段!", 1, "Ok", "", "")
                            Exit Sub
                        End If
                        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(pVal.FormUID)

                        Dim moGrid As SAPbouiCOM.Grid

                        ' The picker is registered before the query runs, so the parent stays
                        ' blocked even when no rows are found.
                        moForm = PublicClass.PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产收货申请_清单.xml"), FormCount, "")

                        Form_ModuleHas.Add(pVal.FormUID, moForm.UniqueID)
                        Module_FormModuleHas.Add(moForm.UniqueID, pVal.FormUID)

                        Dim sSQL As String
                        ' Lists [@SJ_PROR] documents whose U_Status is neither 'C' nor 'Y'. A null
                        ' U_Status fails both comparisons in SQL, so those documents are also left
                        ' out.
                        sSQL = "select	t0.DocEntry as [申请单号], 
		t0.U_DocDate as [过账日期],
		t0.U_Ref2 as [参考2],
		t0.U_Remark as [备注],
		t0.U_JrnlMemo as [日记账备注]
from [@SJ_PROR] t0 
where t0.U_Status <> 'C' and  t0.U_Status <> 'Y'  "

                        Dim oRecords() As DataRow
                        ' These rows are used only to learn whether any exist. The grid gets its
                        ' data by running the same query again through the form's DataTable.
                        oRecords = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")

                        If oRecords.Length > 0 Then
                            moForm.Freeze(True)

                            moGrid = moForm.Items.Item("Grid").Specific
                            Dim oDataTable1 As SAPbouiCOM.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            ' ExecuteQuery fills the table at index 0, but the grid binds the
                            ' table named "DataTable". The picker layout must make these the same
                            ' table.
                            moForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                            moGrid.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            ' Every column is read-only, so the grid serves only for choosing
                            ' rows.
                            For i As Integer = 0 To moGrid.Columns.Count - 1
                                moGrid.Columns.Item(i).Editable = False
                            Next
                            moForm.Freeze(False)
                        Else
                            ' With no match, the grid is still bound and emptied, so the picker
                            ' opens showing an empty list.
                            SboApplication.SetStatusBarMessage("无满足当前条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            moGrid = moForm.Items.Item("Grid").Specific
                            moGrid.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            moGrid.DataTable.Clear()
                        End If
                        ' The picker becomes visible only after its grid has been either filled or
                        ' cleared.
                        moForm.Visible = True

                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED


            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Try

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Class
End Namespace
