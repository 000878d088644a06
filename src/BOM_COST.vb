' Lists BOM overhead rows from the SBO_BOM_Cost stored procedure in a grid and writes the checked
' rows back into their product trees. Find_data_ fills the form's DataTable and sets which columns
' are editable. Lock replaces the cost-code line of each checked bill of materials and then calls
' Find_data_ again, so the grid shows the saved state. ItemEvent sends clicks on Find and Lock to
' these methods, and MenuEvent_FormCreate builds the form and applies the user's rights.
Imports SAPbouiCOM

Namespace MMS
Public Class BOM_COST
    Inherits BaseForm

#Region "FindData"
    ''' <summary>
    ''' Runs the query twice: Get_DataRow only tests for rows, and the form DataTable gets the rows
    ''' the grid shows. With no rows, the grid is cleared so that earlier results do not stay on
    ''' screen.
    ''' </summary>
    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        Dim strSQL As String = ""
        Dim drResult() As DataRow
        Dim oGrid As SAPbouiCOM.Grid

        strSQL = " exec [SBO_BOM_Cost] " & vbLf

        drResult = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

        If drResult.Length > 0 Then
            oForm.Freeze(True)
            oGrid = oForm.Items.Item("Grid").Specific
            oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

            ' Only the first column stays editable, and 选择 becomes a check box, so ticking rows is
            ' the user's only input. Lock treats "Y" as checked.
            oGrid.Columns.Item(0).Editable = True
            oGrid.Columns.Item("选择").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("物料清单").LinkedObjectType = "4"
            oGrid.Columns.Item("费用代码").LinkedObjectType = "4"
            oGrid.Columns.Item("制造费用").Editable = False
            oGrid.Columns.Item("状态").Editable = False
            oGrid.Columns.Item("物料清单").Editable = False
            oGrid.Columns.Item("费用代码").Editable = False

            oForm.Freeze(False)
        Else

            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
            oGrid = oForm.Items.Item("Grid").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.DataTable.Clear()
        End If

    End Sub
#End Region
#Region "Lock"
    ''' <summary>
    ''' Each checked row is handled on its own, so a failed Update shows its error and the loop goes
    ''' on to the next row.
    ''' </summary>
    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)
        Dim strSQL As String = ""
        Dim oGrid As SAPbouiCOM.Grid
        oGrid = oForm.Items.Item("Grid").Specific
        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

        For i As Integer = 0 To oGrid.Rows.Count - 1
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                Dim oProducttrees As SAPbobsCOM.ProductTrees
                oProducttrees = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductTrees)
                ' The ITT1 query only supplies the count of component lines. The scan deletes at
                ' most the first line whose ItemCode equals 费用代码. For example, with lines A, B, C
                ' and cost code B, index 1 is removed and the scan stops.
                If oProducttrees.GetByKey(Trim(oGrid.DataTable.GetValue("物料清单", i))) Then
                    GlobalObject.SboApplication.SetStatusBarMessage("正在更新： " & Trim(oGrid.DataTable.GetValue("物料清单", i)), BoMessageTime.bmt_Short, False)

                    ' Doubling single quotes keeps the BOM code inside the SQL literal.
                    strSQL = "Select Code  From  ITT1 where Father = '" & Replace(Trim(oGrid.DataTable.GetValue("物料清单", i)), "'", "''") & "'  "
                    GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        For j As Integer = 0 To GlobalObject.RecordSet.Length - 1
                            oProducttrees.Items.SetCurrentLine(j)
                            If oProducttrees.Items.ItemCode = Trim(oGrid.DataTable.GetValue("费用代码", i)) Then
                                oProducttrees.Items.Delete()
                                Exit For
                            End If
                        Next
                    End If

                End If
                ' The line is appended after any deletion, so an existing cost-code line is
                ' replaced rather than duplicated. The 制造费用 value becomes its quantity.
                oProducttrees.Items.Add()
                oProducttrees.Items.ItemCode = Trim(oGrid.DataTable.GetValue("费用代码", i))
                oProducttrees.Items.Quantity = oGrid.DataTable.GetValue("制造费用", i)

                Dim ll_RetCode As Integer
                Dim ls_ErrMsg As String

                ''将行写出来了
                If oProducttrees.Update = 0 Then

                Else
                    ' GetLastError fills the code and message variables by reference.
                    GlobalObject.SboCompany.GetLastError(ll_RetCode, ls_ErrMsg)
                    GlobalObject.SboApplication.MessageBox(ls_ErrMsg, 1, "Ok", "", "")
                End If
            End If

        Next
        ' This message appears once after all rows, whatever each Update returned.
        GlobalObject.SboApplication.MessageBox("制造费用更新完毕!", 1, "Ok", "", "")
        Call Find_data_(oForm)

    End Sub

#End Region

#Region ", Item Event"
    ''' <summary>
    ''' Handles only the after-action phase of clicks. Exceptions from either method go to the
    ''' status bar instead of leaving the event.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        'Implementation for ItemEvent here
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        Select Case pVal.ItemUID
                            Case "Find"
                                Call Find_data_(oForm)
                            Case "Lock"
                                Call Lock(oForm)
                        End Select
                    Else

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
    ''' Runs only in the before-action phase and loads the form from the embedded resource named by
    ''' docFormXml. Superusers keep the default modes. Other users get every mode when their
    ''' BOM_COST right is "F"; otherwise the form opens in OK mode with view mode plus 4.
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
                If PublicClass.PublicFun.Get_FormRight("BOM_COST", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    '无权限
                    oForm.SupportedModes = (BoAutoFormMode.afm_All)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = (BoAutoFormMode.afm_View)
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
