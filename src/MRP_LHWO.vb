' Lists production orders from OWOR, joined to OITM for name and spec, whose U_NYZQ is empty, in a
' grid with a checkbox column. It writes the value typed on each ticked row back to OWOR.U_NYZQ.
' Clicking Find runs Find_data_, and clicking Lock runs Lock, which updates ticked rows one
' statement at a time. Lock then calls Find_data_ again, so updated orders drop out of the list.
Imports PublicClass

Namespace MMS
Public Class MRP_LHWO
    Inherits BaseForm

    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        '窗体选择
        Dim sSql As String = ""
        Dim oDataRows As System.Data.DataRow()
        Dim oGrid As SAPbouiCOM.Grid

        ' Returns only orders whose U_NYZQ is null or blank, newest DocEntry first. The empty 选择
        ' column becomes the checkbox.
        sSql = "		select '' 选择, t1.DocEntry 生产订单,t1.ItemCode 代码,t2.ItemName 名称,t2.U_ItemGG 规格,U_NYZQ 捺印周期
                         from OWOR t1 left join OITM t2 on t1.ItemCode = t2.ItemCode 
                         where Isnull(U_NYZQ,'') = ''
                         order by t1.DocEntry desc
"
        ' The query runs twice. Get_DataRow runs it only to learn whether any rows exist, and
        ' ExecuteQuery loads it into the DataTable behind the grid.
        oDataRows = PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
        If oDataRows.Length > 0 Then
            oForm.Freeze(True)

            oGrid = oForm.Items.Item("Grid").Specific
            oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

            oGrid.Columns.Item(0).Editable = True '保证第一列可点选(CheckBox)'
            oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox '=1
            oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
            oGrid.Columns.Item("代码").LinkedObjectType = "4" '代码定义为可点击项'

            ' Locks columns 1 to Count-2 and leaves the last column, 捺印周期, editable for typing.
            ' With the six columns of this query, that locks columns 1 through 4.
            For jj As Integer = 1 To oGrid.Columns.Count - 2
                oGrid.Columns.Item(jj).Editable = False
            Next
            oForm.Freeze(False)
        Else
            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            ' With no rows, the grid is rebound and cleared so results from an earlier search do
            ' not stay on screen.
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
            ' Only rows whose checkbox value is Y are written. Single quotes in the value and the
            ' order number are doubled so they stay inside the SQL string literals.
            If Trim(oGrid.DataTable.GetValue("选择", jj)) = "Y" Then
                s = "update OWOR set U_NYZQ='" & Replace(Trim(oGrid.DataTable.GetValue("捺印周期", jj)), "'", "''") & "'
                        where DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("生产订单", jj)), "'", "''") & "' "
                ' Get_DataRow is used here only to execute the UPDATE, and its result is ignored.
                PublicFun.Get_DataRow(s, GlobalObject.Connection, "")
            End If
        Next
        ' This message is shown even when no row was ticked.
        GlobalObject.SboApplication.MessageBox("更新完毕!", 1, "Ok", "", "")
        Call Find_data_(oForm)
    End Sub
#Region "组件开始运行"
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only clicks on Find or Lock, after the action, do anything. An exception,
                    ' including a failed update, is shown in full in the status bar.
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

        ' Unlike MRP_BOMR, nothing is prefilled here. Users who are not superusers and whose
        ' MRP_LHWO right is not F get OK mode with view-only modes plus flag 4.
        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            '权限：菜单中的非管理页菜单都可添加数据'
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicFun.Get_FormRight("MRP_LHWO", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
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
