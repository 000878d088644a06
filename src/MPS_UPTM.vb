' Loads product routing lines into a grid, recomputes their time values through a stored
' procedure, and writes the accepted values back to the routing line table. ItemEvent does the
' work, keyed by the clicked item. Choose-from-list picks fill the paired From/To filter fields,
' DataLoad builds and runs the query, ComPut fills the four 新 columns for checked rows, and UpDate
' saves them. The grid's bound DataTable is the shared state, so a load must come before a
' compute, and a compute before an update. MenuEvent_FormCreate builds the form and sets its modes
' from the user's rights.
Imports System.Xml
Namespace MMS
''' <summary>
''' Form handler derived from BaseForm, overriding its ItemEvent and MenuEvent.
''' </summary>
Public Class MPS_UPTM
    Inherits BaseForm
#Region "窗体初始化"

    Private sTable As String = ""
    Private sCol As String = ""

    ''' <summary>
    ''' Shared, so one value is held for all instances of this class.
    ''' </summary>
    Public Shared sCardCode As String

#End Region

#Region "窗体事件"

    ''' <summary>
    ''' Apart from the redirect check at the top, only after-action events do work here. Every
    ''' branch runs inside one Try, whose catch shows the exception text in the status bar so the
    ''' error does not escape the handler.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' If this form UID is mapped in Form_ModuleHas, the event is cancelled and the mapped form
        ' is brought to the front. The handling below still runs for the same event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If


        Try
            Dim oGrid As SAPbouiCOM.Grid
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    ' After a choose-from-list pick, the chosen value is copied into the field
                    ' that opened it. Item fields take the ItemCode column and the operation,
                    ' shift and machine-group fields take the Code column, each read with index 0.
                    ' Any failure while reading or writing is ignored, leaving the field as it
                    ' was.
                    If pVal.BeforeAction = False Then

                        If pVal.ItemUID = "FItemCode" Then
                            Try
                                oForm.Items.Item("FItemCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "EItemCode" Then
                            Try
                                oForm.Items.Item("EItemCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "FOPCode" Then
                            Try
                                oForm.Items.Item("FOPCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "EOPCode" Then
                            Try
                                oForm.Items.Item("EOPCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "FTeamCode" Then
                            Try
                                oForm.Items.Item("FTeamCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "ETeamCode" Then
                            Try
                                oForm.Items.Item("ETeamCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "FWcRes" Then
                            Try
                                oForm.Items.Item("FWcRes").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try


                        ElseIf pVal.ItemUID = "EWcRes" Then
                            Try
                                oForm.Items.Item("EWcRes").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try

                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    ' These locals are declared afresh on each click, so sSql starts empty in
                    ' every branch; UpDate relies on that when it appends its statements.
                    Dim sItemCode As String = ""
                    Dim sOPCode As String = ""
                    Dim sTeamCode As String = ""
                    Dim sWcRes As String = ""
                    Dim oDRows As DataRow()
                    Dim sSql As String = ""
                    Dim oLargeData As Boolean = False


                    If pVal.ItemUID = "DataLoad" Then
                        If pVal.BeforeAction = False Then
                            SboApplication.SetStatusBarMessage("正在查询数据，请稍后...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            ' Each From/To pair becomes one optional clause. Both filled gives
                            ' BETWEEN From AND To, only one filled gives equality with that value,
                            ' and neither gives no clause. For example, From A100 with To empty
                            ' yields AND T0.U_ItemCode = 'A100', while A100 with A200 yields
                            ' BETWEEN 'A100' AND 'A200'. Quotes in the input are doubled so they
                            ' stay inside the SQL literal.
                            If Trim(oForm.Items.Item("FItemCode").Specific.string) <> "" And Trim(oForm.Items.Item("EItemCode").Specific.string) = "" Then
                                sItemCode = String.Concat(" AND T0.U_ItemCode = '", Trim(oForm.Items.Item("FItemCode").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FItemCode").Specific.string) <> "" And Trim(oForm.Items.Item("EItemCode").Specific.string) <> "" Then
                                sItemCode = String.Concat(" AND T0.U_ItemCode BETWEEN  '", Trim(oForm.Items.Item("FItemCode").Specific.string).Replace("'", "''"), "' AND '", Trim(oForm.Items.Item("EItemCode").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FItemCode").Specific.string) = "" And Trim(oForm.Items.Item("EItemCode").Specific.string) <> "" Then
                                sItemCode = String.Concat(" AND T0.U_ItemCode = '", Trim(oForm.Items.Item("EItemCode").Specific.string).Replace("'", "''"), "'")
                            End If


                            ' The operation, shift and machine-group filters apply to the line
                            ' table alias T1, while the item filter applies to the header alias
                            ' T0.
                            If Trim(oForm.Items.Item("FOPCode").Specific.string) <> "" And Trim(oForm.Items.Item("EOPCode").Specific.string) = "" Then
                                sOPCode = String.Concat(" AND T1.U_OPCode = '", Trim(oForm.Items.Item("FOPCode").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FOPCode").Specific.string) <> "" And Trim(oForm.Items.Item("EOPCode").Specific.string) <> "" Then
                                sOPCode = String.Concat(" AND T1.U_OPCode BETWEEN  '", Trim(oForm.Items.Item("FOPCode").Specific.string).Replace("'", "''"), "' AND '", Trim(oForm.Items.Item("EOPCode").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FOPCode").Specific.string) = "" And Trim(oForm.Items.Item("EOPCode").Specific.string) <> "" Then
                                sOPCode = String.Concat(" AND T1.U_OPCode = '", Trim(oForm.Items.Item("EOPCode").Specific.string).Replace("'", "''"), "'")
                            End If


                            If Trim(oForm.Items.Item("FTeamCode").Specific.string) <> "" And Trim(oForm.Items.Item("ETeamCode").Specific.string) = "" Then
                                sTeamCode = String.Concat(" AND T1.U_Shift = '", Trim(oForm.Items.Item("FTeamCode").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FTeamCode").Specific.string) <> "" And Trim(oForm.Items.Item("ETeamCode").Specific.string) <> "" Then
                                sTeamCode = String.Concat(" AND T1.U_Shift BETWEEN  '", Trim(oForm.Items.Item("FTeamCode").Specific.string).Replace("'", "''"), "' AND '", Trim(oForm.Items.Item("ETeamCode").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FTeamCode").Specific.string) = "" And Trim(oForm.Items.Item("ETeamCode").Specific.string) <> "" Then
                                sTeamCode = String.Concat(" AND T1.U_Shift = '", Trim(oForm.Items.Item("ETeamCode").Specific.string).Replace("'", "''"), "'")
                            End If

                            If Trim(oForm.Items.Item("FWcRes").Specific.string) <> "" And Trim(oForm.Items.Item("EWcRes").Specific.string) = "" Then
                                sWcRes = String.Concat(" AND T1.U_WCRes = '", Trim(oForm.Items.Item("FWcRes").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FWcRes").Specific.string) <> "" And Trim(oForm.Items.Item("EWcRes").Specific.string) <> "" Then
                                sWcRes = String.Concat(" AND T1.U_WCRes BETWEEN  '", Trim(oForm.Items.Item("FWcRes").Specific.string).Replace("'", "''"), "' AND '", Trim(oForm.Items.Item("EWcRes").Specific.string).Replace("'", "''"), "'")
                            ElseIf Trim(oForm.Items.Item("FWcRes").Specific.string) = "" And Trim(oForm.Items.Item("EWcRes").Specific.string) <> "" Then
                                sWcRes = String.Concat(" AND T1.U_WCRes = '", Trim(oForm.Items.Item("EWcRes").Specific.string).Replace("'", "''"), "'")
                            End If

                            ' Every row comes back with 选择 = 'Y', so all loaded rows start
                            ' checked, and # numbers them by item code. The four 新 columns start
                            ' as DECIMAL(18,2) zero and are filled by ComPut. WHERE 1 = 1 lets
                            ' each filter clause begin with AND. Because of the LEFT JOIN, a
                            ' header with no lines still yields one row whose line columns are
                            ' null. The query returns 44 columns, numbered 0 to 43, and the column
                            ' loop below depends on that count.
                            sSql = String.Concat(" SELECT  'Y' 选择 ,CONVERT(Int,ROW_NUMBER() OVER(order by T0.U_ItemCode)) AS #,
        T0.Code 工艺代码,
        T0.U_ItemCode 产品编码,T0.U_BOMVer 版本,
        T1.U_OPCode 工序,t1.U_OPTeam 工艺参数,
        T1.U_Shift 班组,t1.U_WCRes 机群,
        T1.LineId LineId,T1.U_ToolNum 刀具数,
        T1.U_ROUTNum 工艺数量,T1.U_BendNum 并模次数,
        T1.U_BendSide 折弯边长,T1.U_Specoef 特殊加工系数,
        T1.U_CutNum 刀数, T1.U_JoinNum 焊点数,
        T1.U_JoinLgth 焊线长度,T1.U_ItemArea 工件面积,
        T1.U_SowNum 种钉数量,T1.U_AcTimes 种钉次数,
        T1.U_PolLgth 打磨长度,T1.U_PolNum 打磨点数,
        T1.U_PuSdFace 拉边面数 ,T1.U_DrawFace 拉丝面数,
        T1.U_DrawView 拉丝次数, T1.U_Worklgth 抛光长度,
        T1.U_ByBitNum 靠位点数,T1.U_RollView 卷圆次数,
        T1.U_DODCode 难度等级,T1.U_PackLay 包装层数,
        T1.U_SecShape 截面形状,T1.U_PackNorm 包装标准,
        T1.U_ScrView 丝印次数,T1.U_IsAss 是否给定工时,
        T1.U_PITTime 单件理论时间,T1.U_SGLUTime 上下料时间,
        T1.U_WorkTime 操作时间,T1.U_PTime 准备工时,
        T1.U_STime 单件标准工时,
        CONVERT(DECIMAL(18,2),0) as 新标准工时,
        CONVERT(DECIMAL(18,2),0) as 新准备工时,
        CONVERT(DECIMAL(18,2),0) as 新操作时间,
        CONVERT(DECIMAL(18,2),0) as 新上下料时间
FROM [@SJ_MMSROUM] T0 LEFT JOIN [@SJ_MMSROUT] T1 ON T0.Code = T1.Code 
WHERE 1 = 1 ", sItemCode, sOPCode, sTeamCode, sWcRes)

                            ' Get_DataRow runs the query only to count rows and to choose between
                            ' filling the grid and clearing it; the grid itself is filled by
                            ' ExecuteQuery below.
                            oDRows = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            If oDRows.Length > 0 Then
                                SboApplication.SetStatusBarMessage(String.Concat("共【", CStr(oDRows.Length), "】行数据！正在加载......"), SAPbouiCOM.BoMessageTime.bmt_Long, False)
                                ' Freeze stops redrawing while columns and cells are changed, and
                                ' it is released once loading ends.
                                oForm.Freeze(True)
                                oGrid = oForm.Items.Item("Grid").Specific
                                Dim eData As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Dim RefreshData As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item(0)

                                RefreshData.ExecuteQuery(sSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

                                '调整列及隐藏列
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True

                                    ' With 44 columns, Count - 5 is 39, so columns 1 to 39 become
                                    ' read-only. Only the checkbox column 0 and the four 新 columns
                                    ' 40 to 43 stay editable.
                                    If i >= 1 AndAlso i <= oGrid.Columns.Count - 5 Then
                                        oGrid.Columns.Item(i).Editable = False
                                    End If

                                    ' Count - 9 is 35, so columns 9 (LineId) to 35 (单件理论时间) are
                                    ' hidden. They remain in the DataTable, which ComPut and
                                    ' UpDate read by name.
                                    If i >= 9 AndAlso i <= oGrid.Columns.Count - 9 Then
                                        oGrid.Columns.Item(i).Visible = False
                                    End If
                                Next

                                SboApplication.SetStatusBarMessage(String.Concat("共【", CStr(oDRows.Length), "】行数据！正在刷新窗口......"), SAPbouiCOM.BoMessageTime.bmt_Long, False)
                                ' Above 10000 rows, the per-row font check and reset is skipped,
                                ' which saves a GetCellFontStyle call per row. For example, 12000
                                ' rows still get their background reset but keep any bold style.
                                If oDRows.Length > 10000 Then oLargeData = True

                                For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                    ' Clears the background colour 8421631 that ComPut sets on
                                    ' failed rows, and returns bold rows to plain. The code passes
                                    ' row i + 1 to CommonSetting throughout, matching how ComPut
                                    ' and the checkbox click address the same rows.
                                    If oGrid.CommonSetting.GetCellBackColor(i + 1, 41) <> -1 Then
                                        oGrid.CommonSetting.SetCellBackColor(i + 1, 41, -1)
                                    End If
                                    If oLargeData = False AndAlso oGrid.CommonSetting.GetCellFontStyle(i + 1, 41) <> 0 Then
                                        oGrid.CommonSetting.SetRowFontStyle(i + 1, SAPbouiCOM.BoFontStyle.fs_Plain)
                                    End If
                                Next

                                ' Shows column 0 as a checkbox, so the 'Y' values appear ticked.
                                oGrid.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                                oGrid.AutoResizeColumns()
                                oForm.Freeze(False)
                                SboApplication.SetStatusBarMessage("数据加载完毕！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Else
                                ' With no matching rows, the grid is bound to DataTable and
                                ' emptied, so results of an earlier load do not linger.
                                SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If

                        End If
                    ElseIf pVal.ItemUID = "ComPut" And pVal.BeforeAction = False Then

                        ' iRow counts checked rows; zero after the loop means nothing was
                        ' selected.
                        Dim iRow As Integer = 0
                        oGrid = oForm.Items.Item("Grid").Specific
                        SboApplication.SetStatusBarMessage("开始逐行计算工时！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Try
                            oForm.Freeze(True)
                            ' Walks grid rows in display order and maps each through
                            ' GetDataTableRowIndex, so the right DataTable row is read even after
                            ' the user sorts a column.
                            For i As Integer = 0 To oGrid.Rows.Count - 1

                                If Trim(oGrid.DataTable.GetValue("选择", oGrid.GetDataTableRowIndex(i))) = "Y" Then
                                    iRow = iRow + 1

                                    ' Builds a positional call to SJ_MMS_NormTime. The argument
                                    ' order, including the empty-string placeholders, must match
                                    ' the procedure's parameters, so inserting or moving a value
                                    ' shifts every later argument. Decimal fields go through CDec
                                    ' then CStr, while text fields are trimmed and have quotes
                                    ' doubled. This string is built outside the inner Try, so a
                                    ' value CDec cannot convert ends the whole run through the
                                    ' outer catch, leaving rows computed so far with their new
                                    ' values.
                                    sSql = String.Concat("EXEC SJ_MMS_NormTime '", Trim(oGrid.DataTable.GetValue("工艺参数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','','", Trim(oGrid.DataTable.GetValue("工序", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','','','", Trim(oGrid.DataTable.GetValue("班组", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','','", Trim(oGrid.DataTable.GetValue("机群", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','','", CStr(CDec(oGrid.DataTable.GetValue("单件理论时间", oGrid.GetDataTableRowIndex(i)))), "','", Trim(oGrid.DataTable.GetValue("刀具数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("工艺数量", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("并模次数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("折弯边长", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("刀数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("焊点数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", CStr(CDec(oGrid.DataTable.GetValue("焊线长度", oGrid.GetDataTableRowIndex(i)))), "','", Trim(oGrid.DataTable.GetValue("种钉数量", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", CStr(CDec(oGrid.DataTable.GetValue("打磨长度", oGrid.GetDataTableRowIndex(i)))), "','", Trim(oGrid.DataTable.GetValue("打磨点数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("拉边面数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("拉丝面数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("拉丝次数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", CStr(CDec(oGrid.DataTable.GetValue("抛光长度", oGrid.GetDataTableRowIndex(i)))), "','", Trim(oGrid.DataTable.GetValue("靠位点数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("难度等级", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("包装层数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("截面形状", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("包装标准", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("种钉次数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("丝印次数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("卷圆次数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", CStr(CDec(oGrid.DataTable.GetValue("工件面积", oGrid.GetDataTableRowIndex(i)))), "','", Trim(oGrid.DataTable.GetValue("特殊加工系数", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "','", Trim(oGrid.DataTable.GetValue("产品编码", oGrid.GetDataTableRowIndex(i))).Replace("'", "''"), "',''")


                                    Try
                                        oDRows = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")

                                        ' The first result row feeds 新标准工时, 新准备工时, 新操作时间 and
                                        ' 新上下料时间 from its columns 0 to 3. An empty result or a
                                        ' zero first value marks the row with colour 8421631 and
                                        ' leaves its 新 values unchanged. A failed call is marked
                                        ' the same way, and the loop moves on to the next row.
                                        If oDRows.Length = 0 OrElse CDbl(oDRows(0)(0)) = 0 Then
                                            oGrid.CommonSetting.SetCellBackColor(i + 1, 41, 8421631)
                                        Else
                                            oGrid.DataTable.SetValue("新标准工时", oGrid.GetDataTableRowIndex(i), CDbl(oDRows(0)(0)))
                                            oGrid.DataTable.SetValue("新准备工时", oGrid.GetDataTableRowIndex(i), CDbl(oDRows(0)(1)))
                                            oGrid.DataTable.SetValue("新操作时间", oGrid.GetDataTableRowIndex(i), CDbl(oDRows(0)(2)))
                                            oGrid.DataTable.SetValue("新上下料时间", oGrid.GetDataTableRowIndex(i), CDbl(oDRows(0)(3)))
                                        End If
                                    Catch ex As Exception
                                        oGrid.CommonSetting.SetCellBackColor(i + 1, 41, 8421631)
                                    End Try
                                    If iRow <> 0 Then
                                        SboApplication.SetStatusBarMessage(String.Concat("正在计算第 【", Trim(oGrid.DataTable.GetValue("#", oGrid.GetDataTableRowIndex(i))), "/", Trim(oGrid.DataTable.GetValue("#", oGrid.GetDataTableRowIndex(oGrid.DataTable.Rows.Count - 1))), "】 行"), SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If
                                    oGrid.Columns.Item("新标准工时").Click(i + 1, True)

                                End If

                            Next
                        Catch ex As Exception
                            ' Any other error is shown in full, and Finally still unfreezes the
                            ' form before the Return completes.
                            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Return
                        Finally
                            oForm.Freeze(False)
                        End Try

                        ' When no row is checked, a warning is shown and the event is cancelled;
                        ' otherwise the run is reported as finished.
                        If iRow = 0 Then
                            SboApplication.SetStatusBarMessage("请勾选需要重新运算工时的行！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        Else
                            SboApplication.SetStatusBarMessage("计算结束！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf pVal.ItemUID = "Grid" And pVal.Row <> -1 And pVal.ColUID = "选择" And pVal.BeforeAction = False Then
                        ' After a click on the 选择 checkbox, a row left checked is shown plain and
                        ' an unchecked one bold, so rows that ComPut and UpDate will skip stand
                        ' out.
                        oGrid = oForm.Items.Item("Grid").Specific
                        If Trim(oGrid.DataTable.GetValue("选择", oGrid.GetDataTableRowIndex(pVal.Row))) = "Y" Then
                            oGrid.CommonSetting.SetRowFontStyle(pVal.Row + 1, SAPbouiCOM.BoFontStyle.fs_Plain)
                        Else
                            oGrid.CommonSetting.SetRowFontStyle(pVal.Row + 1, SAPbouiCOM.BoFontStyle.fs_Bold)
                        End If
                    ElseIf pVal.ItemUID = "UpDate" And pVal.BeforeAction = False Then
                        ' UpDate requires every checked row to carry a nonzero 新标准工时. Statements
                        ' are only collected during the loop and are run together at the end.
                        Dim iRow As Integer = 0
                        oGrid = oForm.Items.Item("Grid").Specific
                        Try
                            oForm.Freeze(True)
                            For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", oGrid.GetDataTableRowIndex(i))) = "Y" Then
                                    iRow = iRow + 1
                                    ' The first checked row whose 新标准工时 is 0 stops the update
                                    ' before anything is written. Its # is reported, the row is
                                    ' selected and focus goes to position 40, which counting from
                                    ' zero is 新标准工时. For example, a checked row never passed
                                    ' through ComPut still holds the loaded 0 and blocks the whole
                                    ' save.
                                    If CDbl(oGrid.DataTable.GetValue("新标准工时", oGrid.GetDataTableRowIndex(i))) = 0 Then
                                        SboApplication.SetStatusBarMessage("第 " & CDbl(oGrid.DataTable.GetValue("#", oGrid.GetDataTableRowIndex(i))) & " 行单件工时为0，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oGrid.Rows.SelectedRows.Add(i)
                                        oGrid.SetCellFocus(i, 40)
                                        BubbleEvent = False
                                        Return
                                    Else
                                        ' Appends one UPDATE per checked row, keyed on Code and
                                        ' LineId, copying the four 新 values into U_STime, U_PTime,
                                        ' U_WorkTime and U_SGLUTime.
                                        sSql = String.Concat(sSql, " UPDATE [@SJ_MMSROUT]  " & vbLf & " SET U_STime = ", CStr(CDbl(oGrid.DataTable.GetValue("新标准工时", oGrid.GetDataTableRowIndex(i)))), ", " & vbLf & "     U_PTime = ", CStr(CDbl(oGrid.DataTable.GetValue("新准备工时", oGrid.GetDataTableRowIndex(i)))), ", " & vbLf & "     U_WorkTime = ", CStr(CDbl(oGrid.DataTable.GetValue("新操作时间", oGrid.GetDataTableRowIndex(i)))), ", " & vbLf & "     U_SGLUTime = ", CStr(CDbl(oGrid.DataTable.GetValue("新上下料时间", oGrid.GetDataTableRowIndex(i)))), " " & vbLf & " WHERE Code = '", Trim(Trim(oGrid.DataTable.GetValue("工艺代码", oGrid.GetDataTableRowIndex(i)))).Replace("'", "''"), "' AND LineId = '", Trim(Trim(oGrid.DataTable.GetValue("LineId", oGrid.GetDataTableRowIndex(i)))).Replace("'", "''"), "' ")
                                    End If

                                End If
                            Next
                            If iRow = 0 Then
                                SboApplication.SetStatusBarMessage("请勾选需要更新的行！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            Else
                                ' The batch runs once, only after every checked row has passed the
                                ' zero check, so a blocked row means no row is written.
                                PublicClass.PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                            End If
                        Catch ex As Exception
                            ' Any failure while building or running the batch shows one failure
                            ' box and cancels the event.
                            SboApplication.MessageBox("更新失败！")
                            BubbleEvent = False
                            Return
                        Finally

                            ' Runs on every exit from the Try, including the early Returns above,
                            ' so the form is not left frozen by them.
                            oForm.Freeze(False)
                        End Try
                        SboApplication.MessageBox("更新成功！")
                        ' Clicking DataLoad reloads from the database with the current filters.
                        ' The grid then shows the saved values, with all rows checked again and
                        ' the 新 columns back at 0.
                        oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                    End If

            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events reach this form without any handling.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Runs only before the menu action, creating the form from the embedded resource named
    ''' docFormXml and then applying rights. Superusers keep the form's default modes. Other users
    ''' get all modes when their MPS_UPTM right is "F", and otherwise get a form in OK mode limited
    ''' to view and find.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim DocXML As XmlDocument = New XmlDocument()

        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)

            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then

                If PublicClass.PublicFun.Get_FormRight("MPS_UPTM", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then

                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All

                Else

                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' SupportedModes holds flags, so adding afm_Find to afm_View allows both
                    ' modes.
                    oForm.SupportedModes = oForm.SupportedModes + SAPbouiCOM.BoAutoFormMode.afm_Find

                End If

            Else


            End If

            ' The form is made visible only after its modes have been set.
            oForm.Visible = True
        End If
    End Sub


#End Region
End Class
End Namespace
