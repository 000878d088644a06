' Extends a purchase-order form whose lines are in matrix "38". On load it adds a "Select" button
' that opens a selection dialog from an embedded XML resource. The parent and dialog UIDs are
' recorded in Form_ModuleHas and Module_FormModuleHas. While that pairing exists, events on the
' parent are cancelled and focus moves to the dialog. Menu 6405 copies the saved document's lines
' as a sales order into a second company through the DI API. Menu 1293 is blocked for
' requisition-based lines, using the row stored by RightClickEvent, which therefore has to run
' before MenuEvent.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports SAPbobsCOM
Imports PublicClass.PublicFun

Namespace MMS
Public Class SYS_PURE
    Inherits BaseForm
    ''' <summary>
    ''' Holds the row from the most recent right-click. A value of -1 skips the menu 1293 check.
    ''' </summary>
    Public iDeleteRow As Integer
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim objform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        ' The event is cancelled and the dialog brought forward, but handling continues into the
        ' Select Case below for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧第二个位置（第一个为 SYS_OPOR 的同步按钮）
                        oItem = objform.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = objform.Items.Item("2").Top
                        oItem.Width = objform.Items.Item("2").Width + 20
                        ' The left edge is two button widths plus gaps to the right of button "2".
                        ' For example, Left 100 and Width 65 give 100+65+5+85+5 = 260, with a
                        ' width of 85.
                        oItem.Left = objform.Items.Item("2").Left + objform.Items.Item("2").Width + 5 + objform.Items.Item("2").Width + 20 + 5
                        oItem.Height = objform.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "采购申请"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' The button works only in add mode, and item "4" must be filled.
                        If objform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If objform.Items.Item("4").Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请输入供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim CardCode As String = objform.Items.Item("4").Specific.string
                        objform = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购订单_选择.xml"), FormCount, sTitleKeyName)
                        ' The dialog's CardCode is prefilled, and the dialog's DataLoad uses it to
                        ' filter requisition lines by customer code.
                        objform.Items.Item("CardCode").Specific.string = CardCode
                        Form_ModuleHas.Add(pVal.FormUID, objform.UniqueID)
                        ' Both directions are stored so that each form can find the other.
                        ' MRP_LPURE removes both entries when the dialog closes.
                        Module_FormModuleHas.Add(objform.UniqueID, pVal.FormUID)
                    ElseIf pVal.ItemUID = "38" And pVal.BeforeAction = True And pVal.Row > 0 Then
                    End If
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                    If pVal.ItemUID = "38" And pVal.BeforeAction = True Then
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    Dim SboMatrix As SAPbouiCOM.Matrix = objform.Items.Item("38").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "12" Then
                            If SboMatrix.RowCount > 0 Then
                                ' The prompt is shown in the user's language, and declining
                                ' cancels the double-click.
                                If Set_MsgBox(SboApplication, SBOLanguage, "是否根据新交货日期更新现有表行?", "Do you want to update on the new delivery date?", "是", "否", "Yes", "No") = True Then
                                    objform.Freeze(True)
                                    ' Rows 1 to RowCount - 1 get the date from item "12". With 5
                                    ' rows, rows 1 to 4 are updated.
                                    For i = 1 To SboMatrix.RowCount - 1
                                        SboMatrix.Columns.Item("25").Cells.Item(i).Specific.string = objform.Items.Item("12").Specific.string
                                    Next
                                    objform.Freeze(False)
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim objform As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            ' The current purchase order is copied as a sales order into a second company
            ' database. Its lines are read from POR1 using the entry key of the current record.
            If pVal.MenuUID = "6405" And pVal.BeforeAction = False Then
                SboApplication.SetStatusBarMessage("...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Dim oCom As SAPbobsCOM.Company
                ' A new DI API connection is opened on each use of this menu. The method exits on
                ' a nonzero Connect result.
                oCom = New SAPbobsCOM.Company
                oCom.Server = "db.example\SQL2008"
                oCom.CompanyDB = "SBO_DEMO"

                oCom.UserName = "manager"
                oCom.Password = "<password>"

                oCom.DbUserName = "sa"
                oCom.DbPassword = "<db-password>"
                oCom.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008

                If oCom.Connect() <> 0 Then
                    SboApplication.SetStatusBarMessage("-", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Exit Sub
                End If
                Dim Order As SAPbobsCOM.Documents = oCom.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                ' The header fields are copied as strings from the form items.
                Order.CardCode = objform.Items.Item("4").Specific.string
                Order.DocDate = objform.Items.Item("10").Specific.string
                Order.DocDueDate = objform.Items.Item("12").Specific.string
                Order.TaxDate = objform.Items.Item("46").Specific.string
                Dim sSql As String
                ' The lines come from saved POR1 data, keyed by the OPOR DocEntry, not from the
                ' matrix. Edits on screen that are not yet saved are therefore not copied.
                sSql = " select ItemCode,Quantity from POR1 where DocEntry = '" & Replace(objform.DataSources.DBDataSources.Item("OPOR").GetValue("DocEntry", 0).Trim, "'", "''") & "' "
                RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                ' The first record fills the line that Lines already holds, and each later record
                ' calls Add first. Three records give three lines, and zero records set no lines.
                For i = 0 To RecordSet.Length - 1
                    If i = 0 Then
                        Order.Lines.ItemCode = RecordSet(i).Item(0)
                        Order.Lines.Quantity = RecordSet(i).Item(1)
                    Else
                        Order.Lines.Add()
                        Order.Lines.ItemCode = RecordSet(i).Item(0)
                        Order.Lines.Quantity = RecordSet(i).Item(1)
                    End If
                Next
                ' Add returns 0 on success. Otherwise GetLastError supplies the text shown.
                If Order.Add = 0 Then
                    SboApplication.SetStatusBarMessage("+", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Else
                    Dim errMsg As String = ""
                    Dim ErrCode As Integer
                    oCom.GetLastError(ErrCode, errMsg)
                    SboApplication.SetStatusBarMessage(errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
                oCom.Disconnect()
            End If


            ' The check runs only before the action, outside add mode, and when a row was
            ' recorded.
            If pVal.MenuUID = "1293" And pVal.BeforeAction = True And objform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And iDeleteRow <> -1 Then
                ' The check is skipped when the company name equals one fixed value.
                If SboApplication.Company.Name = "示例科技有限公司" Then
                Else
                    Dim SboMatrix As SAPbouiCOM.Matrix = DirectCast(objform.Items.Item("38").Specific, SAPbouiCOM.Matrix)
                    ' U_PLDoc is filled by MRP_LPURE's Select for lines taken from a requisition.
                    ' Such rows cannot be removed this way, and the message says they can only be
                    ' closed.
                    If SboMatrix.Columns.Item("U_PLDoc").Cells.Item(iDeleteRow).Specific.string <> "" Then
                        SboApplication.SetStatusBarMessage("基于申请单的采购订单行数据只能关闭，不能删除!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Records the clicked row for MenuEvent and enables menus 1293 and 1292. Errors while enabling
    ''' the menus are ignored.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        iDeleteRow = eventInfo.Row
        Dim objform As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            SboApplication.Menus.Item("1293").Enabled = True
            SboApplication.Menus.Item("1292").Enabled = True
        Catch ex As Exception
        End Try

        If eventInfo.ItemUID = "38" And eventInfo.BeforeAction = True Then
        End If
    End Sub
End Class
End Namespace
