' Lets the user pick open lines from the [@SJ_PROR]/[@SJ_PROR1] tables and copy them into matrix
' "13" of a parent form. The "DataLoad" click fills the grid with lines of U_DocType 'B' documents
' whose remaining quantity (U_Quantity minus U_NCmpltQty) is above zero, filtered by the form's
' fields. The "Select" click reads the selected grid rows, queries those lines again, writes them
' into the parent's matrix and closes this form. The parent form's UID is found through
' Module_FormModuleHas, keyed by this form's UID. The close handler removes that entry and the
' matching Form_ModuleHas entry, so every lookup of the parent has to run before the close.
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Namespace MMS
Public Class SYS_TOIGN1
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim strSql As String = ""
        Dim objform, oParentForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim Grid0 As SAPbouiCOM.Grid
        objform = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        '生产退料选择
                        Dim CodeHas As New Hashtable
                        Dim ToCodeHas As New Hashtable
                        Dim strKeyList As String = "("
                        Grid0 = objform.Items.Item("Grid").Specific
                        Dim GridSe0 As SAPbouiCOM.SelectedRows = Grid0.Rows.SelectedRows
                        If GridSe0.Count > 0 Then
                            For i As Integer = 0 To GridSe0.Count - 1
                                ' GetDataTableRowIndex maps the visible, possibly sorted grid row
                                ' to its data-table row, so the key matches the row the user
                                ' chose.
                                strKeyList = strKeyList & "'" & Grid0.DataTable.GetValue("生产退料申请单号", Grid0.GetDataTableRowIndex(GridSe0.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & Grid0.DataTable.GetValue("行号", Grid0.GetDataTableRowIndex(GridSe0.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            ' The empty entry absorbs the trailing comma. No real key can equal
                            ' it, because every key contains '*'.
                            strKeyList = strKeyList & "'')"
                            Dim strLinesSql As String
                            strLinesSql = "select	t1.U_ItemCode 物料编号, 
		                                t1.U_ItemName 物料描述, 
		                                isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) as 数量 , 
		                                isnull(t1.U_WhsCode,'') as 仓库 , 
		                                isnull(t1.U_AcctCode,'')  科目代码, 
		                                t1.DocEntry 生产退料申请单号, 
		                                t0.U_DocDate 退料申请日期,
		                                t1.LineId 行号
                                from [@SJ_PROR1] t1   
                                   inner join [@SJ_PROR] t0 on t0.docentry = t1.docentry
                                where t0.U_DocType='B' and isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) > 0  
                                and " & "" & " cast(t0.DocEntry as nvarchar(20))+'*'+cast(t1.LineId as nvarchar(20)) in" & strKeyList & "  order by t0.DocEntry,t1.LineId  "
                            ' Querying again, rather than copying grid values, drops lines whose
                            ' remaining quantity has reached zero since the grid was loaded.
                            Dim arrRes As DataRow() = PublicClass.PublicFun.Get_DataRow(strLinesSql, Connection, "")
                            ' This lookup must come before objform.Close(), because the close
                            ' event removes this form's entry from Module_FormModuleHas.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                            oMatrix = oParentForm.Items.Item("13").Specific
                            ' Existing matrix rows are replaced, not appended to. Because each
                            ' AddRow follows the Clear, the new row is always row i+1 (matrix rows
                            ' are 1-based).
                            oMatrix.Clear()
                            objform.Close()
                            oParentForm.Freeze(True)
                            Try
                                If arrRes.Length > 0 Then

                                    For i As Integer = 0 To arrRes.Length - 1
                                        oMatrix.AddRow()
                                        ' A failure while writing the item-code cell is ignored,
                                        ' so the quantity, warehouse and account cells are still
                                        ' filled for that row.
                                        Try
                                            oMatrix.Columns.Item("1").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("物料编号")), "", arrRes(i).Item("物料编号").ToString())
                                        Catch ex As Exception

                                        End Try

                                        oMatrix.Columns.Item("9").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("数量")), "", arrRes(i).Item("数量").ToString())
                                        oMatrix.Columns.Item("15").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("仓库")), "", arrRes(i).Item("仓库").ToString())
                                        oMatrix.Columns.Item("59").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("科目代码")), "", arrRes(i).Item("科目代码").ToString())
                                        ' U_BaseNum and U_BaseEntry both receive the source
                                        ' DocEntry. U_BaseLine and the constant U_BaseType
                                        ' "SJ_PROR" complete the reference back to the source
                                        ' line.
                                        oMatrix.Columns.Item("U_BaseNum").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("生产退料申请单号")), "", arrRes(i).Item("生产退料申请单号").ToString())
                                        oMatrix.Columns.Item("U_BaseEntry").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("生产退料申请单号")), "", arrRes(i).Item("生产退料申请单号").ToString())
                                        oMatrix.Columns.Item("U_BaseLine").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(arrRes(i).Item("行号")), "", arrRes(i).Item("行号").ToString())
                                        oMatrix.Columns.Item("U_BaseType").Cells.Item(i + 1).Specific.string = "SJ_PROR"
                                    Next
                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception
                                ' On any error the partly filled matrix is cleared, so no
                                ' half-loaded rows remain. The catch does not rethrow, so the
                                ' Freeze(False) below always runs.
                                oMatrix.Clear()
                                SboApplication.SetStatusBarMessage("数据加载失败，请重新加载! 原因 - " & ex.Message & "", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End Try
                            oParentForm.Freeze(False)
                        ElseIf GridSe0.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sqlStr As String = ""
                        Dim arrRes As DataRow()
                        ' Each filter is optional: an empty field adds no condition.
                        Dim DocEntry As String = Trim(objform.Items.Item("DocEntry").Specific.string)
                        Dim InType As String = Trim(objform.Items.Item("InType").Specific.string)
                        Dim FrDate As String = Trim(objform.Items.Item("FrDate").Specific.string)
                        Dim ToDate As String = Trim(objform.Items.Item("ToDate").Specific.string)

                        oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        If InType <> "" Then
                            ' Partial match on U_InType. Single quotes are doubled so the text
                            ' stays inside the SQL literal.
                            sqlStr = sqlStr & "  and Isnull(t0.U_InType,'') like '%" & Replace(InType, "'", "''") & "%'  "
                        End If
                        If DocEntry <> "" Then
                            ' The DocEntry field is compared with DocEntry, the number the grid shows.
                            sqlStr = sqlStr & "  and t0.DocEntry = N'" & Replace(DocEntry, "'", "''") & "'  "
                        End If
                        If FrDate <> "" Then
                            ' The date text is passed as typed and compared inclusively at both
                            ' ends, so how it compares depends on how the server reads that text.
                            sqlStr = sqlStr & " and t0.U_DocDate >= N'" & Replace(FrDate, "'", "''") & "'  "
                        End If
                        If ToDate <> "" Then
                            sqlStr = sqlStr & " and t0.U_DocDate <= N'" & Replace(ToDate, "'", "''") & "'  "
                        End If
                        ' The collected conditions are appended to the fixed base query, and the
                        ' result is assigned back to sqlStr.
                        sqlStr = "select	t1.U_ItemCode 物料编号, 
		                                t1.U_ItemName 物料描述, 
		                                isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) as 数量 , 
		                                isnull(t1.U_WhsCode,'') as 仓库 , 
		                                isnull(t1.U_AcctCode,'')  科目代码, 
		                                t1.DocEntry 生产退料申请单号, 
		                                t0.U_DocDate 退料申请日期,
		                                t1.LineId 行号
                                from [@SJ_PROR1] t1   
                                   inner join [@SJ_PROR] t0 on t0.docentry = t1.docentry
                                where t0.U_DocType='B' and isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) > 0  " _
                        & sqlStr + "  order by t0.DocEntry,t1.LineId  "
                        ' This row array only decides whether any line matches. The grid itself is
                        ' filled by ExecuteQuery on the same SQL, so the query runs twice.
                        arrRes = PublicClass.PublicFun.Get_DataRow(sqlStr, Connection, "")
                        If arrRes.Length > 0 Then
                            ' Freezing prevents repainting while the columns are configured.
                            objform.Freeze(True)
                            Grid0 = objform.Items.Item("Grid").Specific
                            objform.DataSources.DataTables.Item("DataTable")
                            objform.DataSources.DataTables.Item(0).ExecuteQuery(sqlStr)
                            Grid0.DataTable = objform.DataSources.DataTables.Item("DataTable")
                            ' The columns are cast to Object so LinkedObjectType is set through
                            ' late binding, giving each column its link arrow to the record.
                            CType(Grid0.Columns.Item("仓库"), Object).LinkedObjectType = "64"
                            CType(Grid0.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                            CType(Grid0.Columns.Item("科目代码"), Object).LinkedObjectType = "1"
                            ' Every column can be sorted but not edited, so the grid is used only
                            ' to select rows.
                            For i As Integer = 0 To Grid0.Columns.Count - 1
                                Grid0.Columns.Item(i).TitleObject.Sortable = True
                                Grid0.Columns.Item(i).Editable = False
                            Next i
                            objform.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no result, the data table is cleared, so rows from an earlier
                            ' load do not stay visible or selectable.
                            Grid0 = objform.Items.Item("Grid").Specific
                            Grid0.DataTable = objform.DataSources.DataTables.Item("DataTable")
                            Grid0.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE '----------窗体关闭前----------
                    ' Cleanup happens before the close, while this form's UID is still a key in
                    ' Module_FormModuleHas. The stored value is the Form_ModuleHas key to remove.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown in full on the status bar as an error, not
            ' raised to the caller.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' No menu events are handled for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Toggles whether columns 1 and 2 of matrix row iRow can be edited. The locked state applies
    ''' fixed back and font colors to those cells, and the editable state passes -1 for the back
    ''' colors and the row font color.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        If Editable Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If
    End Sub
End Class
End Namespace
