' Extends a receipt form (matrix "38", vendor field "4", branch field "2001") with a 内部交易
' copy-from button and a warehouse fill-down. On load, a button combo "FBPL" is placed just left
' of item "10000330". Clicking it in add mode first checks that the vendor is the default vendor
' of an active branch. It then opens a list form, built from an embedded XML resource, that shows
' open delivery documents between the two branches. The parent and list form UIDs are stored in
' GlobalObject.Form_ModuleHas (parent to child) and Module_FormModuleHas (child to parent); while
' that pair exists, events on the parent are not bubbled and focus moves to the list form.
Imports MMS.Make_IN_OUT
Imports MMS.MaterialCost
Imports MMS.CF_Trans
Imports System.Xml

Namespace MMS
''' <summary>
''' Overrides ItemEvent and MenuEvent from BaseForm; it keeps no state of its own, and all shared
''' state lives in GlobalObject.
''' </summary>
Public Class SYS_OPDN
    Inherits BaseForm

    Public Sub New()
    End Sub


    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' While a list form opened from this form is still registered, the event is cancelled and
        ' the list form is brought to the front; the Select Case below still runs for the same
        ' event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If Not pVal.BeforeAction Then
                        ' Runs only after the load completes (BeforeAction False), so item
                        ' "10000330" already exists to position against.
                        Dim oItem As SAPbouiCOM.Item = oForm.Items.Add("FBPL", SAPbouiCOM.BoFormItemTypes.it_BUTTON_COMBO)
                        oItem.Top = oForm.Items.Item("10000330").Top '设置控件距离窗体上边沿的距离
                        oItem.Width = oForm.Items.Item("10000330").Width + 50 '设置控件的宽度
                        ' Places the new button left of the reference item with a small gap: with
                        ' Left 400 and Width 80, the new item gets Left 265 and Width 130, so its
                        ' right edge sits at 395.
                        oItem.Left = oForm.Items.Item("10000330").Left - oForm.Items.Item("10000330").Width - 55 '设置控件距离窗体左边沿距离
                        oItem.Height = oForm.Items.Item("10000330").Height '设置空间的高度
                        oItem.LinkTo = "10000330"
                        Dim oBtnCom As SAPbouiCOM.ButtonCombo = oItem.Specific
                        oBtnCom.Caption = "复制从 - 内部交易"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Acts after a double-click on the warehouse column "24" of matrix "38"; the
                    ' Row > 0 check below ignores double-clicks on the column header (row 0).
                    If pVal.ItemUID = "38" AndAlso Not pVal.BeforeAction Then
                        If pVal.ColUID = "24" Then
                            If pVal.Row > 0 Then
                                ' Only the first button (是) returns 1; 否 and 取消 leave the lines
                                ' unchanged.
                                If GlobalObject.SboApplication.MessageBox("是否自动将当前仓库更新到其他行？", 1, "是", "否", "取消") = 1 Then
                                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("38").Specific
                                    Dim sWhsCode As String = oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string
                                    ' Copies the clicked warehouse to every visible row whose
                                    ' column "1" is not empty, so the trailing blank row stays
                                    ' blank.
                                    For i As Integer = 1 To oMatrix.VisualRowCount
                                        If oMatrix.Columns.Item("1").Cells.Item(i).Specific.string <> "" Then
                                            oMatrix.Columns.Item(pVal.ColUID).Cells.Item(i).Specific.string = sWhsCode
                                        End If
                                    Next

                                End If
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "FBPL" Then
                        If pVal.BeforeAction Then
                            ' The before-action check cancels the click unless the form is in add
                            ' mode, so lines are only copied into a new, unsaved document.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            ' The vendor code is required; focus moves to field "4" so the user
                            ' can fill it in and click again.
                            If Trim(oForm.Items.Item("4").Specific.String) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择内部交易的供应商编码，并重新执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                oForm.Items.Item("4").Specific.Active = True
                                BubbleEvent = False
                                Exit Sub
                            End If

                            Dim sCode As String = Trim(oForm.Items.Item("4").Specific.String)


                            ' Existence check: the vendor must be the default vendor of at least
                            ' one branch in OBPL that is not disabled. Single quotes are doubled,
                            ' so O'Neil is sent as O''Neil.
                            Dim sSql As String = "select top 1 1 from OBPL where DflVendor = '" & Replace(sCode, "'", "''") & "' and Disabled = 'N'"
                            Dim oRow() As DataRow
                            oRow = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection)
                            If oRow.Length = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("非内部交易客户，请点击 【复制从】 收货！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If


                            Dim sBplid As String = Trim(oForm.Items.Item("2001").Specific.Selected.Value())
                            ' Lists non-cancelled documents from ODLN/DLN1 that have a line whose
                            ' Quantity exceeds U_IstrQty, with nulls read as 0: Quantity 10 and
                            ' U_IstrQty 4 lists the document, while 10 and 10 does not. The
                            ' customer must be the default customer of the branch chosen in
                            ' "2001", and the document's branch must have the entered vendor as
                            ' its default; distinct gives one row per document.
                            sSql = "select distinct t0.DocEntry as [单据编号], 
	t0.CardCode as [客户代码], 
	t0.CardName as [客户名称], 
	t0.Comments as [备注], 
	t0.DocDueDate [交货日期] 
from ODLN t0 inner join DLN1 t1 on t0.DocEntry = t1.DocEntry 
where t0.CANCELED <> 'Y' and isnull(t1.Quantity,0) > isnull(t1.u_IstrQty,0) 
	and CardCode in (select  DflCust from OBPL where BPLId = '" & Replace(sBplid, "'", "''") & "' ) 
	and BPLId in (select BPLId from OBPL where DflVendor = '" & Replace(sCode, "'", "''") & "' ) "
                            ' The list form is built from the embedded resource;
                            ' GlobalObject.FormCount is passed to FormCreate, which returns the
                            ' new form.
                            Dim oCommForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购收货_内部交易清单.xml"), GlobalObject.FormCount)
                            ' Registered in both directions: the parent stays locked by the check
                            ' at the top of this handler, and the list form can find its parent
                            ' through its own UID.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oCommForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oCommForm.UniqueID, pVal.FormUID)

                            Try
                                oCommForm.Items.Item("CardCode").Specific.String = sCode
                                oCommForm.Items.Item("BPLId").Specific.String = sBplid

                                ' The query runs once through the connection only to test for
                                ' rows, and then again through ExecuteQuery to fill the grid's
                                ' DataTable.
                                oRow = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection)
                                Dim oGrid As SAPbouiCOM.Grid = oCommForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oCommForm.DataSources.DataTables.Item("DataTable")
                                If oRow.Length > 0 Then
                                    Dim oDatatable As SAPbouiCOM.DataTable = oCommForm.DataSources.DataTables.Item("DataTable")
                                    oCommForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                                    ' Turns the document number column into a link to object type
                                    ' 15.
                                    oGrid.Columns.Item("单据编号").LinkedObjectType = "15"
                                    oGrid.Columns.Item("客户代码").Visible = "2"
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' With no rows, the grid is cleared and the method exits; the
                                    ' Finally block still makes the list form visible, and both
                                    ' registrations stay in place.
                                    oGrid.DataTable.Clear()
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Catch ex As Exception
                                ' On failure, the registrations are removed so the parent is not
                                ' left locked. The list form is then closed and the variable set
                                ' to Nothing, so the Finally block does not try to show it.
                                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                GlobalObject.Form_ModuleHas.Remove(pVal.FormUID)
                                GlobalObject.Module_FormModuleHas.Remove(oCommForm.UniqueID)
                                oCommForm.Close()
                                oCommForm = Nothing
                            Finally
                                If Not oCommForm Is Nothing Then
                                    ' The list form is shown here, after its header fields and
                                    ' grid have been set.
                                    oCommForm.Visible = True
                                End If
                            End Try
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' No menu handling; the empty Try leaves BubbleEvent unchanged.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try

        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
        End Try
    End Sub
End Class
End Namespace
