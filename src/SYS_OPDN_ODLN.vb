' A picker form that lists open documents and copies their unfinished lines into a matrix on the
' form that opened it. Clicking DataLoad queries ODLN headers joined to DLN1 lines and shows them
' in the grid. The query keeps a header only if at least one line still has Quantity above
' u_IstrQty, and it filters by branch, card code and due-date range. Clicking Select takes the
' grid's selected rows, loads their open lines into matrix "38" of the parent form and then closes
' this form. Closing the form removes its entries from the two shared GlobalObject dictionaries.
Namespace MMS
''' <summary>
''' All behaviour lives in ItemEvent; MenuEvent is overridden but empty.
''' </summary>
Public Class SYS_OPDN_ODLN
    Inherits BaseForm

    ''' <summary>
    ''' Only after-action clicks on DataLoad and Select, and the before-action form close, do any
    ''' work; every other event passes through.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim rset As DataRow()
        Dim sSQL As String = ""
        Dim FDate As String = ""
        Dim TDate As String = ""
        Dim FDocDate As String = ""
        Dim TDocDate As String = ""
        ' Both the form and its "Grid" item are looked up on every event, so the grid must exist
        ' even for events this method ignores.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        oGrid = oForm.Items.Item("Grid").Specific
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "DataLoad" AndAlso pVal.BeforeAction = False Then
                    FDocDate = Trim(oForm.Items.Item("FDocDate").Specific.String)
                    TDocDate = Trim(oForm.Items.Item("TDocDate").Specific.String)

                    ' Empty bounds become wide sentinels so that CDate below can parse them and
                    ' the range excludes nothing; an empty TDocDate becomes 9999-01-01.
                    If FDocDate = "" Then FDocDate = "1900-01-01"

                    If TDocDate = "" Then TDocDate = "9999-01-01"

                    ' DISTINCT is needed because the line join returns one row per open line; a
                    ' document with three open lines still shows once. Typed values have their
                    ' quotes doubled before they are placed in the SQL.
                    sSQL = "select distinct t0.DocEntry as [单据编号], " &
