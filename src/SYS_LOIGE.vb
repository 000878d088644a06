' Runs a selection window that lists open plan documents from [@SJ_SFXD] and copies the chosen
' ones into the item matrix of the form that opened it. The DataLoad button builds a filtered
' query and fills the window's grid with documents whose remaining quantity is above zero. The
' Select button reads the document entry of each selected grid row, queries those documents again
' and writes one matrix row per document on the parent. The parent is found through
' Module_FormModuleHas, which is filled when this window is opened, and both link tables are
' emptied on close. Select reads the grid's data table, so DataLoad must have run first.
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class SYS_LOIGE
    Inherits BaseForm
    Public Sub New()

    End Sub

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim Grid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                    If Not pVal.BeforeAction Then
                        ' Counts up the shared FormCount after a link press; SYS_OIGE passes the
                        ' same counter to PublicFun.FormCreate when it opens a window.
                        FormCount += 1
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim Grid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oSelected As SAPbouiCOM.SelectedRows = Grid.Rows.SelectedRows
                        Dim sqlStr As String, rowCount As Integer
                        Dim codeinnerStr As String = "(", itemStr As String = "", typeStr As String = ""
                        Dim docstr As String = "("
                        If oSelected.Count > 0 Then
                            For i As Integer = 0 To oSelected.Count - 1
                                ' Each selected row, taken in selection order, adds its plan
                                ' document number as a quoted literal with single quotes doubled,
                                ' e.g. rows for documents 5 and 7 give ('5','7',
                                codeinnerStr += "'" & Replace(CStr(Grid.DataTable.GetValue("裁切计划单", Grid.GetDataTableRowIndex(oSelected.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' The final '' entry closes the list after the trailing comma, so two
                            ' selections yield ('5','7','').
                            codeinnerStr += "'')"
                            ' Reads the chosen documents again instead of taking values from the
                            ' grid, keeping only status 'N'. The quantity is U_PlansQty minus
                            ' U_PlanQty with nulls as 0, e.g. 100 and 30 give 70, and the account
                            ' code comes from the OWHS row joined on U_Warehouse. DocEntry is
                            ' returned twice, once as the base entry and once as the base number.
                            sqlStr = "select distinct  t0.DocEntry 裁切计划单,t0.U_ItemCode 代码,t0.U_ItemName 描述,isnull(t0.U_PlansQty,0)-isnull(t0.U_PlanQty,0) 数量,t0.U_Warehouse 仓库,t2.DecreasAc  科目代码 ,t0.DocEntry 单号,t0.Object 类型" & vbLf &
                                     "from [@SJ_SFXD] t0 left join OWHS t2 On t0.U_Warehouse=t2.WhsCode" & vbLf &
                                     "where t0.U_Status='N' and cast(t0.DocEntry as nvarchar(10)) in " & codeinnerStr
                            Dim dr() As DataRow = PublicFun.Get_DataRow(sqlStr, Connection, "")
                            ' The parent is looked up through the child-to-parent map before this
                            ' window closes, because the FORM_CLOSE branch below removes that
                            ' entry.
                            Dim oParentForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                            Dim oMatrix_Item As SAPbouiCOM.Matrix = oParentForm.Items.Item("13").Specific
                            ' Existing lines on the parent's matrix are dropped, so Select
                            ' replaces the matrix content instead of appending to it.
                            oMatrix_Item.Clear()
                            oForm.Close()

                            ' Freezing the parent stops redraws while each cell is written. The
                            ' Freeze(False) after the inner Try runs whether the fill succeeded or
                            ' failed.
                            oParentForm.Freeze(True)

                            Try
                                If dr.Length > 0 Then

                                    For i As Integer = 0 To dr.Length - 1
                                        oMatrix_Item.AddRow()
                                        Try
                                            ' A failure while setting the item code is swallowed,
                                            ' so the quantity, warehouse and base reference
                                            ' columns of that row are still filled.
                                            oMatrix_Item.Columns.Item("1").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("代码")), "", dr(i).Item("代码"))
                                        Catch ex As Exception

                                        End Try

                                        oMatrix_Item.Columns.Item("9").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("数量")), "", dr(i).Item("数量"))
                                        oMatrix_Item.Columns.Item("15").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("仓库")), "", dr(i).Item("仓库"))
                                        oMatrix_Item.Columns.Item("U_BaseType").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("类型")), "", dr(i).Item("类型"))
                                        oMatrix_Item.Columns.Item("U_BaseNum").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("单号")), "", dr(i).Item("单号"))
                                        ' The header query has no line number, so the base line is
                                        ' always written as 0.
                                        oMatrix_Item.Columns.Item("U_BaseLine").Cells.Item(i + 1).Specific.string = 0
                                        oMatrix_Item.Columns.Item("U_BaseEntry").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("裁切计划单")), "", dr(i).Item("裁切计划单"))

                                    Next
                                    SboApplication.SetStatusBarMessage("数据加载成功!", BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception
                                ' An error partway through clears the partly filled matrix, so the
                                ' parent keeps none of the selection.
                                oMatrix_Item.Clear()
                                SboApplication.SetStatusBarMessage("数据加载失败，请重新加载! 原因 - " & ex.Message & "", BoMessageTime.bmt_Short, True)
                            End Try


                            oParentForm.Freeze(False)
                        Else
                            ' This is reached only with an empty selection: nothing is queried and
                            ' the window stays open.
                            If oSelected.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                        End If
                    Else
                        If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                            Dim Grid As SAPbouiCOM.Grid
                            Dim strWhere As String = "  "
                            Dim dr() As DataRow, rowCount As Integer = -2
                            ' Both filters come from the window's text fields; an empty field adds
                            ' no condition.
                            Dim ItemCode As String = oForm.Items.Item("ItemCode").Specific.string, ItemName As String = oForm.Items.Item("ItemName").Specific.string

                            If ItemCode <> "" Then
                                ' Matches anywhere in the item code. Quotes are doubled so a typed
                                ' apostrophe stays inside the literal.
                                strWhere = strWhere & " and t0.U_ItemCode like '%" & Replace(ItemCode, "'", "''") & "%' "
                            End If
                            If ItemName <> "" Then
                                strWhere = strWhere & " and t0.U_ItemName like '%" & Replace(ItemName, "'", "''") & "%' "
                            End If
                            strWhere = strWhere & " "

                            ' Lists only open plans that still have quantity left, e.g. 100
                            ' planned with 100 already planned gives 0 and is excluded. strWhere
                            ' appends the optional filters.
                            Dim commandStr = "select  t0.DocEntry 裁切计划单,t0.U_ItemCode 物料代码,t0.U_ItemName 物料名称," & vbLf &
                                "isnull(t0.U_PlansQty,0) 计划数量,isnull(t0.U_PlansQty,0)-isnull(t0.U_PlanQty,0) 母件未清数量,t0.U_TaxDate 订单日期" & vbLf &
                                "from [@SJ_SFXD] t0 " & vbLf &
                                "where t0.U_Status='N' and isnull(t0.U_PlansQty,0)-isnull(t0.U_PlanQty,0)>0" & vbLf &
                                strWhere
                            ' This run only checks whether anything matches. The grid is filled by
                            ' running the same text again on the form's data table.
                            dr = PublicFun.Get_DataRow(commandStr, Connection, "")

                            If dr.Length > 0 Then
                                oForm.Freeze(True)
                                Grid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(commandStr)
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.Columns.Item("物料代码").LinkedObjectType = "4"
                                Call PublicFun.Set_GirdLinkedButtom(Grid, Connection)
                                oForm.Freeze(False)
                            Else
                                ' With no match, the grid is rebound and cleared, so rows from an
                                ' earlier load cannot be selected.
                                SboApplication.SetStatusBarMessage("当前无满足条件数据!", BoMessageTime.bmt_Short, False)
                                Grid = oForm.Items.Item("Grid").Specific
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.DataTable.Clear()

                            End If

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    '移除窗体
                    If pVal.BeforeAction Then
                        ' Removes both directions of the parent and child link. Form_ModuleHas is
                        ' keyed by the parent's UID and Module_FormModuleHas by this window's UID,
                        ' so once both entries are gone the parent stops redirecting its events
                        ' here.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors outside the matrix fill end up here and are shown in full on the status bar;
            ' BubbleEvent is left unchanged.
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
