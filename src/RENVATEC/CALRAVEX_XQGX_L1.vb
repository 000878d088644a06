' Drives a pick-list form of expired batches; the rows chosen there are copied into the matrix
' "Mat1" of a parent form. The "DataLoad" button queries OBTN joined to OITM for batches whose
' expiry has already passed, optionally narrowed by item code and an expiry range, and shows them
' in the grid "Grid". The "Select" button re-reads the chosen rows from the database and writes
' them to the parent matrix. The parent is found through GlobalObject.Module_FormModuleHas, keyed
' by this form's UID. Both that map and GlobalObject.Form_ModuleHas lose their entries when this
' form closes, so the parent must be looked up before the form is closed.
Namespace RENVATEC
Public Class CALRAVEX_XQGX_L1
    Inherits BaseForm

    ''' <summary>
    ''' Handles only after-action clicks on "Select" and "DataLoad" and the before-action form
    ''' close; every other event passes through untouched. Any exception is shown in full as an
    ''' error in the status bar instead of propagating.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim SAPForm As SAPbouiCOM.Form
        Dim RForm As SAPbouiCOM.Form
        Dim ObjMatrix As SAPbouiCOM.Matrix
        Dim Grid As SAPbouiCOM.Grid

        Dim WHERE As String = ""
        SAPForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        Grid = SAPForm.Items.Item("Grid").Specific
                        Dim selectedRows As SAPbouiCOM.SelectedRows = Grid.Rows.SelectedRows
                        selectedRows = Grid.Rows.SelectedRows()

                        ' Builds a SQL IN list of item*batch keys from the selected grid rows, in
                        ' selection order, with single quotes doubled, so item A1 with batch B'7
                        ' becomes 'A1*B''7'.
                        Dim IDOC As String = "("
                        Dim i As Integer
                        If selectedRows.Count > 0 Then
                            For i = 0 To selectedRows.Count - 1
                                IDOC = IDOC & "'" & Replace(Grid.DataTable.GetValue("物料编码", Grid.GetDataTableRowIndex(selectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "*" & Replace(Grid.DataTable.GetValue("批次编号", Grid.GetDataTableRowIndex(selectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                            Next
                            ' Closing with an empty literal absorbs the trailing comma, so two
                            ' rows give ('A1*B7','A2*B9','').
                            IDOC = IDOC & "'')"
                            Dim SSql As String
                            ' Re-reads the chosen batches by matching the same item*batch text
                            ' instead of copying grid cells. Dates come back as yyyymmdd text
                            ' through CONVERT style 112. The suggested expiry adds U_WarPeriod
                            ' days to ExpDate and treats null as 0, so a period of 30 moves it 30
                            ' days later.
                            SSql = "select	t0.AbsEntry as [AbsEntry], " & vbLf & _
                                "		t0.ItemCode as [物料编码], " & vbLf & _
                                "		t0.ItemName as [物料描述], " & vbLf & _
                                "		t0.DistNumber as [批次编号], " & vbLf & _
                                "		CONVERT(varchar(100), t0.MnfDate, 112)  as [制造日期], " & vbLf & _
                                "		CONVERT(varchar(100), t0.InDate, 112) as [准入日期], " & vbLf & _
                                "		CONVERT(varchar(100), t0.ExpDate, 112) as [过期日期], " & vbLf & _
                                "		CONVERT(varchar(100), DATEADD(DAY,isnull(t1.U_WarPeriod,0),t0.ExpDate), 112) as [建议过期日期] " & vbLf & _
                                " from  OBTN t0  " & vbLf & _
                                " inner join OITM t1 on t0.ItemCode = t1.ItemCode  " & vbLf & _
                                " where t0.ExpDate <= GETDATE() " & vbLf & _
                                " and  cast(t0.ItemCode as nvarchar(max))+'*'+cast(t0.DistNumber as nvarchar(max)) in " & IDOC & vbLf & _
                                " order by t0.ItemCode,t0.DistNumber  "

                            Dim RDR As DataRow() = PublicClass.PublicFun.Get_DataRow(SSql, GlobalObject.Connection, "")


                            ' Must run before SAPForm.Close, because the before-action close
                            ' handler below removes this form's entry from Module_FormModuleHas.
                            RForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            ObjMatrix = RForm.Items.Item("Mat1").Specific
                            ' The parent matrix is emptied first, so a selection replaces its
                            ' existing lines rather than appending to them.
                            ObjMatrix.Clear()
                            SAPForm.Close()
                            ' Freezing suppresses redraw while rows are added. A failure inside
                            ' the inner Try is swallowed, so the parent is still unfrozen and the
                            ' success message still appears.
                            RForm.Freeze(True)
                            Try
                                If RDR.Length > 0 Then
                                    For i = 0 To RDR.Length - 1
                                        ' The counter shown is zero-based, so the last row reports
                                        ' n-1 of n.
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据[" + i.ToString + "/" + RDR.Length.ToString + "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ObjMatrix.AddRow(1)
                                        ' Matrix rows are one-based, hence i + 1 both for the
                                        ' target row and for the VisOrder text.
                                        ObjMatrix.Columns.Item("VisOrder").Cells.Item(i + 1).Specific.string = i + 1
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "AbsEntry", RDR(i)("AbsEntry"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "ItemCode", RDR(i)("物料编码"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "itemName", RDR(i)("物料描述"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "DistNumber", RDR(i)("批次编号"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "MnfDate", RDR(i)("制造日期"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "InDate", RDR(i)("准入日期"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "ExpDate", RDR(i)("过期日期"))
                                        ObjMatrix.SetCellWithoutValidation(i + 1, "PExpDate", RDR(i)("建议过期日期"))

                                    Next
                                End If
                            Catch ex As Exception

                            End Try
                            RForm.Freeze(False)
                            GlobalObject.SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)


                        ElseIf selectedRows.Count = 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And Not pVal.BeforeAction Then
                        ' Sqlstr first collects optional filter fragments with quotes doubled. The
                        ' item code is matched anywhere within the code, and the two dates bound
                        ' ExpDate inclusively at each end.
                        Dim Sqlstr As String = ""
                        Dim ItemCode As String = Trim(SAPForm.Items.Item("ItemCode").Specific.string)
                        Dim FrDate As String = Trim(SAPForm.Items.Item("FrDate").Specific.string)
                        Dim ToDate As String = Trim(SAPForm.Items.Item("ToDate").Specific.string)
                        RForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))

                        If ItemCode <> "" Then
                            Sqlstr = Sqlstr + "  and t0.ItemCode like '%" + Replace(ItemCode, "'", "''") + "%' "
                        End If
                        If FrDate <> "" Then
                            Sqlstr = Sqlstr + " and t0.ExpDate >= N'" + Replace(FrDate, "'", "''") + "' "
                        End If
                        If ToDate <> "" Then
                            Sqlstr = Sqlstr + " and t0.ExpDate <= N'" + Replace(ToDate, "'", "''") + "'  "
                        End If
                        ' The fragments are spliced in after the fixed expired-batch condition, so
                        ' an empty form lists every expired batch ordered by item code. Dates stay
                        ' typed here, unlike in the Select query.
                        Sqlstr = "select	t0.AbsEntry as [AbsEntry], " & vbLf & _
                                    "		t0.ItemCode as [物料编码], " & vbLf & _
                                    "		t0.ItemName as [物料描述], " & vbLf & _
                                    "		t0.DistNumber as [批次编号], " & vbLf & _
                                    "		t0.MnfDate  as [制造日期], " & vbLf & _
                                    "		t0.InDate as [准入日期], " & vbLf & _
                                    "		t0.ExpDate as [过期日期], " & vbLf & _
                                    "		DATEADD(DAY,isnull(t1.U_WarPeriod,0),t0.ExpDate) as [建议过期日期] " & vbLf & _
                                    " from  OBTN t0  " & vbLf & _
                                    " inner join OITM t1 on t0.ItemCode = t1.ItemCode  " & vbLf & _
                                    " where t0.ExpDate <= GETDATE() " & vbLf & _
                                    "	" & Sqlstr & "  " & vbLf & _
                                    "order by t0.ItemCode "

                        ' This run only checks whether any rows exist; the grid is filled by a
                        ' second execution of the same text into the form's first data table.
                        Dim QueryRDR As DataRow() = PublicClass.PublicFun.Get_DataRow(Sqlstr, GlobalObject.Connection, "")

                        If QueryRDR.Length > 0 Then
                            SAPForm.Freeze(True)
                            Grid = SAPForm.Items.Item("Grid").Specific
                            SAPForm.DataSources.DataTables.Item("DataTable")
                            SAPForm.DataSources.DataTables.Item(0).ExecuteQuery(Sqlstr)
                            Grid.DataTable = SAPForm.DataSources.DataTables.Item("DataTable")

                            Dim i As Integer
                            ' Every column is made sortable by clicking its header.
                            For i = 0 To Grid.Columns.Count - 1
                                Grid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            SAPForm.Freeze(False)
                        Else
                            ' When nothing matches, the grid's table is cleared so results from an
                            ' earlier load do not remain on screen.
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            Grid = SAPForm.Items.Item("Grid").Specific
                            Grid.DataTable = SAPForm.DataSources.DataTables.Item("DataTable")
                            Grid.DataTable.Clear()
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close, while the mapping is still readable. The
                    ' Form_ModuleHas key is taken from Module_FormModuleHas, so that entry has to
                    ' be removed first.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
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
    ''' <summary>
    ''' Toggles editability of columns 1 and 2 in one matrix row. Editable restores the default
    ''' colours by passing -1; locked applies fixed back and font colour values to those two cells.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        If Editable = True Then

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