vbLf & "	t0.CardCode as [客户代码], " &
vbLf & "	t0.CardName as [客户名称], " &
vbLf & "	t0.Comments as [备注], " &
vbLf & "	t0.DocDueDate [交货日期] " &
vbLf & "from ODLN t0 inner join DLN1 t1 on t0.DocEntry = t1.DocEntry " &
vbLf & "where t0.CANCELED <> 'Y' and isnull(t1.Quantity,0) > isnull(t1.u_IstrQty,0) " &
vbLf & "	and CardCode in (select  DflCust from OBPL where BPLId = '" & Trim(oForm.Items.Item("BPLId").Specific.String).Replace("'", "''") & "' ) " &
vbLf & "	and BPLId in (select BPLId from OBPL where DflVendor = '" & Trim(oForm.Items.Item("CardCode").Specific.String).Replace("'", "''") & "' ) " &
vbLf & "	and t0.DocDueDate >=  '" & CDate(FDocDate).ToString("yyyy-MM-dd") & "'" &
vbLf & "	and  t0.DocDueDate <=  '" & CDate(TDocDate).ToString("yyyy-MM-dd") & "'"

                    ' The query runs twice: here only to test for rows, then again through the
                    ' form data table to fill the grid.
                    rset = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                    If rset.Length > 0 Then
                        Try
                            oForm.Freeze(True)
                            ' The grid is bound before the query fills the table, so the grid's
                            ' column names are the SQL aliases, which the lookups of 单据编号 later
                            ' rely on.
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                            Try
                                ' Failures while adding the link or hiding the column are
                                ' swallowed so that the loaded rows stay shown.
                                CObj(oGrid.Columns.Item("单据编号")).LinkedObjectType = "15"
                                oGrid.Columns.Item("客户代码").Visible = "2"
                            Catch ex As Exception

                            End Try

                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    Else
                        ' With no result, the old rows are cleared so that stale documents cannot
                        ' be selected.
                        GlobalObject.SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oGrid.DataTable.Clear()
                        BubbleEvent = False
                    End If

                ElseIf pVal.ItemUID = "Select" AndAlso pVal.BeforeAction = False Then
                    Dim oSelectedRows As SAPbouiCOM.SelectedRows
                    Dim sLinesSQL As String
                    Dim Row_value As String = ""
                    Dim Title_Form As SAPbouiCOM.Form
                    Dim Matrix_1 As SAPbouiCOM.Matrix


                    Dim hasErr As New Hashtable
                    Dim hasWarning As New Hashtable
                    Dim hasNotice As New Hashtable
                    Dim str_Insql As String = "("


                    ' The parent form is found through Module_FormModuleHas, keyed by this
                    ' picker's UID; its matrix "38" receives the lines.
                    Title_Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                    Matrix_1 = Title_Form.Items.Item("38").Specific


                    oGrid = oForm.Items.Item("Grid").Specific
                    oSelectedRows = oGrid.Rows.SelectedRows

                    If oSelectedRows.Count > 0 Then

                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        For intRow As Integer = 0 To oSelectedRows.Count - 1

                            ' Builds an IN list in selection order; for selected documents 101 and
                            ' 205 the result is ('101','205',''). The final '' closes the trailing
                            ' comma.
                            str_Insql &= "'" & oGrid.DataTable.GetValue("单据编号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(intRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                        Next
                        str_Insql &= "'')"
                        ' Each open line yields its remaining quantity; with Quantity 10 and
                        ' u_IstrQty 4 the value is 6.
                        sLinesSQL = "select t0.DocEntry as [源分支基本单号], " &
vbLf & "	t1.LineNum as [源分支基本行], " &
vbLf & "	t0.BPLId as [源分支编号], " &
vbLf & "	'15' as [源分支基本类型], " &
vbLf & "	t1.ItemCode as [物料编码], " &
vbLf & "	isnull(t1.Quantity,0) - isnull(t1.u_IstrQty,0) as [数量], " &
vbLf & "	t1.Price as [不含税单价], " &
vbLf & "	t1.PriceAfVAT as [含税单价] " &
vbLf & "from ODLN t0 inner join DLN1 t1 on t0.DocEntry = t1.DocEntry " &
vbLf & "where t0.CANCELED <> 'Y' and isnull(t1.Quantity,0) > isnull(t1.u_IstrQty,0) " &
vbLf & "	and t0.DocEntry in " & str_Insql & " "

                        Try

                            rset = PublicClass.PublicFun.Get_DataRow(sLinesSQL, GlobalObject.Connection, "")
                            If rset.Length > 0 Then
                                ' The matrix is reset to a single row before filling, and cells
                                ' are then addressed by 1-based row numbers.
                                Matrix_1.Clear()
                                Matrix_1.AddRow()
                                For i As Integer = 0 To rset.Length - 1
                                    ' The status bar shows progress as current/total for each line
                                    ' written.
                                    GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据[" & (i + 1).ToString & "/" & rset.Length.ToString & "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Matrix_1.Columns.Item("1").Cells.Item(i + 1).Specific.String = rset(i).Item("物料编码")
                                    Matrix_1.Columns.Item("11").Cells.Item(i + 1).Specific.String = rset(i).Item("数量")
                                    Matrix_1.Columns.Item("20").Cells.Item(i + 1).Specific.String = rset(i).Item("含税单价")
                                    ' The U_FBPL columns store the source document, line, the
                                    ' fixed type '15' and the branch, so that each copied row
                                    ' points back to its origin.
                                    Matrix_1.Columns.Item("U_FBPLDoc").Cells.Item(i + 1).Specific.String = rset(i).Item("源分支基本单号")
                                    Matrix_1.Columns.Item("U_FBPLLine").Cells.Item(i + 1).Specific.String = rset(i).Item("源分支基本行")
                                    Matrix_1.Columns.Item("U_FBPLType").Cells.Item(i + 1).Specific.String = rset(i).Item("源分支基本类型")
                                    Matrix_1.Columns.Item("U_FBPLId").Cells.Item(i + 1).Specific.String = rset(i).Item("源分支编号")
                                Next
                            Else
                                ' Exit Select skips the remaining steps, but the Finally block
                                ' below still closes the picker.
                                GlobalObject.SboApplication.SetStatusBarMessage("未发现有效数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Select
                            End If
                            Try
                                ' An error while clicking a cell in the last visible row is
                                ' ignored and does not count as a load failure.
                                Matrix_1.Columns.Item("1").Cells.Item(Matrix_1.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception

                            End Try


                            GlobalObject.SboApplication.SetStatusBarMessage("加载完毕!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            ' Any failure while writing cells shows this message, leaves the
                            ' matrix as one empty row and cancels the event.
                            GlobalObject.SboApplication.SetStatusBarMessage("请确保单据行字段 [物料编码，数量、毛价、源分支基本代码、源分支基本行、源分集基本类型、源分支编号] 可见并且可状态编辑！ ",
                                                                            SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Matrix_1.Clear()
                            Matrix_1.AddRow()
                            BubbleEvent = False
                            Exit Select
                        Finally
                            ' Once anything was selected, the picker closes on every path:
                            ' success, no lines found, or error.
                            Try
                                oForm.Close()
                            Catch ex As Exception

                            End Try
                        End Try
                    ElseIf oSelectedRows.Count = 0 Then
                        ' With nothing selected, the picker stays open so the user can choose
                        ' rows.
                        GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Else

                    End If

                Else
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Both mappings are removed: Form_ModuleHas under the parent UID stored for this
                ' form, then this form's own key. The ContainsKey check stops a repeated close
                ' from failing.
                If pVal.BeforeAction = True Then
                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Menu events need no handling on this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
