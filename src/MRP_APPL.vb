' Shows master plan lines whose header status is 'P' in a grid, and opens the matching master plan
' document when a plan number is double-clicked. Find_data_ loads and binds the rows. ItemEvent
' routes the Find click to it, and it turns double-clicks in the 主计划单号 column into a new form
' loaded by DocNum. MenuEvent_FormCreate builds the form and applies the user's rights. Lock has
' no body, and ItemEvent does not call it.
Imports SAPbouiCOM

Namespace MMS
Public Class MRP_APPL
    Inherits BaseForm

#Region "FindData"
    ''' <summary>
    ''' Get_DataRow only checks whether the query returns rows; the form DataTable then runs the
    ''' same query again for the grid.
    ''' </summary>
    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        Dim strSQL As String = ""
        Dim drResult() As DataRow
        Dim oGrid As SAPbouiCOM.Grid

        ' The left join keeps a 'P' header that has no lines, as one row with empty line columns.
        ' A header with three lines gives three rows that repeat the same 主计划单号.
        strSQL = "select t1.DocNum 主计划单号,t2.U_ORNO 销售订单,t2.U_ItemCode 物料代码,t2.U_ItemName 物料描述,t2.U_ItemGG 物料规格," _
            & " t2.U_BOMS 版本,t2.U_QTY 计划数量,t2.U_YPQty 样品数量" & vbCrLf _
           & "                from [@SJ_MMS200H] t1 left join [@SJ_MMS200L] t2 on t1.DocEntry = t2.DocEntry " & vbCrLf _
           & "                where t1.U_Status in ('P') " & vbLf

        drResult = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

        If drResult.Length > 0 Then
            oForm.Freeze(True)
            oGrid = oForm.Items.Item("Grid").Specific

            oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.Columns.Item(0).Editable = True
            ' Link arrows of object types 17 and 4 are set on the sales order and item code
            ' columns.
            oGrid.Columns.Item("销售订单").LinkedObjectType = "17"
            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
            oForm.Freeze(False)
        Else

            ' Clearing the bound table on an empty result removes rows left from a previous
            ' search.
            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
            oGrid = oForm.Items.Item("Grid").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.DataTable.Clear()
        End If

    End Sub
#End Region
#Region "Lock"
    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)

    End Sub

#End Region

#Region ", Item Event"
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        'Implementation for ItemEvent here
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Any exception raised while searching or opening the detail form is shown in the status
        ' bar rather than leaving the event.
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        Select Case pVal.ItemUID
                            Case "Find"
                                Call Find_data_(oForm)
                        End Select
                    Else

                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Both conditions are tested on every double-click; only the plan number
                    ' column of Grid opens a document.
                    If pVal.ColUID = "主计划单号" And pVal.ItemUID = "Grid" Then
                        If pVal.BeforeAction = False Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = DirectCast(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            ' The plan number in the clicked row becomes the DocNum value of the
                            ' new form. That form's XML is the embedded resource MMS.主生产计划.xml.
                            oForm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.主生产计划.xml"), oGrid.DataTable.GetValue("主计划单号", pVal.Row), GlobalObject.FormCount, MMS_INIT.sTitleKeyName, "DocNum")
                            oForm.Visible = True
                        End If
                    End If

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region ", Menu Event"
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
#End Region

#Region "菜单事件创建表单"
    ''' <summary>
    ''' Runs only in the before-action phase. Non-superusers with MRP_APPL right "F" get every mode;
    ''' other non-superusers start in OK mode with view mode plus 4.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim Doc As System.Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Doc = New System.Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            ''增加权限判断
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                '根据UserID读取权限
                If PublicClass.PublicFun.Get_FormRight("MRP_APPL", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    '完全权限
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    '只有增加和更新
                    oForm.SupportedModes = (oForm.SupportedModes + 4)

                End If
            End If
            oForm.Visible = True

        End If
    End Sub

#End Region
End Class
End Namespace
