' Lists sales order lines from ORDR joined to RDR1 where the order has no U_PMCDate. The user
' ticks rows and types a PMC date, and the date is written back to ORDR.U_PMCDate. Find fills the
' grid through Find_data_, and Lock updates each ticked row and then runs Find_data_ again, so
' confirmed orders disappear. Because the update key is the order's DocEntry, each ticked line
' rewrites its whole order, and the last ticked line of an order decides the stored date.
Imports PublicClass

Namespace MMS
Public Class MRP_REWP
    Inherits BaseForm

    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        '窗体选择
        Dim sSql As String = ""
        Dim oDataRows As System.Data.DataRow()
        Dim oGrid As SAPbouiCOM.Grid

        ' The join gives one row per order line, so an order with three lines appears three times.
        ' Rows are in ascending DocEntry, which keeps the lines of one order together.
        Dim sSql_1 As String = "	select '' 选择, t1.DocEntry  订单编号,  U_PMCDate PMC交期, t2.ItemCode 物料代码,t2.Dscription 物料描述, t2.Quantity 数量
   from ORDR t1 left join RDR1 t2 on t1.DocEntry = t2.DocEntry 
   where Isnull(U_PMCDate,'') = '' order by t1.DocEntry 
"

        ' Get_DataRow only checks whether any rows exist. ExecuteQuery then loads the same query
        ' into the grid's DataTable.
        oDataRows = PublicFun.Get_DataRow(sSql_1, GlobalObject.Connection, "")
        If oDataRows.Length > 0 Then
            oForm.Freeze(True)

            oGrid = oForm.Items.Item("Grid").Specific
            oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql_1)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

            ' Only the order number, item code, description and quantity are locked. 选择 and PMC交期
            ' stay editable so the user can tick a row and type a date.
            oGrid.Columns.Item(0).Editable = True '保证第一列可点选(CheckBox)'
            oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox '=1
            oGrid.Columns.Item("订单编号").LinkedObjectType = "17"
            oGrid.Columns.Item("物料代码").LinkedObjectType = "4" '代码定义为可点击项'
            oGrid.Columns.Item("订单编号").Editable = False
            oGrid.Columns.Item("物料代码").Editable = False
            oGrid.Columns.Item("物料描述").Editable = False
            oGrid.Columns.Item("数量").Editable = False

            oForm.Freeze(False)
        Else
            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            ' With no rows, the grid is rebound and cleared so an earlier result does not remain.
            oGrid = oForm.Items.Item("Grid").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.DataTable.Clear()
        End If
    End Sub

    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)
        Dim oGrid As SAPbouiCOM.Grid
        Dim s As String = ""
        oGrid = oForm.Items.Item("Grid").Specific
        For jj As Integer = 0 To oGrid.Rows.Count - 1
            ' Ticked rows are written in grid order. If rows 0 and 1 both belong to order 100 and
            ' are ticked with dates A and B, order 100 ends with B. Single quotes are doubled to
            ' keep values inside the SQL literals.
            If Trim(oGrid.DataTable.GetValue("选择", jj)) = "Y" Then
                s = " update ORDR set U_PMCDate = '" & Replace(Trim(oGrid.DataTable.GetValue("PMC交期", jj)), "'", "''") & "' where DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("订单编号", jj)), "'", "''") & "' "
                PublicFun.Get_DataRow(s, GlobalObject.Connection, "")
            End If
        Next
        ' Shown after the loop whether or not any row was updated. The re-query then removes
        ' orders that now have a date.
        GlobalObject.SboApplication.MessageBox("交期确认完毕!", 1, "Ok", "", "")
        Call Find_data_(oForm)
    End Sub
#Region "组件开始运行"
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only clicks on Find or Lock, after the action, are handled. Any exception,
                    ' including a failed update, is shown in the status bar.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Call Find_data_(oForm)
                        ElseIf pVal.ItemUID = "Lock" Then
                            Call Lock(oForm)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

#End Region

#Region "创建窗体"
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim sXmlStr As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            '权限：菜单中的非管理页菜单都可添加数据'
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                ' Rights for this form are looked up under the key MRP_WORE. Users who are not
                ' superusers and lack right F get OK mode with view-only modes plus flag 4.
                If PublicFun.Get_FormRight("MRP_WORE", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            oForm.Visible = True
        End If
    End Sub
#End Region

End Class
End Namespace
