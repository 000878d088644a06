' Works as a picker for production orders in OWOR and fills the matrix of the form that opened it.
' Clicking DataLoad lists orders with status R in the grid, narrowed by order number, CardCode and
' posting and due date ranges. Clicking Select reads the chosen orders again by DocEntry, writes
' them into the @SJ_MMSMEIS1 data source behind Mat1 on the opening form, and closes the picker.
' GlobalObject.Module_FormModuleHas maps this form's UID to the opening form's UID, and the close
' handler removes that entry together with the matching Form_ModuleHas entry. Both click paths
' rely on grid columns named by the Chinese aliases in the query.
Namespace MMS
Public Class MPS_MEIS1
    Inherits BaseForm

    ''' <summary>
    ''' Acts on clicks after SAP has processed them, and on the before-close event. Any exception
    ''' that leaves the branches is shown on the status bar as an error.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sWhereOr As String = ""
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oSelectRows As SAPbouiCOM.SelectedRows
                        Dim oDataRow() As System.Data.DataRow
                        Dim strSearch As String
                        Dim strProSearchlj As String = ""
                        Dim strSearchlj As String = "("
                        Dim strSearchItem As String = ""
                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelectRows = oGrid.Rows.SelectedRows
                        If oSelectRows.Count > 0 Then
                            For iLop = 0 To oSelectRows.Count - 1
                                ' Adds each selected row's internal number to a quoted IN list, in
                                ' selection order. GetDataTableRowIndex maps the grid row to its
                                ' DataTable row, so sorting the grid does not pick the wrong
                                ' order.
                                strSearchlj = strSearchlj & "'" & Trim(oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(oSelectRows.Item(iLop, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "',"
                            Next
                            ' Ends the list with an empty literal that takes up the trailing
                            ' comma, so selecting DocEntry 12 and 15 gives ('12','15',''). The
                            ' empty value matches no order.
                            strSearchlj = strSearchlj & "'')"
                            ' Uses the same aliases as the DataLoad query. DocEntry is cast to
                            ' text because the IN list holds quoted strings.
                            strSearch = "SELECT  ISNULL(T1.DocNum,'')" & vbTab & " 生产订单, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.DocEntry,'')  内部编号, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.ItemCode,'')  产品代码, " & vbLf &
                                vbTab & vbTab & "ISNULL(T2.ItemName,'')  产品描述, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.PlannedQty,0) 计划数量,  " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.PostDate,'')  过账日期 , " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.DueDate,getdate())   到期日, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.CmpltQty,0)   完成数量,  " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.Comments,'')  备注  " & vbLf &
                                "FROM OWOR T1  LEFT JOIN OITM T2 ON T1.ItemCode = T2.ItemCode  " & vbLf &
                                " WHERE cast(t1.DocEntry as nvarchar(30)) " & vbLf &
                                " in  " & vbLf & strSearchlj
                            oDataRow = PublicClass.PublicFun.Get_DataRow(strSearch, GlobalObject.Connection, "")
                            Dim oMForm As SAPbouiCOM.Form
                            Dim oMatrix As SAPbouiCOM.Matrix
                            ' Module_FormModuleHas gives the UID of the form that opened this
                            ' picker, which owns Mat1 and the data source being filled.
                            oMForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                            oMatrix = oMForm.Items.Item("Mat1").Specific
                            Dim ods As SAPbouiCOM.DBDataSource = oMForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                            ' Clears existing lines first, so Select replaces the matrix contents
                            ' instead of adding to them.
                            ods.Clear()
                            oMForm.Freeze(True)
                            Try
                                If oDataRow.Length > 0 Then
                                    For iDataRow = 0 To oDataRow.Length - 1
                                        ' OrElse binds looser than AndAlso, so a record is added
                                        ' when the source is empty or its last record already has
                                        ' an order number. A trailing blank record is reused
                                        ' rather than followed by another.
                                        If ods.Size = 0 OrElse ods.Size > 0 AndAlso Trim(ods.GetValue("U_ProDoc", ods.Size - 1)) <> "" Then
                                            ods.InsertRecord((ods.Size))
                                        End If
                                        ' Writes to the last record, which is either the one just
                                        ' inserted or the blank one being reused.
                                        ods.SetValue("U_ProDoc", ods.Size - 1, oDataRow(iDataRow).Item("生产订单"))
                                        ods.SetValue("U_ItemCode", ods.Size - 1, oDataRow(iDataRow).Item("产品代码"))
                                        ods.SetValue("U_ItemName", ods.Size - 1, oDataRow(iDataRow).Item("产品描述"))
                                        ods.SetValue("U_PlanQty", ods.Size - 1, oDataRow(iDataRow).Item("计划数量"))
                                        ods.SetValue("U_HFeeQty", ods.Size - 1, oDataRow(iDataRow).Item("完成数量"))
                                    Next
                                End If
                            Catch ex As Exception
                            Finally
                                ' Runs even when filling fails, because the Catch above is empty.
                                ' The picker closes and the matrix shows whatever records were
                                ' written before the failure.
                                oForm.Close()
                                oMatrix.LoadFromDataSource()
                                oMForm.Freeze(False)
                            End Try
                        Else
                            ' With no selection the picker stays open and only a short message is
                            ' shown.
                            If oSelectRows.Count = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim strSearch As String = ""
                        Dim strSearchfir As String = ""
                        Dim strSearchspc As String = ""
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oDataRow() As System.Data.DataRow
                        Dim oMForm As SAPbouiCOM.Form
                        ' The order number comes straight from the edit text, while the other
                        ' filters come from user data sources.
                        Dim sProDoc As String = Trim(oForm.Items.Item("ProDoc").Specific.string)
                        Dim strCardCode As String = Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value)
                        Dim strPostDateF As String = Trim(oForm.DataSources.UserDataSources.Item("PostDateF").Value)
                        Dim strPostDateT As String = Trim(oForm.DataSources.UserDataSources.Item("PostDateT").Value)
                        Dim strDueDateF As String = Trim(oForm.DataSources.UserDataSources.Item("DueDateF").Value)
                        Dim strDueDateT As String = Trim(oForm.DataSources.UserDataSources.Item("DueDateT").Value)
                        oMForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                        Try
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Clearing first stops an earlier search's results from staying in the
                            ' grid when the new search finds nothing.
                            oGrid.DataTable.Clear()
                            If Trim(sProDoc) <> "" Then
                                ' Doubling single quotes keeps a value such as A'B inside one SQL
                                ' literal.
                                strSearch = " and T1.DocNum = '" & Replace(sProDoc, "'", "''") & "' "
                            End If
                            If Trim(strCardCode) <> "" Then
                                strSearchfir = " and T1.CardCode = '" & Replace(strCardCode, "'", "''") & "' "
                            End If
                            ' Both date bounds are inclusive, so an order dated exactly on a From or
                            ' To date is listed. CDate throws on text it cannot parse, and the
                            ' inner Catch then shows the error and leaves the grid empty.
                            If Trim(strPostDateF) <> "" And Trim(strPostDateT) <> "" Then
                                strSearchfir = strSearchfir & " and T1.PostDate >= '" & CDate(strPostDateF) & "' and T1.PostDate <= '" & CDate(strPostDateT) & "' "
                            ElseIf Trim(strPostDateF) <> "" And Trim(strPostDateT) = "" Then
                                strSearchfir = strSearchfir & " and T1.PostDate >= '" & CDate(strPostDateF) & "' "
                            ElseIf Trim(strPostDateF) = "" And Trim(strPostDateT) <> "" Then
                                strSearchfir = strSearchfir & "  and T1.PostDate <= '" & CDate(strPostDateT) & "' "
                            End If
                            If Trim(strDueDateF) <> "" And Trim(strDueDateT) <> "" Then
                                strSearchspc = " and T1.DueDate >= '" & CDate(strDueDateF) & "' and T1.DueDate <= '" & CDate(strDueDateT) & "' "
                            ElseIf Trim(strDueDateF) <> "" And Trim(strDueDateT) = "" Then
                                strSearchspc = " and T1.DueDate >= '" & CDate(strDueDateF) & "' "
                            ElseIf Trim(strDueDateF) = "" And Trim(strDueDateT) <> "" Then
                                strSearchspc = "  and T1.DueDate <= '" & CDate(strDueDateT) & "' "
                            End If
                            ' The right side is built before the assignment, so the order number
                            ' condition held in strSearch is embedded in the full query that then
                            ' replaces it.
                            strSearch = "SELECT  ISNULL(T1.DocNum,'')" & vbTab & " 生产订单, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.DocEntry,'')  内部编号, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.ItemCode,'')  产品代码, " & vbLf &
                                vbTab & vbTab & "ISNULL(T2.ItemName,'')  产品描述, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.PlannedQty,0) 计划数量,  " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.PostDate,'')  过账日期 , " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.DueDate,getdate())   到期日, " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.CmpltQty,0)   完成数量,  " & vbLf &
                                vbTab & vbTab & "ISNULL(T1.Comments,'')  备注  " & vbLf &
                                "FROM OWOR T1  LEFT JOIN OITM T2 ON T1.ItemCode = T2.ItemCode  " & vbLf &
                                "WHERE Status = 'R' " & strSearch & vbLf & strSearchfir & vbLf & strSearchspc
                            ' This first run only tests whether any row matches. The grid is
                            ' filled by running the same text again through the form's DataTable.
                            oDataRow = PublicClass.PublicFun.Get_DataRow(strSearch, GlobalObject.Connection, "")
                            If oDataRow.Length > 0 Then
                                oForm.DataSources.DataTables.Item("DataTable")
                                ' Column settings come after the query because the grid's columns
                                ' are named by its aliases.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery((strSearch))
                                ' A width of 0 hides the order number column while its values stay
                                ' in the DataTable.
                                oGrid.Columns.Item("生产订单").Width = 0
                                ' Setting LinkedObjectType gives the internal number and product
                                ' code columns link arrows to object types 202 and 4.
                                CObj(oGrid.Columns.Item("内部编号")).LinkedObjectType = "202"
                                CObj(oGrid.Columns.Item("产品代码")).LinkedObjectType = "4"
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            ' Catches unparsable dates and query errors. Finally unfreezes the
                            ' form in either case.
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close completes. The Module_FormModuleHas lookup
                    ' must come before that key is removed, because it supplies the key removed
                    ' from Form_ModuleHas. Forms with no mapping are left alone.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
