Imports System.Data
Imports SAPbouiCOM
Imports PublicClass
Namespace MMS
Public Class SYS_LSALE
    Inherits BaseForm

    ''' <summary>
    ''' Click handling runs only after the action, while close cleanup runs before it. Any exception
    ''' escaping a branch ends up in the status bar through the outer Catch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = Nothing
        oForm = SboApplication.Forms.Item(FormUID)

        Try
            If pVal.EventType = BoEventTypes.et_CLICK Then
                ' Builds an IN list of "DocEntry*LineId" keys from the selected grid rows, queries
                ' those lines again and writes them into the calling form's matrix.
                If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then

                    Dim odatatable As DataRow()
                    Dim owhere As String = "("
                    Dim oColumn As SAPbouiCOM.GridColumn
                    Dim oMatrix As SAPbouiCOM.Matrix


                    Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                    Dim selectionRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                    If selectionRows.Count > 0 Then
                        For i As Integer = 0 To selectionRows.Count - 1
                            owhere = owhere & "'" & oGrid.DataTable.GetValue("申请单号", oGrid.GetDataTableRowIndex(selectionRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("申请行号", oGrid.GetDataTableRowIndex(selectionRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                        Next
                        owhere = owhere & "'')"
                        Dim sql As String
                        ' Repeats the DataLoad filters (quantity still to order, U_QTY minus a
                        ' null-as-zero U_SQTY, above zero, and a blank or matching customer), then
                        ' keeps only the selected keys. Style 112 formats the date as yyyymmdd
                        ' text.
                        sql = " select U_CardCode 客户代码,U_CardName 客户名称 ,U_ItemCode 物料编号, U_ItemName 物料名称
                                        ,convert(varchar,U_PFDate,112) 申请日期
                                        ,U_QTY -Isnull(U_SQTY,0) 下单数量
                                        ,DocEntry 申请单号,LineId  申请行号
                                        from [@SJ_MMS300L] t1
                                        where U_QTY -Isnull(U_SQTY,0) > 0 and (Isnull(U_CardCode,'') = '' or U_CardCode = '" + Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") + "')
                                        And U_PFDate >= '2022.01.12' 
                                       and cast(t1.DocEntry as nvarchar(20)) +'*'+  cast(t1.LineID as nvarchar(20)) in  " & owhere


                        odatatable = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                        Dim sFormUID = Module_FormModuleHas(pVal.FormUID)  '传进来的窗体UID
                        Dim nx_order As SAPbouiCOM.Form = SboApplication.Forms.Item(sFormUID)
                        oMatrix = nx_order.Items.Item("38").Specific
                        ' Closing this form fires the close event handled below, which removes its
                        ' entry from Module_FormModuleHas. sFormUID must therefore be read before
                        ' the Close call.
                        oMatrix.Clear()
                        oForm.Close()

                        ' Freezing stops redraws while cells are filled. The matching
                        ' Freeze(False) sits after the Try, so it runs even when loading fails.
                        nx_order.Freeze(True)
                        Try
                            If odatatable.Length > 0 Then

                                For i As Integer = 0 To odatatable.Length - 1

                                    ' The matrix was just cleared and appends one row per record,
                                    ' so record i lands in matrix row i+1, because matrix rows are
                                    ' 1-based.
                                    oMatrix.AddRow(1, -1)
                                    Try

                                        ' The item code has its own empty Catch, so a failure
                                        ' there still lets the remaining columns be filled.
                                        oMatrix.Columns.Item("1").Cells.Item(i + 1).Specific.string = odatatable(i)("物料编号")
                                    Catch ex As Exception

                                    End Try
                                    oMatrix.Columns.Item("11").Cells.Item(i + 1).Specific.string = CDbl(odatatable(i)("下单数量"))
                                    oMatrix.Columns.Item("25").Cells.Item(i + 1).Specific.string = odatatable(i)("申请日期")
                                    ' The base fields link each row back to its source line:
                                    ' U_BaseEntry and U_BaseNum both hold DocEntry, U_BaseLine
                                    ' holds LineId, and U_BaseType is fixed to "SJ_300".
                                    oMatrix.Columns.Item("U_IsMRP").Cells.Item(i + 1).Specific.Select("A", BoSearchKey.psk_ByValue)
                                    oMatrix.Columns.Item("U_BaseEntry").Cells.Item(i + 1).Specific.string = odatatable(i)("申请单号")
                                    oMatrix.Columns.Item("U_BaseLine").Cells.Item(i + 1).Specific.string = odatatable(i)("申请行号")
                                    oMatrix.Columns.Item("U_BaseNum").Cells.Item(i + 1).Specific.string = odatatable(i)("申请单号")
                                    oMatrix.Columns.Item("U_BaseType").Cells.Item(i + 1).Specific.string() = "SJ_300"

                                Next

                                SboApplication.SetStatusBarMessage("数据加载成功!", BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            ' Removes any rows already added, so a failure leaves the matrix empty
                            ' rather than half filled.
                            oMatrix.Clear()
                            SboApplication.SetStatusBarMessage("数据加载失败，请重新加载! 原因 - " & ex.Message & "", BoMessageTime.bmt_Short, True)
                        End Try
                        nx_order.Freeze(False)
                    ElseIf selectionRows.Count = 0 Then
                        SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                        Exit Sub
                    End If
                ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                    Dim odatatable As DataRow()
                    Dim oColumn As SAPbouiCOM.GridColumn
                    Dim oGrid As SAPbouiCOM.Grid
                    Dim sql = ""
                    Dim owhere = ""

                    ' An optional document filter; a blank BaseEntry lists lines from every
                    ' request document.
                    If Trim(oForm.Items.Item("BaseEntry").Specific.String) <> "" Then
                        owhere = " and DocEntry = '" & Replace(Trim(oForm.Items.Item("BaseEntry").Specific.String), "'", "''") & "'"
                    End If

                    sql = " select U_CardCode 客户代码,U_CardName 客户名称 ,U_ItemCode 物料编号, U_ItemName 物料名称,U_PFDate 申请日期 
                                ,U_QTY -Isnull(U_SQTY,0) 下单数量
                                ,DocEntry 申请单号,LineId  申请行号
                                from [@SJ_MMS300L] 
                                where U_QTY -Isnull(U_SQTY,0) > 0 and (Isnull(U_CardCode,'') = '' or U_CardCode = '" + Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") + "')
                                And U_PFDate >= '2022.01.12'" & owhere

                    ' The query runs twice: Get_DataRow only decides whether rows exist, and
                    ' ExecuteQuery fills the grid's data table.
                    odatatable = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                    If odatatable.Length > 0 Then
                        oForm.Freeze(True)
                        oGrid = oForm.Items.Item("Grid").Specific
                        oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable") '绑定数据源

                        PublicFun.Set_GirdLinkedButtom(oGrid, GlobalObject.Connection)
                        ' In SAP Business One, object type "4" is an item and "2" is a business
                        ' partner, so these columns open the matching master record.
                        CType(oGrid.Columns.Item("物料编号"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "4"

                        CType(oGrid.Columns.Item("客户代码"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2" 'set linkedobj

                        PublicFun.Set_GirdLinkedButtom(oGrid, GlobalObject.Connection)


                        ' Every column is read-only, so the grid serves only for picking rows.
                        For h As Integer = 0 To oGrid.Columns.Count - 1
                            oGrid.Columns.Item(h).Editable = False
                        Next
                        oForm.Freeze(False)
                    Else
                        PublicClass.PublicFun.Set_StatusBarMessage(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "当前无可加载数据!", "", BoMessageTime.bmt_Short, False)


                        ' Rebinding and clearing the table removes results left over from an
                        ' earlier load.
                        oGrid = oForm.Items.Item("Grid").Specific
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oGrid.DataTable.Clear()
                    End If

                End If


            ElseIf pVal.EventType = BoEventTypes.et_FORM_CLOSE Then
                If pVal.BeforeAction = True Then
                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        ' Form_ModuleHas is keyed by the parent UID stored for this form, so that
                        ' entry must be removed before this form's own key is dropped.
                        GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString())
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString(), BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing, so menu events for this form get no handling here.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
