Imports System.Reflection
Imports SAPbouiCOM
Imports PublicClass
Namespace MMS
Public Class MPS_ROUT_SELDAREX
    Inherits BaseForm
#Region "菜单事件"
    ''' <summary>
    ''' Each handler checks BeforeAction itself, so it is called for both phases. 1282 is add, 1281
    ''' find, 1292 add row, 1293 delete row, and 1288 to 1291 move between records.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' MenuUID is compared as a string, one branch after another. A menu not listed here falls
        ' through untouched, so BubbleEvent keeps the value the platform passed in and the menu's
        ' default action runs.
        If (pVal.MenuUID = "1282") Then '添加
            Menu_Add(pVal)
        ElseIf (pVal.MenuUID = "1281") Then '查找
            Menu_Find(pVal)
        ElseIf (pVal.MenuUID = "1292") Then '行后添加
            ' Only the add-row and delete-row handlers receive BubbleEvent, so they are the only
            ' menu handlers here that can cancel a menu action.
            Menu_AddRow(pVal, BubbleEvent)
        ElseIf (pVal.MenuUID = "1293") Then '删除行 
            ' The delete handler needs BubbleEvent because its confirmation step can cancel the
            ' delete in the before phase.
            Menu_DelRow(pVal, BubbleEvent)
        ElseIf (pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291") Then '1290(首条),1288(前一条),1289(后一条),1291(最后一条)
            ' All four record-move menus share one handler. The direction does not matter, because
            ' the handler only resets the add and find menus and prepares Matrix1 for the record
            ' that was loaded.
            Menu_Navigate(pVal)
        End If
    End Sub
#Region " Subs "
#Region "菜单事件"
    ''' <summary>
    ''' Add and find are enabled in both phases. The Matrix1 helper runs only after the move, when
    ''' the new record is loaded.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        ' MenuEvent carries no form UID, so the active form is used. These menu handlers assume
        ' that the routing form is the one in front when its menus fire.
        oForm = MMS.SboApplication.Forms.ActiveForm
        ' These two calls run in both phases, so the menus are re-enabled before the move and
        ' again after it. They undo the state left by Menu_Add, which disables add, and by
        ' Menu_Find, which disables find.
        oForm.EnableMenu("1282", True) '可用-添加
        oForm.EnableMenu("1281", True) '可用-查找
        If pVal.BeforeAction = False Then
            ' Only Matrix1 is passed to the helper. Matrix2 is shown exactly as the navigation
            ' loaded it.
            PublicClass.PublicFun.Menu_Add_MatrixNewRow("Matrix1", oForm)
        End If
    End Sub
    ''' <summary>
    ''' In find mode, add stays available and find is disabled.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        ' Before the action nothing is done, so the switch to find mode goes ahead unchanged. The
        ' menu states are adjusted only once the form is already in find mode.
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = MMS.SboApplication.Forms.ActiveForm
            ' Add and find end up in the opposite states to those that Menu_Add sets: there add is
            ' off and find is on, here add is on and find is off.
            oForm.EnableMenu("1282", True) '可用-添加
            oForm.EnableMenu("1281", False) '可用-查找
        End If

    End Sub
    ''' <summary>
    ''' After add mode is entered, the creator is set to the current user, Date is set, and both
    ''' matrices are reset for entry.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        ' Nothing is done before the action, so the platform first empties the form and enters add
        ' mode. The defaults below are then written onto the emptied form, where the platform's
        ' reset can no longer wipe them.
        If pVal.BeforeAction = False Then
            oForm = MMS.SboApplication.Forms.ActiveForm
            ' Freezing stops the form from repainting while the header fields and both grids
            ' change. The user sees a single update when Freeze(False) runs at the end.
            oForm.Freeze(True)
            ' Add is disabled because the form is already in add mode. Find is enabled again
            ' because Menu_Find may have disabled it.
            oForm.EnableMenu("1282", False) '可用-添加
            oForm.EnableMenu("1281", True) '可用-查找
            ' User gets sSysUserName and Date is passed 0. Both calls hand WL_XL to Set_ItemValue,
            ' the same item that the save path and the quick-entry dialog click before they
            ' continue.
            PublicClass.PublicFun.Set_ItemValue("User", oForm, sSysUserName, "WL_XL") '制单人
            PublicClass.PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")
            ' Each grid is reset through the same helper with its own data source, Matrix1 with
            ' @SJ_MMSROUT and Matrix2 with @SJ_MMSROUT2. These are the same pairs that
            ' Menu_AddRow, Copy_CurrentData and the save checks use.
            Menu_Add_MatrixRest("@SJ_MMSROUT", "Matrix1", oForm)
            Menu_Add_MatrixRest("@SJ_MMSROUT2", "Matrix2", oForm)
            oForm.Freeze(False)

        End If
    End Sub
    ''' <summary>
    ''' Adds a line below the last selected row of the grid on the current pane, and only after the
    ''' action.
    ''' </summary>
    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' All work happens after the action; in the before phase this method returns without
        ' touching the form.
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = MMS.SboApplication.Forms.ActiveForm
            Dim oRoutMatrix As SAPbouiCOM.Matrix
            Dim oProDataSource As SAPbouiCOM.DBDataSource
            ' The pane decides which grid gets the new line. Pane 1 works on Matrix1 and pane 2 on
            ' Matrix2; any other pane level does nothing.
            If oForm.PaneLevel = 1 Then '选中工序页（新行逻辑是复制-插在这行的后一行）
                oRoutMatrix = oForm.Items.Item("Matrix1").Specific
                ' Flushing first copies what was typed in the grid into the data source. The
                ' reload in Finally rebuilds the grid from the data source, so without this step
                ' unsaved cell edits would be lost.
                oRoutMatrix.FlushToDataSource()
                ' SelectedRows holds a one-based visual row number. A value of 0 means that no
                ' selected row was found, which leads to the status message further down.
                Dim SelectedRows = 0
                ' When several rows are selected the last one wins, because every hit overwrites
                ' SelectedRows.
                For i = 1 To oRoutMatrix.VisualRowCount
                    If oRoutMatrix.IsRowSelected(i) = True Then
                        SelectedRows = i '最后一个选中的行
                    End If
                Next
                ' From here on all changes sit inside Try, so the renumbering, reloading,
                ' refocusing and unfreezing in Finally run whether or not the insert succeeds.
                If SelectedRows > 0 Then
                    ' The data source is fetched only once a row is known to be selected, so an
                    ' unselected grid never touches it.
                    oProDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
                    Try
                        ' Freezing starts inside Try, so the Freeze(False) in Finally always pairs
                        ' with it.
                        oForm.Freeze(True)

                        ' With an empty data source nothing is inserted. The Finally loop then
                        ' runs zero times, and the grid is reloaded as it is.
                        If oProDataSource.Size > 0 Then
                            ' Near the end of the list, a line is inserted only when the last
                            ' record already has an OPCode. Example: 5 records, the last one being
                            ' the blank entry row. Selecting row 4 or 5 adds nothing, so a second
                            ' blank row never appears. Selecting row 2 always inserts.
                            If SelectedRows = oProDataSource.Size OrElse SelectedRows = oProDataSource.Size - 1 Then
                                ' Trim makes a code made only of spaces count as empty, so a last
                                ' record that is padded but blank still blocks the insert.
                                If Trim(oProDataSource.GetValue("U_OPCode", oProDataSource.Size - 1)) <> "" Then
                                    ' The data source is zero-based and the matrix is one-based,
                                    ' so inserting at index SelectedRows places the new record
                                    ' directly below the selected row. Example: visual row 3 is
                                    ' record 2; the new record takes index 3 and shows as row 4.
                                    oProDataSource.InsertRecord(SelectedRows)
                                    ' New operation lines get these defaults: U_OPType2 "M",
                                    ' U_Subcont "N", U_IsCheck and U_CheckDoc "Y", U_OPType "E",
                                    ' U_AccMode "B", U_TType "D", U_SQty 1, times 0, U_IsAss "N".
                                    ' The Else branch below repeats the same list, so both must be
                                    ' kept identical.
                                    oProDataSource.SetValue("U_OPOrder", SelectedRows, "")
                                    ' The blank U_OPOrder written just above does not last. The
                                    ' Finally loop gives every record 100 + 10 × its position, so
                                    ' a line inserted as the third record ends up with 130.
                                    oProDataSource.SetValue("U_OPCode", SelectedRows, "")
                                    oProDataSource.SetValue("U_OPName", SelectedRows, "")
                                    oProDataSource.SetValue("U_HowMany", SelectedRows, "")
                                    oProDataSource.SetValue("U_OPDesc", SelectedRows, "")
                                    oProDataSource.SetValue("U_TestCont", SelectedRows, "")

                                    oProDataSource.SetValue("U_Shift", SelectedRows, "")
                                    oProDataSource.SetValue("U_TeamName", SelectedRows, "")
                                    oProDataSource.SetValue("U_WCRes", SelectedRows, "")
                                    oProDataSource.SetValue("U_WCResName", SelectedRows, "")
                                    ' U_STime starts at 0. The save check therefore refuses a new
                                    ' line until a standard time is entered, unless the line's
                                    ' Subcont box is checked.
                                    oProDataSource.SetValue("U_STime", SelectedRows, 0)
                                    oProDataSource.SetValue("U_OPType2", SelectedRows, "M")

                                    oProDataSource.SetValue("U_NOPCode", SelectedRows, "")
                                    ' U_Subcont starts as N. The save checks read the Subcont
                                    ' cell's Checked state to decide whether a vendor and a
                                    ' preparation time are required.
                                    oProDataSource.SetValue("U_Subcont", SelectedRows, "N")
                                    oProDataSource.SetValue("U_CardCode", SelectedRows, "")
                                    oProDataSource.SetValue("U_CardName", SelectedRows, "")
                                    oProDataSource.SetValue("U_IsCheck", SelectedRows, "Y")
                                    oProDataSource.SetValue("U_CheckDoc", SelectedRows, "Y")
                                    oProDataSource.SetValue("U_CheckName", SelectedRows, "")
                                    oProDataSource.SetValue("U_OPType", SelectedRows, "E")
                                    oProDataSource.SetValue("U_SubRemark", SelectedRows, "")
                                    oProDataSource.SetValue("U_OPTeam", SelectedRows, "")
                                    oProDataSource.SetValue("U_PITTime", SelectedRows, 0)
                                    oProDataSource.SetValue("U_SGLUTime", SelectedRows, 0)
                                    oProDataSource.SetValue("U_WorkTime", SelectedRows, 0)
                                    oProDataSource.SetValue("U_PTime", SelectedRows, 0)
                                    oProDataSource.SetValue("U_AccMode", SelectedRows, "B")
                                    oProDataSource.SetValue("U_TType", SelectedRows, "D")
                                    oProDataSource.SetValue("U_SQty", SelectedRows, 1)
                                    oProDataSource.SetValue("U_AccRate", SelectedRows, 0)
                                    oProDataSource.SetValue("U_ToolNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_ROUTNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_BendNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_BendSide", SelectedRows, "")
                                    oProDataSource.SetValue("U_SecShape", SelectedRows, "")
                                    oProDataSource.SetValue("U_CutNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_JoinNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_JoinLgth", SelectedRows, "")
                                    oProDataSource.SetValue("U_ItemArea", SelectedRows, "")
                                    oProDataSource.SetValue("U_SowNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_AcTimes", SelectedRows, "")
                                    oProDataSource.SetValue("U_PolLgth", SelectedRows, "")
                                    oProDataSource.SetValue("U_PolNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_PuSdFace", SelectedRows, "")
                                    oProDataSource.SetValue("U_DrawFace", SelectedRows, "")
                                    oProDataSource.SetValue("U_DrawView", SelectedRows, "")
                                    oProDataSource.SetValue("U_Worklgth", SelectedRows, "")
                                    oProDataSource.SetValue("U_ByBitNum", SelectedRows, "")
                                    oProDataSource.SetValue("U_RollView", SelectedRows, "")
                                    oProDataSource.SetValue("U_DODCode", SelectedRows, "")
                                    oProDataSource.SetValue("U_PackLay", SelectedRows, "")
                                    oProDataSource.SetValue("U_PackNorm", SelectedRows, "")
                                    oProDataSource.SetValue("U_ScrView", SelectedRows, "")
                                    oProDataSource.SetValue("U_UpMold", SelectedRows, "")
                                    oProDataSource.SetValue("U_LowMold", SelectedRows, "")
                                    ' U_IsAss starts as N. When the quick-entry dialog reads the
                                    ' first line, N gives an AssTime of 0, while Y would copy
                                    ' U_STime into it.
                                    oProDataSource.SetValue("U_IsAss", SelectedRows, "N")
                                    oProDataSource.SetValue("U_Specoef", SelectedRows, "")
                                End If
                            Else
                                ' Same defaults as the branch above; a change to one list must be
                                ' made in the other as well.
                                oProDataSource.InsertRecord(SelectedRows)
                                ' In this branch the selected row lies above the last two, so the
                                ' insert is done without checking the last OPCode. Example: with 6
                                ' records and row 2 selected, the new record takes index 2 and
                                ' appears as row 3.
                                oProDataSource.SetValue("U_OPOrder", SelectedRows, "")
                                oProDataSource.SetValue("U_OPCode", SelectedRows, "")
                                oProDataSource.SetValue("U_OPName", SelectedRows, "")
                                oProDataSource.SetValue("U_HowMany", SelectedRows, "")
                                oProDataSource.SetValue("U_OPDesc", SelectedRows, "")
                                oProDataSource.SetValue("U_TestCont", SelectedRows, "")

                                oProDataSource.SetValue("U_Shift", SelectedRows, "")
                                oProDataSource.SetValue("U_TeamName", SelectedRows, "")
                                oProDataSource.SetValue("U_WCRes", SelectedRows, "")
                                oProDataSource.SetValue("U_WCResName", SelectedRows, "")
                                ' As in the other branch, STime starts at 0. Finally overwrites
                                ' only OPOrder and LineID, so every other default stays until the
                                ' user changes it.
                                oProDataSource.SetValue("U_STime", SelectedRows, 0)
                                oProDataSource.SetValue("U_OPType2", SelectedRows, "M")

                                oProDataSource.SetValue("U_NOPCode", SelectedRows, "")
                                oProDataSource.SetValue("U_Subcont", SelectedRows, "N")
                                oProDataSource.SetValue("U_CardCode", SelectedRows, "")
                                oProDataSource.SetValue("U_CardName", SelectedRows, "")
                                oProDataSource.SetValue("U_IsCheck", SelectedRows, "Y")
                                oProDataSource.SetValue("U_CheckDoc", SelectedRows, "Y")
                                oProDataSource.SetValue("U_CheckName", SelectedRows, "")
                                oProDataSource.SetValue("U_OPType", SelectedRows, "E")
                                oProDataSource.SetValue("U_SubRemark", SelectedRows, "")
                                oProDataSource.SetValue("U_OPTeam", SelectedRows, "")
                                oProDataSource.SetValue("U_PITTime", SelectedRows, 0)
                                oProDataSource.SetValue("U_SGLUTime", SelectedRows, 0)
                                oProDataSource.SetValue("U_WorkTime", SelectedRows, 0)
                                oProDataSource.SetValue("U_PTime", SelectedRows, 0)
                                oProDataSource.SetValue("U_AccMode", SelectedRows, "B")
                                oProDataSource.SetValue("U_TType", SelectedRows, "D")
                                oProDataSource.SetValue("U_SQty", SelectedRows, 1)
                                oProDataSource.SetValue("U_AccRate", SelectedRows, 0)
                                oProDataSource.SetValue("U_ToolNum", SelectedRows, "")
                                oProDataSource.SetValue("U_ROUTNum", SelectedRows, "")
                                oProDataSource.SetValue("U_BendNum", SelectedRows, "")
                                oProDataSource.SetValue("U_BendSide", SelectedRows, "")
                                oProDataSource.SetValue("U_SecShape", SelectedRows, "")
                                oProDataSource.SetValue("U_CutNum", SelectedRows, "")
                                oProDataSource.SetValue("U_JoinNum", SelectedRows, "")
                                oProDataSource.SetValue("U_JoinLgth", SelectedRows, "")
                                oProDataSource.SetValue("U_ItemArea", SelectedRows, "")
                                oProDataSource.SetValue("U_SowNum", SelectedRows, "")
                                oProDataSource.SetValue("U_AcTimes", SelectedRows, "")
                                oProDataSource.SetValue("U_PolLgth", SelectedRows, "")
                                oProDataSource.SetValue("U_PolNum", SelectedRows, "")
                                oProDataSource.SetValue("U_PuSdFace", SelectedRows, "")
                                oProDataSource.SetValue("U_DrawFace", SelectedRows, "")
                                oProDataSource.SetValue("U_DrawView", SelectedRows, "")
                                oProDataSource.SetValue("U_Worklgth", SelectedRows, "")
                                oProDataSource.SetValue("U_ByBitNum", SelectedRows, "")
                                oProDataSource.SetValue("U_RollView", SelectedRows, "")
                                oProDataSource.SetValue("U_DODCode", SelectedRows, "")
                                oProDataSource.SetValue("U_PackLay", SelectedRows, "")
                                oProDataSource.SetValue("U_PackNorm", SelectedRows, "")
                                oProDataSource.SetValue("U_ScrView", SelectedRows, "")
                                oProDataSource.SetValue("U_UpMold", SelectedRows, "")
                                oProDataSource.SetValue("U_LowMold", SelectedRows, "")
                                oProDataSource.SetValue("U_IsAss", SelectedRows, "N")
                                oProDataSource.SetValue("U_Specoef", SelectedRows, "")
                            End If
                        End If
                    Catch ex As Exception

                    Finally
                        ' index runs from 1 to Size while records are zero-based, so record index
                        ' − 1 receives position index. Example: with 4 records the loop writes the
                        ' orders 110 to 140 into records 0 to 3.
                        For index = 1 To oProDataSource.Size
                            ' This renumbering sits in Finally, so it runs even when nothing was
                            ' inserted or the insert threw. OPOrder becomes 100 + 10 × position:
                            ' rows 1, 2, 3 get 110, 120, 130, replacing any order typed by hand.
                            ' LineID gets the position itself.
                            oProDataSource.SetValue("U_OPOrder", index - 1, 100 + (index * 10))
                            oProDataSource.SetValue("LineID", index - 1, index)
                        Next

                        ' The reload after the renumbering is what puts both the inserted record
                        ' and the new orders on screen. Typed values come back from the data
                        ' source, which was flushed before the insert.
                        oRoutMatrix.LoadFromDataSource()
                        ' Focus goes back to the OPCode cell of the row that was selected, not to
                        ' the new row beneath it.
                        oRoutMatrix.Columns.Item("OPCode").Cells.Item(SelectedRows).Click(BoCellClickType.ct_Regular, 0)
                        ' Editing the lines of a saved record moves the form to update mode, so
                        ' that the OK button saves the change instead of only closing.
                        If oForm.Mode = BoFormMode.fm_OK_MODE Then
                            ' This runs in Finally, so pressing add-row on a saved record moves it
                            ' to update mode even when nothing was inserted.
                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                        ' Unfreezing in Finally keeps the form from staying frozen when the insert
                        ' throws; the exception itself is ignored.
                        oForm.Freeze(False)
                    End Try
                Else
                    ' Without a selected row nothing is inserted and the user is asked to select
                    ' one first.
                    SboApplication.SetStatusBarMessage("请先选中一行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                End If
            ElseIf oForm.PaneLevel = 2 Then '选中检验页
                ' The inspection pane follows the same insertion rule as the operation pane. Its
                ' rows are not renumbered, though, and the new line's LineId is left blank.
                oRoutMatrix = oForm.Items.Item("Matrix2").Specific
                ' The inspection grid is flushed for the same reason as Matrix1. Finally reloads
                ' it from @SJ_MMSROUT2 and would otherwise drop values that were typed but not yet
                ' flushed.
                oRoutMatrix.FlushToDataSource()
                Dim SelectedRows = 0
                For i = 1 To oRoutMatrix.VisualRowCount
                    If oRoutMatrix.IsRowSelected(i) = True Then
                        SelectedRows = i '最后一个选中的行
                    End If
                Next
                If SelectedRows > 0 Then
                    oProDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT2")
                    Try
                        ' As on pane 1, freezing starts inside Try and ends in Finally, so the
                        ' form is released on every path.
                        oForm.Freeze(True)

                        If oProDataSource.Size > 0 Then
                            ' The end-of-list rule matches pane 1 but reads U_OPCode of the last
                            ' @SJ_MMSROUT2 record. Example: with 3 records and a blank last one,
                            ' selecting row 2 or 3 adds nothing, while selecting row 1 inserts at
                            ' index 1.
                            If SelectedRows = oProDataSource.Size OrElse SelectedRows = oProDataSource.Size - 1 Then
                                If Trim(oProDataSource.GetValue("U_OPCode", oProDataSource.Size - 1)) <> "" Then
                                    oProDataSource.InsertRecord(SelectedRows)
                                    oProDataSource.SetValue("U_OPOrder", SelectedRows, "")
                                    oProDataSource.SetValue("U_OPCode", SelectedRows, "")
                                    oProDataSource.SetValue("U_OPName", SelectedRows, "")
                                    oProDataSource.SetValue("U_ACode", SelectedRows, "")
                                    oProDataSource.SetValue("U_PCode", SelectedRows, "")
                                    oProDataSource.SetValue("U_PName", SelectedRows, "")
                                    oProDataSource.SetValue("U_Unit", SelectedRows, "")
                                    oProDataSource.SetValue("U_Variable", SelectedRows, "")
                                    ' New inspection lines default U_ISDY to "Y"; the Else branch
                                    ' below repeats this list.
                                    oProDataSource.SetValue("U_ISDY", SelectedRows, "Y")
                                    oProDataSource.SetValue("U_Remark", SelectedRows, "")
                                    ' LineId is cleared rather than numbered. Pane 2 has no
                                    ' renumbering loop, so this value stays blank here.
                                    oProDataSource.SetValue("LineId", SelectedRows, "")


                                End If
                            Else
                                oProDataSource.InsertRecord(SelectedRows)
                                oProDataSource.SetValue("U_OPOrder", SelectedRows, "")
                                oProDataSource.SetValue("U_OPCode", SelectedRows, "")
                                oProDataSource.SetValue("U_OPName", SelectedRows, "")
                                oProDataSource.SetValue("U_ACode", SelectedRows, "")
                                oProDataSource.SetValue("U_PCode", SelectedRows, "")
                                oProDataSource.SetValue("U_PName", SelectedRows, "")
                                oProDataSource.SetValue("U_Unit", SelectedRows, "")
                                oProDataSource.SetValue("U_Variable", SelectedRows, "")
                                oProDataSource.SetValue("U_ISDY", SelectedRows, "Y")
                                oProDataSource.SetValue("U_Remark", SelectedRows, "")
                                oProDataSource.SetValue("LineId", SelectedRows, "")
                            End If
                        End If
                    Catch ex As Exception

                    Finally
                        ' Only the reload, refocus, mode change and unfreeze run here. OPOrder in
                        ' Matrix2 is left as entered, because Copy2 fills it with the order of the
                        ' operation that each inspection line belongs to.
                        oRoutMatrix.LoadFromDataSource()
                        oRoutMatrix.Columns.Item("OPCode").Cells.Item(SelectedRows).Click(BoCellClickType.ct_Regular, 0)
                        ' As on pane 1, the form goes to update mode even when no record was
                        ' inserted.
                        If oForm.Mode = BoFormMode.fm_OK_MODE Then
                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                        oForm.Freeze(False)
                    End Try
                Else
                    SboApplication.SetStatusBarMessage("请先选中一行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                End If
            Else

            End If
        Else

        End If
    End Sub
    ''' <summary>
    ''' Deletes an operation line. It confirms before the action, then tidies and renumbers Matrix1
    ''' after it.
    ''' </summary>
    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Both phases fetch Matrix1, though only the after phase uses it; the before phase only
        ' asks for confirmation.
        oForm = MMS.SboApplication.Forms.ActiveForm
        Dim oProMatrix As SAPbouiCOM.Matrix
        oProMatrix = oForm.Items.Item("Matrix1").Specific
        ' Set_MsgBox receives both the Chinese and the English prompt and button captions together
        ' with SBOLanguage, and a False result is treated as No.
        If pVal.BeforeAction = True Then
            ' Asked before the system deletes the row; answering No clears BubbleEvent, which
            ' cancels the delete.
            If Not Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                BubbleEvent = False
                Exit Sub
            End If
        Else
            ' Trailing lines with an empty OPCode are removed and one blank entry row is kept.
            ' This always works on Matrix1 and @SJ_MMSROUT, whichever pane is showing. Every row
            ' is then renumbered 110, 120, … with LineId 1, 2, ….
            Menu_Del_MatRow("@SJ_MMSROUT", "Matrix1", oForm, "U_OPCode", "", "", "")
            ' VisualRowCount includes the blank entry row that Menu_Del_MatRow keeps, so that row
            ' is numbered as well. Example: after one of four coded rows is deleted, the three
            ' coded rows and the blank row get 110, 120, 130 and 140.
            For i = 1 To oProMatrix.VisualRowCount
                ' SetCellWithoutValidation writes the cell without raising a validate event for
                ' it.
                oProMatrix.SetCellWithoutValidation(i, "OPOrder", 100 + (i * 10))
                ' LineId is written through the cell's edit text, while OPOrder goes through
                ' SetCellWithoutValidation. The integer i is converted to text on assignment.
                oProMatrix.Columns.Item("LineId").Cells.Item(i).Specific.string = i
            Next
        End If
    End Sub
#End Region
#End Region
    ''' <summary>
    ''' Event types with empty cases, and any not listed, are ignored.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Every event type reaches this Select in both phases, and each handler checks
        ' BeforeAction itself. Only the click, choose-from-list, link, combo and item-pressed
        ' handlers get BubbleEvent, so the focus, validate and resize handling can never cancel an
        ' event.
        Select Case pVal.EventType
            Case BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_CHOOSE_FROM_LIST
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_GOT_FOCUS
                Item_Got_Focus(FormUID, pVal)
            Case BoEventTypes.et_VALIDATE
                Item_VALIDATE(FormUID, pVal)
            Case BoEventTypes.et_FORM_RESIZE
                Item_FORM_RESIZE(FormUID, pVal)
            Case BoEventTypes.et_MATRIX_LINK_PRESSED
                Item_MATRIX_LINK_PRESSED(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_COMBO_SELECT
                Item_COMBO_SELECT(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_ITEM_PRESSED
                Item_ITEM_PRESSED(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_KEY_DOWN
            Case BoEventTypes.et_LOST_FOCUS
            Case BoEventTypes.et_DOUBLE_CLICK
            Case BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

        End Select

    End Sub

    ''' <summary>
    ''' The print layout key is the trimmed routing code. If reading it fails, the key is left
    ''' unset.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        ' The layout key is read from the active form, which this handler takes to be the routing
        ' form. The BOInfo passed in is changed in place.
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.ActiveForm
        Try
            ' Trim removes surrounding spaces, so a code typed with trailing blanks still yields
            ' the same layout key.
            BOInfo.LayoutKey = Trim(oForm.Items.Item("RTCode").Specific.string)
        Catch ex As Exception

        End Try

    End Sub
#Region " Subs "
#Region "ChooseFromList事件"
    ''' <summary>
    ''' Choose-from-list handling runs only after the action. Each cell is filled in its own Try, so
    ''' a value missing from the chosen record skips only that cell. Any choose-from-list on this
    ''' form moves a saved record from OK mode to update mode.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' The form is looked up by FormUID rather than as the active form, so it does not matter
        ' that the list dialog may still be in front.
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        Dim oProDataSource As SAPbouiCOM.DBDataSource
        oProDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
        ' Nothing is changed before the action, so the list opens with its normal conditions.
        If pVal.BeforeAction = False Then
            ' On the inspection pane, choosing an operation fills only its code, name and ACode.
            If pVal.ItemUID = "Matrix2" Then
                Dim oMatrix As SAPbouiCOM.Matrix
                oMatrix = oForm.Items.Item("Matrix2").Specific
                If pVal.ColUID = "OPCode" Then
                    Try
                        ' Matrix2 takes only three cells from the chosen operation. Unlike Matrix1
                        ' below, no row is appended, nothing is renumbered and no cells are
                        ' cleared.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "ACode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ACode", 0))
                    Catch ex As Exception

                    End Try
                End If

            End If
            If pVal.ItemUID = "Matrix1" Then
                Dim oMatrix As SAPbouiCOM.Matrix
                oMatrix = oForm.Items.Item("Matrix1").Specific
                ' Choosing an operation on Matrix1 copies its defaults from the chosen operation
                ' record into the row: time, resource, team, vendor, inspection template and
                ' remark.
                If pVal.ColUID = "OPCode" Then
                    Try
                        ' OPCode is written without validation, so Item_VALIDATE does not run its
                        ' add-row step for this change. The Finally block further down appends the
                        ' blank entry row itself.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        ' STime is set to 1 here, but the clearing block below sets it blank
                        ' again, so the chosen operation never leaves a time of 1 in the row.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "STime", "1")
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "ACode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ACode", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPDesc", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPDesc", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "WCRes", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WCRes", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "WCResName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WCResName", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "Shift", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Shift", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        ' LossRate is copied and not cleared later, so the operation's loss rate
                        ' stays in the row.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "LossRate", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LossRate", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "TeamName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_TeamName", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "Subcont", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Subcont", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CardCode", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CardName", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "IsCheck", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_IsCheck", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "IsFC", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_IsFC", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        ' CheckDoc receives U_QCTemp from the chosen operation, and the same value
                        ' drives the CheckName lookup that follows.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CheckDoc", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_QCTemp", 0))
                    Catch ex As Exception

                    End Try
                    ' U_QCTemp holds a DocEntry of @SJ_MMSMMTS, and CheckName is looked up by it.
                    ' When nothing matches, CheckName keeps its current value.
                    If Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_QCTemp", 0)) <> "" Then
                        Dim strSql As String
                        ' Replace doubles any single quote in the value, so a quote cannot close
                        ' the string literal early. The other queries here that are built from
                        ' form values do the same.
                        strSql = "Select U_CheckName From [@SJ_MMSMMTS] U_CheckName WHERE DocEntry = '" & Replace(Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_QCTemp", 0)), "'", "''") & "' "
                        ' RecordSet is shared, so this lookup replaces whatever an earlier query
                        ' left in it.
                        RecordSet = PublicClass.PublicFun.RecordSet(strSql, Connection, "")
                        If RecordSet.Length > 0 Then
                            Try
                                ' Only the first column of the first returned row is used.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "CheckName", Trim(RecordSet(0)(0)))
                            Catch ex As Exception

                            End Try
                        End If

                    End If
                    Try
                        ' OPTeam is one of the three values that the quick-entry dialog checks
                        ' before it opens its fields, together with the team code and the
                        ' operation code.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPTeam", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPTeam", 0))
                    Catch ex As Exception

                    End Try

                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "SubRemark", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0))
                    Catch ex As Exception

                    End Try

                    ' This block runs after the copied values, so every cell listed here ends up
                    ' blank or 0, whatever was copied into it above.
                    Try
                        ' Net effect of copying and then clearing: ACode, WCRes, WCResName, Shift,
                        ' LossRate, TeamName, Subcont, CardCode, CardName, IsCheck, IsFC,
                        ' CheckDoc, CheckName, OPTeam and SubRemark keep the chosen operation's
                        ' values, while OPDesc and STime do not.
                        oForm.Freeze(True)
                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPDesc", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PITTime", "")

                        oMatrix.SetCellWithoutValidation(pVal.Row, "STime", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "ToolNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "ROUTNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "BendNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CutNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "JoinNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "JoinLgth", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "SowNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PolLgth", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PolNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PuSdFace", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "AcTimes", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "DrawFace", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "DrawView", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "Worklgth", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "ByBitNum", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "DODCode", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PackLay", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "SecShape", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PackNorm", "")
                        ' PTime becomes 0. If the copied Subcont marks the row as subcontracted,
                        ' the save check then refuses it until a nonzero preparation time is
                        ' entered.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "PTime", 0)
                        oMatrix.SetCellWithoutValidation(pVal.Row, "AccRate", 0)
                        oMatrix.SetCellWithoutValidation(pVal.Row, "TestCont", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "UpMold", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "LowMold", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "Specoef", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "ScrView", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "RollView", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "BendSide", "")
                        oMatrix.SetCellWithoutValidation(pVal.Row, "DODCode", "")
                    Catch ex As Exception

                    Finally
                        ' This inner Try sits in Finally, so the entry row is appended and the
                        ' rows are renumbered even when clearing cells above threw. Its own
                        ' failure is ignored, so Freeze(False) still runs.
                        Try
                            ' A fresh row is appended only when the bottom row has an OPCode, so
                            ' exactly one blank entry row stays below the last chosen operation.
                            If oMatrix.Columns.Item("OPCode").Cells.Item(oMatrix.VisualRowCount).Specific.string <> "" Then
                                ' AddRow(1, -1) appends one row after the last one. That row then
                                ' becomes VisualRowCount, which is why every cell write below
                                ' addresses that index.
                                oMatrix.AddRow(1, -1)
                                ' Each cell of the appended row is blanked, so nothing chosen for
                                ' the row above carries into it.
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "OPCode", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "OPCode", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "OPName", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "OPDesc", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "WCRes", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "WCResName", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "Shift", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "TeamName", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "Subcont", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "CardCode", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "CardName", "")
                                ' CheckDoc and CheckName, which the chosen row received from
                                ' U_QCTemp, are cleared in the new row, so the next operation
                                ' starts without a template.
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "CheckDoc", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "CheckName", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "OPTeam", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "SubRemark", "")

                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "OPDesc", "")
                                ' Unlike the clearing of the chosen row, the new row gets 0 rather
                                ' than blank for PITTime and STime. PTime and AccRate are 0 in
                                ' both places.
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PITTime", 0)

                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "STime", 0)
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "ToolNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "ROUTNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "BendNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "CutNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "JoinNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "JoinLgth", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "SowNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PolLgth", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PolNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PuSdFace", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "AcTimes", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "DrawFace", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "DrawView", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "Worklgth", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "ByBitNum", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "DODCode", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PackLay", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "SecShape", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PackNorm", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "PTime", 0)
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "AccRate", 0)
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "TestCont", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "UpMold", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "LowMold", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "Specoef", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "ScrView", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "RollView", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "BendSide", "")
                                oMatrix.SetCellWithoutValidation(oMatrix.VisualRowCount, "DODCode", "")
                            End If

                            For index = 1 To oMatrix.VisualRowCount
                                ' Same numbering as after an inserted row: 110, 120, 130, … and
                                ' LineId 1, 2, 3, ….
                                oMatrix.SetCellWithoutValidation(index, "OPOrder", 100 + (index * 10))
                                oMatrix.Columns.Item("LineId").Cells.Item(index).Specific.string = index
                            Next
                            ' The click returns focus to the row just chosen, not to the appended
                            ' entry row.
                            oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular, 0)
                        Catch ex As Exception

                        End Try
                        ' Unfreezing sits in Finally, so the form is released even when filling or
                        ' appending fails.
                        oForm.Freeze(False)
                    End Try
                ElseIf pVal.ColUID = "CardCode" Then
                    Try
                        ' This list supplies CardCode and CardName. They fill the vendor cells
                        ' that the save check requires on subcontracted lines.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0))
                    Catch ex As Exception

                    End Try
                ElseIf pVal.ColUID = "WCRes" Then
                    Try
                        ' The resource list supplies Code and Name. The same WCRes value is what
                        ' the link handler later looks up in @SJ_MMSWCGP.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "WCRes", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                    Catch ex As Exception

                    End Try
                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "WCResName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                    Catch ex As Exception

                    End Try
                ElseIf pVal.ColUID = "CheckDoc" Then
                    Try
                        ' DocEntry and U_CheckName come from the template list, and the link
                        ' handler opens the template by that same DocEntry.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CheckDoc", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0))
                    Catch ex As Exception

                    End Try

                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "CheckName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CheckName", 0))
                    Catch ex As Exception

                    End Try
                ElseIf pVal.ColUID = "Shift" Then
                    Try
                        ' Shift and TeamName are filled from one chosen record. The quick-entry
                        ' dialog later reads them from the first line as TeamCode and TeamName.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "Shift", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                    Catch ex As Exception

                    End Try

                    Try
                        oMatrix.SetCellWithoutValidation(pVal.Row, "TeamName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                    Catch ex As Exception

                    End Try
                ElseIf pVal.ColUID = "DODCode" Then
                    Try
                        ' Only DODCode is set; no name cell goes with it.
                        oMatrix.SetCellWithoutValidation(pVal.Row, "DODCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                    Catch ex As Exception

                    End Try
                End If
            ElseIf pVal.ItemUID = "ItemCode" Then
                Try
                    ' The item code is written to the header field first, and every lookup below
                    ' reads it back from that field.
                    oForm.Items.Item("ItemCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception

                End Try
                ' Clearing ItemCode also clears ItemName.
                If oForm.Items.Item("ItemCode").Specific.string <> "" Then
                    Dim strSql As String
                    ' ISNULL makes a missing name come back as an empty string rather than null.
                    strSql = "select Isnull(ItemName,'') From OITM where ItemCode = '" & Replace(oForm.Items.Item("ItemCode").Specific.string, "'", "''") & "'"
                    RecordSet = PublicClass.PublicFun.RecordSet(strSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        Try
                            ' The Try keeps a failure to write ItemName from stopping the BOM
                            ' lookup and the RTCode step below.
                            oForm.Items.Item("ItemName").Specific.string = RecordSet(0)(0)
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    oForm.Items.Item("ItemName").Specific.string = ""
                End If
                Dim strSql2 As String
                ' If the item has several BOM codes, only the first row returned is used, and the
                ' query has no ORDER BY. With no BOM code, BOMVer keeps its current value.
                strSql2 = " select distinct Isnull(U_BOMCode,'') U_BOMCode  from [@SJ_MMSBOMC] " & _
                " where u_prdcode = '" & Replace(oForm.Items.Item(pVal.ItemUID).Specific.string, "'", "''") & "'   "
                RecordSet = PublicClass.PublicFun.RecordSet(strSql2, Connection, "")
                If RecordSet.Length > 0 Then
                    ' The BOM code is read by its column alias U_BOMCode from the first returned
                    ' row.
                    oForm.Items.Item("BOMVer").Specific.string = RecordSet(0)("U_BOMCode")
                End If


                Try
                    ' The Try keeps a failure in deriving RTCode from stopping the mode change
                    ' that follows.
                    If Trim(oForm.Items.Item("ItemCode").Specific.string) <> "" Then
                        ' RTCode is always derived from the item and replaces any existing value:
                        ' item "A100" gives routing "A100V1".
                        oForm.Items.Item("RTCode").Specific.string = Trim(oForm.Items.Item("ItemCode").Specific.string) & "V1"
                    End If
                Catch ex As Exception

                End Try
            End If
            If oForm.Mode = BoFormMode.fm_OK_MODE Then
                oForm.Mode = BoFormMode.fm_UPDATE_MODE
            End If
        End If
    End Sub
#End Region

#Region "单击事件"
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        Dim qrStr As String
        Dim oMatrix As SAPbouiCOM.Matrix
        ' Matrix1 is fetched for every click, whichever item was clicked. The save checks and the
        ' quick-entry dialog both use this reference.
        oMatrix = oForm.Items.Item("Matrix1").Specific
        ''=================================================================================================
        Try
            ' Once this form has opened a child dialog, its UID is a key in Form_ModuleHas that
            ' maps to the child's UID. Clicks on this form are then cancelled and the child is
            ' brought to the front. The rest of this handler still runs.
            If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then '判断窗体是调用的
                BubbleEvent = False '如果调用的话，那么就阻止事件，且跳回调用窗体
                ' The child's UID is stored in the map as an object, so it is converted with
                ' ToString before the child form is fetched and brought to the front.
                MMS.SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString()).Select()
            End If
            If pVal.BeforeAction = False Then
                '控制条件：按钮不同区域的选项卡切换
                If pVal.ItemUID = "F1" Then
                    ' F1 and F2 switch between the operation pane and the inspection pane.
                    oForm.PaneLevel = 1
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "F2" Then
                    oForm.PaneLevel = 2
                ElseIf pVal.ItemUID = "Copy2" Then '复制工序检验
                    ' dtwl receives one DataRow for each pair of operation and parameter line that
                    ' the join below returns.
                    Dim dtwl As DataRow()
                    ' Keep the line breaks in this query. The commented-out column line starts
                    ' with "--", and SQL Server ignores everything after it up to the next line
                    ' break. Without the vbCrLf that ends that line, the 说明 column and the FROM
                    ' clause would become part of the comment.
                    qrStr = " select isnull(t0.U_OPOrder,'') 工序序号,isnull(t0.U_OPCode,'') 工序代码,isnull(t0.U_OPName,'') 工序名称,isnull(t0.U_ACode,'') 工序大类," & vbCrLf & _
                            vbTab & "                            isnull(t1.U_PCode,'') 工艺参数代码,isnull(t1.U_PName,'') 工艺参数名称,isnull(t1.U_Unit,'') 单位,isnull(t1.U_Variable,'') 单位值," & vbCrLf & _
                            vbTab & "                            --isnull(t1.U_Variable2,'') 单位值2,isnull(t1.U_Variable3,'') 单位值3,isnull(t1.U_Variable4,'') 单位值4,isnull(t1.U_Variable5,'') 单位值5," & vbCrLf & _
                            "                                isnull(t1.U_Remark,'') 说明" & vbCrLf & _
                            "                            from [@SJ_MMSROUT] t0 inner join [@SJ_MMSOPRE1] t1 on t0.U_OPCode=t1.Code" & vbCrLf & _
                            "                            where t0.Code='" & Replace(oForm.Items.Item("RTCode").Specific.string, "'", "''") & "' " & vbLf & _
                            " order by t0.U_OPOrder,t1.LineId     "
                    ' The rows come from the saved routing with this RTCode, not from the grid.
                    ' Unsaved changes to Matrix1 are therefore not reflected. Each operation
                    ' yields one row per parameter line in @SJ_MMSOPRE1, ordered by OPOrder and
                    ' then LineId.
                    dtwl = PublicClass.PublicFun.Get_DataRow(qrStr, Connection, "")
                    ' If filling throws, the Catch unfreezes at once. The Freeze(False) after the
                    ' mode check runs as well, so the form is released on both paths.
                    Try
                        If dtwl.Length > 0 Then
                            Dim matrix2 As SAPbouiCOM.Matrix
                            Dim DBS_PR2 As SAPbouiCOM.DBDataSource
                            oForm.Freeze(True)
                            matrix2 = oForm.Items.Item("Matrix2").Specific
                            ' The grid and its data source are both emptied, so no old inspection
                            ' line survives in either.
                            matrix2.Clear()
                            ' Existing inspection lines are removed before the new ones go in, so
                            ' Copy2 replaces the grid rather than adding to it. This happens only
                            ' when the query returns rows; with no rows the grid is left as it
                            ' was.
                            DBS_PR2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT2")
                            ' After Clear the data source holds no records, so inserting at index
                            ' 0, 1, 2 … builds the list from the start.
                            DBS_PR2.Clear()
                            For index As Integer = 0 To dtwl.Length - 1
                                ' Records are inserted at increasing indexes, so they keep the
                                ' query's order: by operation order, then by parameter LineId.
                                DBS_PR2.InsertRecord(index)
                                ' Each value is trimmed before it is stored in the data source.
                                DBS_PR2.SetValue("U_OPOrder", index, Trim(dtwl(index).Item("工序序号")))
                                DBS_PR2.SetValue("U_OPCode", index, Trim(dtwl(index).Item("工序代码")))
                                DBS_PR2.SetValue("U_OPName", index, Trim(dtwl(index).Item("工序名称")))
                                DBS_PR2.SetValue("U_ACode", index, Trim(dtwl(index).Item("工序大类")))
                                DBS_PR2.SetValue("U_PCode", index, Trim(dtwl(index).Item("工艺参数代码")))
                                DBS_PR2.SetValue("U_PName", index, Trim(dtwl(index).Item("工艺参数名称")))
                                DBS_PR2.SetValue("U_Unit", index, Trim(dtwl(index).Item("单位")))
                                DBS_PR2.SetValue("U_Variable", index, Trim(dtwl(index).Item("单位值")))
                                DBS_PR2.SetValue("U_Remark", index, Trim(dtwl(index).Item("说明")))
                                ' The grid is reloaded inside the loop, after each record, and
                                ' only the state after the last pass remains on screen.
                                matrix2.LoadFromDataSource()
                            Next

                        Else
                            ' The final argument False shows this as a non-error message, and the
                            ' existing inspection lines stay in place.
                            SboApplication.SetStatusBarMessage("当前工艺代码所选工序没有工艺参数!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    Catch ex As Exception
                        oForm.Freeze(False)
                    End Try
                    ' The form moves to update mode even when the query returned nothing and the
                    ' grid is unchanged.
                    If oForm.Mode = BoFormMode.fm_OK_MODE Then
                        oForm.Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                    oForm.Freeze(False)
                End If
            End If
            '==================================================================================================
            Select Case pVal.ItemUID
                ' The save checks run before the action. Any failure shows a message, focuses the
                ' offending cell, clears BubbleEvent and stops, so nothing is written.
                Case "1" '添加 
                    ' All checks run only before the action. After it, Item_ITEM_PRESSED handles
                    ' the result of the save.
                    If pVal.BeforeAction = True Then
                        oMatrix = oForm.Items.Item("Matrix1").Specific
                        ' WL_XL is clicked before any check, so the click happens even when the
                        ' save is later refused.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '重建序列
                        ' In OK or find mode none of these cleanups or checks run, and pressing
                        ' the button goes straight through.
                        If oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                            ' This runs before the row checks below, which reject every row whose
                            ' OPCode is empty. Matrix2 is handled before Matrix1.
                            Menu_Del_MatErrRow("Matrix2", "@SJ_MMSROUT2", oForm, "U_OPCode", "", "", "")
                            Menu_Del_MatErrRow("Matrix1", "@SJ_MMSROUT", oForm, "U_OPCode", "", "", "")
                            '主数据
                            If Trim(oForm.Items.Item("RTCode").Specific.string) = "" Then
                                ' Header checks come before row checks, and the first failure
                                ' found is the only one reported.
                                SboApplication.SetStatusBarMessage("工艺代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub '保存失败后，后面代码不进行
                            End If
                            ' ItemCode is checked after RTCode. A missing routing code is
                            ' therefore reported first even when both are blank.
                            If Trim(oForm.Items.Item("ItemCode").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("物料代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub '保存失败后，后面代码不进行
                            End If

                            '主明细
                            If oMatrix.VisualRowCount = 0 Then
                                SboApplication.SetStatusBarMessage("请维护工序信息!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub '保存失败后，后面代码不进行
                            End If
                            If oMatrix.VisualRowCount > 0 Then
                                oMatrix = oForm.Items.Item("Matrix1").Specific
                                ' The row count is read once before the loop; no row is added or
                                ' removed inside it.
                                Dim iRowCount As Integer = oMatrix.VisualRowCount
                                For index = 1 To iRowCount
                                    ' The blank entry row has no OPCode, so the save would stop
                                    ' here if the cleanup above had left it in place.
                                    If Trim(oMatrix.Columns.Item("OPCode").Cells.Item(index).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("请维护工序信息!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        ' Clicking the offending cell puts the cursor where the
                                        ' user has to correct it.
                                        oMatrix.Columns.Item("OPCode").Cells.Item(index).Click(BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub '保存失败后，后面代码不进行
                                    End If
                                    ' OPOrder is compared as a number, so "0" and "0.00" both
                                    ' count as zero.
                                    If Trim(oMatrix.Columns.Item("OPOrder").Cells.Item(index).Specific.string) = "" OrElse Trim(oMatrix.Columns.Item("OPOrder").Cells.Item(index).Specific.string) = 0 Then
                                        SboApplication.SetStatusBarMessage("工序序号不能为空或者0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("OPOrder").Cells.Item(index).Click(BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub '保存失败后，后面代码不进行
                                    End If
                                    ' A zero standard time is accepted only on subcontracted rows.
                                    ' Subcontracted rows must instead carry a default vendor and a
                                    ' nonzero preparation time.
                                    If CDbl(oMatrix.Columns.Item("STime").Cells.Item(index).Specific.string) = 0 Then
                                        ' Example: STime 0 with Subcont unchecked is refused here.
                                        ' STime 0 with Subcont checked, a vendor and PTime 2
                                        ' passes all three checks.
                                        If Not oMatrix.Columns.Item("Subcont").Cells.Item(index).Specific.Checked Then '如果委外了就不需要维护标准工时
                                            SboApplication.SetStatusBarMessage("标准工时不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix.Columns.Item("STime").Cells.Item(index).Click(BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If
                                    ' The two checks below apply to every subcontracted row,
                                    ' whatever its STime.
                                    If oMatrix.Columns.Item("Subcont").Cells.Item(index).Specific.Checked Then '检测是否委外（选中为：true 未选中为：false）
                                        If Trim(oMatrix.Columns.Item("CardCode").Cells.Item(index).Specific.string) = "" Then
                                            SboApplication.SetStatusBarMessage("委外工序必须维护默认供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix.Columns.Item("CardCode").Cells.Item(index).Click(BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        If oMatrix.Columns.Item("Subcont").Cells.Item(index).Specific.Checked = True Then
                                            ' CDbl turns the PTime text into a number, so 0 and
                                            ' 0.00 both count as zero.
                                            If CDbl(oMatrix.Columns.Item("PTime").Cells.Item(index).Specific.string) = 0 Then
                                                SboApplication.SetStatusBarMessage("委外工序准备工时不允许为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMatrix.Columns.Item("PTime").Cells.Item(index).Click(BoCellClickType.ct_Regular, 0)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If


                                        End If
                                    End If
                                Next
                            End If
                            ' In add mode, Code is blanked on every line record of @SJ_MMSROUT and
                            ' of @SJ_MMSROUT1 before the add. The grid is flushed first so typed
                            ' values survive the reload, and WL_XL is clicked again afterwards.
                            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                                ' Only add mode reaches this block; in update mode the lines keep
                                ' their Code.
                                Dim oProDataSource As SAPbouiCOM.DBDataSource
                                Dim oResDataSource As SAPbouiCOM.DBDataSource
                                oProDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
                                ' @SJ_MMSROUT1 is blanked alongside the operation lines; no grid
                                ' in this class is flushed or reloaded for it.
                                oResDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT1")
                                oMatrix.FlushToDataSource()
                                ' With an empty data source the loop runs zero times.
                                For idx = 0 To oProDataSource.Size - 1
                                    ' Code links each line to its routing; the copy queries in
                                    ' this class select lines by that column.
                                    oProDataSource.SetValue("Code", idx, "")
                                Next
                                For idy = 0 To oResDataSource.Size - 1
                                    oResDataSource.SetValue("Code", idy, "")
                                Next
                                ' The reload shows the flushed values again after the Code
                                ' changes.
                                oMatrix.LoadFromDataSource()
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '重建序列
                            End If
                        End If
                    End If

                ' Returns to the operation pane and makes Matrix1 the matrix used by the form
                ' settings.
                Case "hl1"
                    ' Handled only after the action, so the click itself is never cancelled.
                    If pVal.BeforeAction = False Then
                        oForm.Freeze(True)
                        oForm.PaneLevel = 1
                        ' Settings.MatrixUID selects the grid that the form settings refer to;
                        ' here it is always Matrix1.
                        oForm.Settings.MatrixUID = "Matrix1"
                        oForm.Freeze(False)
                    End If
                ' Copying is allowed only from a saved record shown in OK mode; in any other mode
                ' the click is cancelled.
                Case "COPY" '复制基础数据
                    If pVal.BeforeAction = True Then
                        If oForm.Mode = BoFormMode.fm_OK_MODE Then
                            ' The copy runs before the action and may clear BubbleEvent itself,
                            ' which cancels the COPY click when nothing could be copied.
                            Copy_CurrentData(oForm, BubbleEvent)
                        Else
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If

                    End If
                Case "CEntry"
                    ' Before the action only the mode and ItemCode are checked; the dialog is
                    ' opened after the action.
                    If pVal.BeforeAction = True Then
                        ' Find mode is excluded: the dialog needs a record in OK, add or update
                        ' mode, plus an ItemCode.
                        If oForm.Mode <> BoFormMode.fm_OK_MODE AndAlso oForm.Mode <> BoFormMode.fm_ADD_MODE AndAlso oForm.Mode <> BoFormMode.fm_UPDATE_MODE Then
                            ' Find mode, and any other mode not listed, cancels the click with no
                            ' message.
                            BubbleEvent = False
                            Exit Sub
                        End If
                        '检查必填字段
                        If Trim(oForm.Items.Item("ItemCode").Specific.string) = "" Then
                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 物料代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                    Else
                        ' The data source is fetched only after the action, once the checks above
                        ' have passed.
                        Dim oProDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")

                        ' With no operation rows, the press does nothing after the action.
                        If oMatrix.VisualRowCount > 0 Then
                            ' Flushing first makes record 0 hold what is typed in the grid,
                            ' because every value below is read from the data source, not from the
                            ' cells.
                            oMatrix.FlushToDataSource()
                            Dim oClickForm As SAPbouiCOM.Form
                            ' The dialog layout is the embedded resource with exactly this name.
                            ' If no resource has this name, the stream is Nothing.
                            oClickForm = PublicClass.PublicFun.FormCreate(MMS.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.标准工时便捷录入.xml"), MMS.FormCount, MMS_INIT.sTitleKeyName)
                            ' Registers parent to child in Form_ModuleHas and child to parent in
                            ' Module_FormModuleHas. The first map is what makes Item_Click block
                            ' clicks on this form. Registration comes before the checks below, so
                            ' the dialog stays open and registered even when those checks fail.
                            MMS.Form_ModuleHas.Add(pVal.FormUID, oClickForm.UniqueID) '将调用者加入列表
                            ' Module_FormModuleHas maps the dialog back to this form. Together the
                            ' two entries tie parent and child in both directions.
                            MMS.Module_FormModuleHas.Add(oClickForm.UniqueID, pVal.FormUID)
                            Dim Scode As String = ""
                            Try
                                ' The dialog is frozen while its user data sources are filled, and
                                ' Finally unfreezes it on every path.
                                oClickForm.Freeze(True)

                                ' Every value below is read from record 0 of @SJ_MMSROUT, the
                                ' first operation line, whichever row is current.
                                oClickForm.DataSources.UserDataSources.Item("TeamCode").Value = oProDataSource.GetValue("U_Shift", 0)
                                oClickForm.DataSources.UserDataSources.Item("TeamName").Value = oProDataSource.GetValue("U_TeamName", 0)
                                oClickForm.DataSources.UserDataSources.Item("ProCode").Value = oProDataSource.GetValue("U_OPCode", 0)
                                oClickForm.DataSources.UserDataSources.Item("ProName").Value = oProDataSource.GetValue("U_OPName", 0)
                                oClickForm.DataSources.UserDataSources.Item("OPOrder").Value = oProDataSource.GetValue("U_OPOrder", 0)

                                oClickForm.DataSources.UserDataSources.Item("ProDesc").Value = oProDataSource.GetValue("U_OPDesc", 0)
                                oClickForm.DataSources.UserDataSources.Item("NormTime").Value = oProDataSource.GetValue("U_STime", 0)
                                oClickForm.DataSources.UserDataSources.Item("WorkTime").Value = oProDataSource.GetValue("U_WorkTime", 0)
                                oClickForm.DataSources.UserDataSources.Item("SGLUTime").Value = oProDataSource.GetValue("U_SGLUTime", 0)
                                oClickForm.DataSources.UserDataSources.Item("PlanTime").Value = oProDataSource.GetValue("U_PTime", 0)

                                ' Example: U_STime 2.5 with U_IsAss Y gives an AssTime of 2.5; any
                                ' other U_IsAss gives 0.
                                If Trim(oProDataSource.GetValue("U_IsAss", 0)) = "Y" Then
                                    oClickForm.DataSources.UserDataSources.Item("AssTime").Value = oProDataSource.GetValue("U_STime", 0) '作为计时工序时，非机器时常默认为机器时常
                                Else
                                    oClickForm.DataSources.UserDataSources.Item("AssTime").Value = 0 '作为非主工序时，非机器时常默认为0
                                End If

                                ' RowNum is always 1, which matches record 0, the first grid row,
                                ' being the one read.
                                oClickForm.DataSources.UserDataSources.Item("RowNum").Value = 1
                                oClickForm.DataSources.UserDataSources.Item("McCode").Value = oProDataSource.GetValue("U_WCRes", 0)
                                oClickForm.DataSources.UserDataSources.Item("McName").Value = oProDataSource.GetValue("U_WCResName", 0)
                                oClickForm.DataSources.UserDataSources.Item("PITTime").Value = oProDataSource.GetValue("U_PITTime", 0)
                                oClickForm.DataSources.UserDataSources.Item("Remark").Value = oProDataSource.GetValue("U_SubRemark", 0)

                                oClickForm.DataSources.UserDataSources.Item("ToolNum").Value = oProDataSource.GetValue("U_ToolNum", 0)
                                oClickForm.DataSources.UserDataSources.Item("ROUTNum").Value = oProDataSource.GetValue("U_ROUTNum", 0)

                                ' A blank or "0" bend count defaults to 1; a blank bend side
                                ' defaults to "A".
                                If Trim(IIf(Trim(oProDataSource.GetValue("U_BendNum", 0)) = "0", "", oProDataSource.GetValue("U_BendNum", 0))) = "" Then
                                    ' Example: a U_BendNum of "0" or blank gives 1; a value of "3"
                                    ' is passed on trimmed as "3".
                                    oClickForm.DataSources.UserDataSources.Item("BendNum").Value = 1
                                Else
                                    oClickForm.DataSources.UserDataSources.Item("BendNum").Value = Trim(oProDataSource.GetValue("U_BendNum", 0))
                                End If
                                If Trim(oProDataSource.GetValue("U_BendSide", 0)) = "" Then
                                    oClickForm.DataSources.UserDataSources.Item("BendSide").Value = "A"
                                Else
                                    oClickForm.DataSources.UserDataSources.Item("BendSide").Value = Trim(oProDataSource.GetValue("U_BendSide", 0))
                                End If


                                oClickForm.DataSources.UserDataSources.Item("CutNum").Value = oProDataSource.GetValue("U_CutNum", 0)
                                oClickForm.DataSources.UserDataSources.Item("JoinNum").Value = oProDataSource.GetValue("U_JoinNum", 0)
                                oClickForm.DataSources.UserDataSources.Item("JoinLgth").Value = oProDataSource.GetValue("U_JoinLgth", 0)

                                oClickForm.DataSources.UserDataSources.Item("SowNum").Value = oProDataSource.GetValue("U_SowNum", 0)
                                oClickForm.DataSources.UserDataSources.Item("PolLgth").Value = oProDataSource.GetValue("U_PolLgth", 0)
                                oClickForm.DataSources.UserDataSources.Item("PolNum").Value = oProDataSource.GetValue("U_PolNum", 0)
                                oClickForm.DataSources.UserDataSources.Item("PuSdFace").Value = oProDataSource.GetValue("U_PuSdFace", 0)
                                oClickForm.DataSources.UserDataSources.Item("AcTimes").Value = oProDataSource.GetValue("U_AcTimes", 0)

                                oClickForm.DataSources.UserDataSources.Item("OPTeam").Value = oProDataSource.GetValue("U_OPTeam", 0)
                                oClickForm.DataSources.UserDataSources.Item("ScrView").Value = oProDataSource.GetValue("U_ScrView", 0)
                                oClickForm.DataSources.UserDataSources.Item("Specoef").Value = oProDataSource.GetValue("U_Specoef", 0)
                                oClickForm.DataSources.UserDataSources.Item("UpMold").Value = oProDataSource.GetValue("U_UpMold", 0)
                                oClickForm.DataSources.UserDataSources.Item("LowMold").Value = oProDataSource.GetValue("U_LowMold", 0)

                                oClickForm.DataSources.UserDataSources.Item("DrawFace").Value = oProDataSource.GetValue("U_DrawFace", 0)
                                oClickForm.DataSources.UserDataSources.Item("DrawView").Value = oProDataSource.GetValue("U_DrawView", 0)

                                oClickForm.DataSources.UserDataSources.Item("Worklgth").Value = oProDataSource.GetValue("U_Worklgth", 0)
                                oClickForm.DataSources.UserDataSources.Item("ByBitNum").Value = oProDataSource.GetValue("U_ByBitNum", 0)

                                oClickForm.DataSources.UserDataSources.Item("DODCode").Value = oProDataSource.GetValue("U_DODCode", 0)
                                oClickForm.DataSources.UserDataSources.Item("PackLay").Value = oProDataSource.GetValue("U_PackLay", 0)
                                oClickForm.DataSources.UserDataSources.Item("SecShape").Value = oProDataSource.GetValue("U_SecShape", 0)
                                oClickForm.DataSources.UserDataSources.Item("PackNorm").Value = oProDataSource.GetValue("U_PackNorm", 0)
                                oClickForm.DataSources.UserDataSources.Item("RollView").Value = oProDataSource.GetValue("U_RollView", 0)
                                ' When the line's area is 0, the item's U_Acreage from OITM is
                                ' used instead, or 0 if that is null. If OITM has no such item,
                                ' ItemArea is left as it is.
                                If CDbl(oProDataSource.GetValue("U_ItemArea", 0)) = 0 Then
                                    ' ISNULL turns a null acreage into 0, so an item without an
                                    ' acreage gives 0 rather than no value.
                                    Dim strSql As String = "SELECT ISNULL(U_Acreage,0) From OITM WHERE ItemCode = '" & Replace(Trim(oForm.Items.Item("ItemCode").Specific.string), "'", "''") & "'"
                                    Dim ItemDR As DataRow()
                                    ItemDR = PublicClass.PublicFun.Get_DataRow(strSql, Connection, "")
                                    If ItemDR.Length > 0 Then
                                        ' Only the first column of the first row is used.
                                        oClickForm.DataSources.UserDataSources.Item("ItemArea").Value = ItemDR(0).Item(0)
                                    End If
                                Else
                                    ' A nonzero area on the line takes precedence over the item's
                                    ' acreage.
                                    oClickForm.DataSources.UserDataSources.Item("ItemArea").Value = oProDataSource.GetValue("U_ItemArea", 0)
                                End If

                                oClickForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"

                                '工序选择自动填入 班组 ，工艺参数
                                Try
                                    ' Team and process parameter are fetched from the operation
                                    ' master @SJ_MMSOPRE only when either one is blank. The
                                    ' fetched values go into the dialog and also into the
                                    ' routing's data source. A failure in this lookup is ignored
                                    ' and the checks below still run.
                                    If Trim(oClickForm.DataSources.UserDataSources.Item("TeamCode").Value) = "" OrElse Trim(oClickForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then

                                        ' The master row is found by the dialog's ProCode, which
                                        ' came from U_OPCode of the first line.
                                        qrStr = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & vbLf & _
                                                " From [@SJ_MMSOPRE] T0  " & vbLf & _
                                                " WHERE Code = '" & Replace(Trim(oClickForm.DataSources.UserDataSources.Item("ProCode").Value), "'", "''") & "' "
                                        Dim proDR As DataRow()
                                        proDR = PublicClass.PublicFun.Get_DataRow(qrStr, Connection, "")
                                        If proDR.Length > 0 Then
                                            ' All three dialog fields are replaced from the master
                                            ' row, including any that were not blank.
                                            oClickForm.DataSources.UserDataSources.Item("TeamCode").Value = proDR(0).Item("班组代码")
                                            oClickForm.DataSources.UserDataSources.Item("TeamName").Value = proDR(0).Item("班组名称")
                                            oClickForm.DataSources.UserDataSources.Item("OPTeam").Value = proDR(0).Item("工艺参数")

                                            ' The same values are written to record 0 of
                                            ' @SJ_MMSROUT. Matrix1 is not reloaded here, so the
                                            ' grid shows them only after a later load from the
                                            ' data source.
                                            oProDataSource.SetValue("U_Shift", 0, proDR(0).Item("班组代码"))
                                            oProDataSource.SetValue("U_TeamName", 0, proDR(0).Item("班组名称"))
                                            oProDataSource.SetValue("U_OPTeam", 0, proDR(0).Item("工艺参数"))
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                ' The dialog's fields are opened only when team, operation and
                                ' process parameter are all known; SetItemStatus then shows the
                                ' fields for that team. Otherwise every field is hidden, IsOpen is
                                ' "N", the user is told what is missing, and the click is
                                ' cancelled. IsOpen records which case applied.
                                If Trim(oClickForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oClickForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" And Trim(oClickForm.DataSources.UserDataSources.Item("OPTeam").Value) <> "" Then
                                    ' WL_XL is clicked in both outcomes, before SetItemStatus
                                    ' runs.
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '重建序列
                                    ' TeamCode is trimmed before the call, because SetItemStatus
                                    ' compares it exactly against fixed codes.
                                    SetItemStatus(oClickForm, Trim(oClickForm.DataSources.UserDataSources.Item("TeamCode").Value), True)
                                    ' IsOpen is set only after the field visibility has been
                                    ' decided.
                                    oClickForm.DataSources.UserDataSources.Item("IsOpen").Value = "Y"
                                Else
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '重建序列
                                    ' With False, SetItemStatus hides every quick-entry field,
                                    ' whatever the team code.
                                    SetItemStatus(oClickForm, Trim(oClickForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                                    oClickForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                                    SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码、工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                            Catch ex As Exception

                            Finally
                                ' Exit Sub inside the Try still runs this Finally, so the dialog
                                ' is unfrozen even on the early exit above.
                                oClickForm.Freeze(False)

                            End Try
                        End If
                    End If
                Case "ProTree" '工序树
                    ' The tree form opens after the action with no checks before it, so an empty
                    ' ItemCode still opens it.
                    If pVal.BeforeAction = False Then
                        Dim ItemCode As String
                        ItemCode = Trim(oForm.Items.Item("ItemCode").Specific.string)
                        Dim oClickForm As SAPbouiCOM.Form
                        oClickForm = PublicClass.PublicFun.FormCreate(MMS.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工艺树.xml"), MMS.FormCount, MMS_INIT.sTitleKeyName)
                        ' From here on oForm refers to the tree form, so every later oForm call in
                        ' this branch acts on that form. The registration below uses pVal.FormUID
                        ' for this form.
                        oForm = oClickForm
                        ' Registering the tree form in both maps makes Item_Click block clicks on
                        ' this form while it is open.
                        MMS.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID) '将调用者加入列表
                        MMS.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        Dim grid1 As SAPbouiCOM.Grid
                        grid1 = oForm.Items.Item("Grid").Specific
                        ' The item code is passed to the procedure with single quotes doubled, and
                        ' an empty ItemCode still runs it with ''. The column 物料编码 used below must
                        ' exist in the procedure's result set.
                        Dim SQLString As String = "EXEC Tom_Ex_BOM_GC '" & Replace(ItemCode, "'", "''") & "'"
                        Dim otable As SAPbouiCOM.DataTable
                        otable = oForm.DataSources.DataTables.Item("DataTable")
                        ' The query fills the first DataTable, while the grid is bound to the one
                        ' named "DataTable". The form layout must make these the same table.
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(SQLString)
                        ' Assigning the DataTable binds the grid, whose columns come from the
                        ' procedure's result set.
                        grid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ' Only 物料编码 is given the edit-text type; the other columns keep the types
                        ' the query produced.
                        grid1.Columns.Item("物料编码").Type = BoGridColumnType.gct_EditText
                    End If
                Case "Matrix1"
            End Select
        Catch ex As Exception

        End Try

    End Sub
#End Region
    Private Sub Item_Got_Focus(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        ' Only the after phase and only Matrix1 are handled; focus on any other item does nothing.
        If pVal.BeforeAction = False Then
            Select Case pVal.ItemUID
                Case "Matrix1"  '选择行
                    ' Focusing a Matrix1 cell passes its row to Item_Click_MatrixRow; adding a row
                    ' works from the selected rows of Matrix1.
                    Call Item_Click_MatrixRow("Matrix1", oForm, pVal.Row)
            End Select
        End If
    End Sub
#Region "LINK事件"
    Private Sub Item_MATRIX_LINK_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Matrix1").Specific

        ' Links work only on data rows, and only after the action. Each one opens a record only if
        ' it exists in its master table: an operation in @SJ_MMSOPRE, a resource in @SJ_MMSWCGP, a
        ' template in @SJ_MMSMMTS.
        If pVal.ItemUID = "Matrix1" And pVal.Row > 0 Then
            Dim strSql As String
            ' VB's And does not short-circuit, so the cell is read even in the before phase,
            ' though only the after phase acts. Row > 0 above keeps the header row out.
            If pVal.ColUID = "OPCode" And oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string <> "" And pVal.BeforeAction = False Then
                '点击工序资源明细
                strSql = " select Code from [@SJ_MMSOPRE] where Code = '" & Replace(oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"
                RecordSet = PublicClass.PublicFun.RecordSet(strSql, Connection, "")
                If RecordSet.Length > 0 Then
                    ' The operation's master form is opened on the code found, keyed by OPCode,
                    ' and moved to its first page before it is shown.
                    oForm = PublicClass.PublicFun.FormCreate_MasterUDO(MMS.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), MMS.FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                    oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '定位到第一页面
                    ' Visible is set last, after the form has been positioned on its page.
                    oForm.Visible = True
                Else
                    ' An unknown operation gives a message; an unknown template further down gives
                    ' none.
                    SboApplication.SetStatusBarMessage("当前工序不存在!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                End If
            ElseIf pVal.ColUID = "WCRes" And oMatrix.Columns.Item("WCRes").Cells.Item(pVal.Row).Specific.string <> "" And pVal.BeforeAction = False Then
                '点击工序资源
                strSql = " select Code from [@SJ_MMSWCGP] where Code = '" & Replace(oMatrix.Columns.Item("WCRes").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"
                RecordSet = PublicClass.PublicFun.RecordSet(strSql, Connection, "")
                If RecordSet.Length > 0 Then
                    ' The resource form is keyed by Code and positioned by clicking hl1 rather
                    ' than F1.
                    oForm = PublicClass.PublicFun.FormCreate_MasterUDO(MMS.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.资源.xml"), RecordSet(0)(0), MMS.FormCount, "Code", MMS_INIT.sTitleKeyName)
                    oForm.Items.Item("hl1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '定位到第一页面
                    oForm.Visible = True
                Else
                    SboApplication.SetStatusBarMessage("当前资源不存在!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                End If
            ElseIf pVal.ItemUID = "Matrix1" And pVal.ColUID = "CheckDoc" And pVal.BeforeAction = False Then
                '点击模版
                strSql = " select DocEntry from [@SJ_MMSMMTS] where DocEntry = '" & Replace(Trim(oMatrix.Columns.Item("CheckDoc").Cells.Item(pVal.Row).Specific.string), "'", "''") & "'  "
                ' The template is looked up by DocEntry, the value that the CheckDoc list stores
                ' in the cell.
                RecordSet = PublicClass.PublicFun.RecordSet(strSql, Connection, "")
                If RecordSet.Length > 0 Then
                    ' The template form is keyed by DocEntry, unlike the other two links, which
                    ' use a code.
                    oForm = PublicClass.PublicFun.FormCreate_MasterUDO(MMS.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.检验记录_模版.xml"), RecordSet(0)(0), MMS.FormCount, "DocEntry", MMS_INIT.sTitleKeyName)
                    ' F1 is clicked before AutoManaged is turned off and before the form is shown.
                    oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '定位到第一页面
                    ' The template form is opened with AutoManaged off, so its items are not
                    ' switched by form mode.
                    oForm.AutoManaged = False
                    oForm.Visible = True

                End If
            End If

        Else

        End If
    End Sub
#End Region
    Private Sub Item_COMBO_SELECT(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Matrix1").Specific
    End Sub
    
    
    ''' <summary>
    '''调整窗口大小时，同时调整矩形框内的大小
    ''' </summary>
    Private Sub Item_FORM_RESIZE(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form = MMS.SboApplication.Forms.Item(FormUID)
        ' Sizes are read only after the resize and only while the form is visible.
        If pVal.BeforeAction = False And oForm.Visible = True Then
            ' The RECT frame is stretched to enclose Matrix1 with a margin of 5 to the right and
            ' 10 below. Example: RECT.Left 10, Matrix1.Left 15, Width 500 gives a width of 15 − 10
            ' + 500 + 5 = 510.
            oForm.Items.Item("RECT").Width = oForm.Items.Item("Matrix1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Matrix1").Width + 5
            ' Example: RECT.Top 20, Matrix1.Top 30 and Height 200 give a height of 30 − 20 + 200 +
            ' 10 = 220.
            oForm.Items.Item("RECT").Height = oForm.Items.Item("Matrix1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Matrix1").Height + 10
        End If
    End Sub
    Private Sub Item_ITEM_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        ' After a successful add, SAP Business One keeps the form in add mode, so Set_FormData
        ' prepares it for the next routing. After a successful update the form is in OK mode, and
        ' Matrix1 is handed to Menu_Add_MatrixRow keyed on OPCode.
        If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then
            ' The mode is read after the save. Add mode means a record was just added, and OK mode
            ' means an existing record was updated.
            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                Set_FormData(oForm)
                ' Add-row, delete-row and find are enabled in both cases. Only the add menu
                ' differs: off in add mode, on in OK mode.
                oForm.EnableMenu("1292", True)
                oForm.EnableMenu("1293", True)
                oForm.EnableMenu("1281", True)
                oForm.EnableMenu("1282", False) 'Add
            ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                ' The same helper and arguments as in Item_VALIDATE are used: @SJ_MMSROUT,
                ' Matrix1, OPCode and an empty value.
                Menu_Add_MatrixRow("@SJ_MMSROUT", "Matrix1", oForm, "OPCode", "")
                oForm.EnableMenu("1292", True)
                oForm.EnableMenu("1293", True)
                oForm.EnableMenu("1281", True)
                oForm.EnableMenu("1282", True) 'Add
            End If

        End If
    End Sub
    Private Sub Item_VALIDATE(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = MMS.SboApplication.Forms.Item(FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        Select Case pVal.ItemUID
            Case "Matrix1"


                oMatrix = oForm.Items.Item("Matrix1").Specific
                ' This runs before the new OPCode is accepted and only when the cell's value
                ' changed. If the bottom row already has an OPCode, a row is added so one stays
                ' free for entry, and focus returns to the edited cell.
                If pVal.ColUID = "OPCode" And pVal.BeforeAction = True And pVal.ItemChanged = True Then
                    If oMatrix.Columns.Item("OPCode").Cells.Item(oMatrix.RowCount).Specific.string <> "" Then
                        ' Freezing keeps the row being added and the refocus out of view until
                        ' both are done.
                        oForm.Freeze(True)
                        PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_MMSROUT", "Matrix1", oForm, "OPCode", "")
                        oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular, 0)
                        oForm.Freeze(False)
                    End If
                End If

        End Select
    End Sub
#End Region
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' The form is created in the before phase, and the menu action itself is not cancelled
        ' here.
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            ' docFormXml names the embedded resource that holds the form layout.
            oForm = PublicClass.PublicFun.FormCreate(MMS.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), MMS.FormCount, MMS_INIT.sTitleKeyName)
            '-------高级权限控制-------
            If Check_IsSuperUser(MMS.SboApplication.Company.UserName, MMS.Connection) = False Then
                ' A result of F gives full rights: all modes and a new empty routing. Any other
                ' result limits the form to view and find, opened in OK mode without calling
                ' Set_FormData.
                If Get_FormRight("MPS_ROUT_SELDAREX", MMS.SboApplication.Company.UserName, MMS.Connection) = "F" Then '没有权限
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE '如果发现存在“视图”权限，那么定位到确定模式下
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    ' Adds find to view, so a restricted user can still search for records.
                    oForm.SupportedModes += BoAutoFormMode.afm_Find
                End If
            Else
                ' Super users always get the full form, with no rights lookup.
                Set_FormData(oForm)
            End If

            ' The form is shown only after its modes and data are set, so the user never sees it
            ' half prepared.
            oForm.Visible = True
        End If
    End Sub
#Region " Subs "
    ''' <summary>
    ''' Resets the form for a new routing: add mode, creator and date, report type A005, the first
    ''' RTType entry, the operation pane, and both matrices cleared to a single empty row.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        '新建
        oForm.Mode = BoFormMode.fm_ADD_MODE
        ' Disabling add leaves the menu in the same state that Menu_Add leaves it in add mode.
        oForm.EnableMenu("1282", False) '可用-添加
        Dim oMatrix As SAPbouiCOM.Matrix
        '制单人
        Set_ItemValue("User", oForm, sSysUserName, "WL_XL") '制单人
        '默认时间
        Set_ItemValue("Date", oForm, 0, "WL_XL")
        ' The report type is set to a fixed code on every reset.
        oForm.ReportType = "A005"
        ' The first entry of RTType is selected by index, whatever value it holds.
        oForm.Items.Item("RTType").Specific.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)

        ' The F1 click goes through Item_Click like a user click, and that handler sets the pane
        ' level to 1.
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oMatrix = oForm.Items.Item("Matrix1").Specific
        With oMatrix
            ' Clear removes every row first, so the row added next is the only one.
            .Clear()
            ' One empty row is added so entry can start without the add-row menu, which needs a
            ' selected row.
            .AddRow(1)
        End With
        oMatrix = oForm.Items.Item("Matrix2").Specific
        With oMatrix
            .Clear()
            .AddRow(1)
        End With

    End Sub
    ''' <summary>
    ''' 在底层框中操作时，点击右键基础数据==> 复制 ==> 粘贴
    ''' </summary>
    Private Sub Set_ActiveXFormData(ByVal oForm As SAPbouiCOM.Form, ByVal oFatherForm As SAPbouiCOM.Form, ByVal pValRow As Integer)
        '新建
        Dim oMatrix As SAPbouiCOM.Matrix
        ' Values come from the parent form: RTCode, RTName and two cells of the given Matrix1 row.
        oMatrix = oFatherForm.Items.Item("Matrix1").Specific
        oForm.Freeze(True)
        '工艺代码
        oForm.Items.Item("CraftCode").Specific.string = oFatherForm.Items.Item("RTCode").Specific.string
        '工艺名称
        oForm.Items.Item("CraftName").Specific.string = oFatherForm.Items.Item("RTName").Specific.string
        oForm.Items.Item("ProCode").Specific.string = oMatrix.Columns.Item("OPName").Cells.Item(pValRow).Specific.string
        oForm.Items.Item("ProName").Specific.string = oMatrix.Columns.Item("OPDesc").Cells.Item(pValRow).Specific.string
        ' The dialog's Mat grid is reset against @SJ_MMSMMTS1 with the same helper that Menu_Add
        ' uses for the routing grids.
        Menu_Add_MatrixRest("@SJ_MMSMMTS1", "Mat", oForm)
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '重建序列
        ' CraftCode, ProCode and ProName are locked so they stay as passed in; CraftName remains
        ' editable.
        oForm.Items.Item("CraftCode").Enabled = False
        oForm.Items.Item("ProCode").Enabled = False
        oForm.Items.Item("ProName").Enabled = False
        ' Find, add and all four record-move menus are disabled, so the dialog stays on the record
        ' being filled.
        oForm.EnableMenu("1281", False)
        oForm.EnableMenu("1282", False)
        oForm.EnableMenu("1289", False)
        oForm.EnableMenu("1290", False)
        oForm.EnableMenu("1291", False)
        oForm.EnableMenu("1288", False)
        ' The form is made visible before it is unfrozen, so it appears already filled.
        oForm.Visible = True
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' 复制基础数据
    ''' </summary>
    ''' <param name="oForm">窗体</param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Sub Copy_BasicData(ByVal oForm As SAPbouiCOM.Form, ByRef BubbleEvent As Boolean)
        ' BaseCode is captured first, because after ActivateMenuItem the header is empty and the
        ' code could no longer be read.
        Dim BaseCode As String = Trim(oForm.Items.Item("RTCode").Specific.string)
        ' As in Copy_CurrentData, the add menu runs Menu_Add first. Only Matrix1 is refilled here,
        ' and Matrix2 stays as Menu_Add left it.
        SboApplication.ActivateMenuItem(1282) '点击添加按钮 进入添加模式
        Dim oProDataSource As SAPbouiCOM.DBDataSource
        oProDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Matrix1").Specific
        Dim dtwl As DataRow()
        Try
            oForm.Freeze(True)
            ' The grid and its data source are both emptied, so only the looked-up lines remain.
            oMatrix.Clear()
            oProDataSource.Clear()
            Dim qrStr As String = "SELECT  U_OPCode FROM  [@SJ_MMSROUT]  where Code='" & Replace(BaseCode, "'", "''") & "'"
            RecordSet = PublicClass.PublicFun.RecordSet(qrStr, Connection, "")
            If RecordSet.Length > 0 Then
                Dim strSql As String
                ' Each saved operation code is looked up on its own in @SJ_MMSOPRE, and TOP 1
                ' returns at most one master row per code.
                For index As Integer = 0 To RecordSet.Length - 1
                    strSql = "Select Top 1 " & vbLf & _
                             "      Code 工序代码, " & vbLf & _
                             "      Isnull(Name,'') 工序名称,         " & vbLf & _
                             "      Isnull(U_InspProc,'N') 是否检验,  " & vbLf & _
                             "      Isnull(U_InspRec,'N') 是否检验单, " & vbLf & _
                             "      Isnull(U_SubOper,'N') 是否委外,   " & vbLf & _
                             "      Isnull(U_CardCode,'') 加工商代码, " & vbLf & _
                             "      Isnull(U_CardName,'') 加工商描述,  " & vbLf & _
                             "      Isnull(U_Remark,'') 备注  " & vbLf & _
                             "From  " & vbLf & _
                             "      [@SJ_MMSOPRE] " & vbLf & _
                             "Where  " & vbLf & _
                             "      Code = '" & Replace(RecordSet(index)(0).ToString(), "'", "''") & "' "
                    dtwl = PublicClass.PublicFun.Get_DataRow(strSql, Connection, "")
                    If dtwl.Length > 0 Then
                        oProDataSource.InsertRecord(index)
                        oProDataSource.SetValue("U_OPCode", index, RecordSet(index)(1))
                        oProDataSource.SetValue("U_OPName", index, dtwl(0).Item("工序代码"))
                        oProDataSource.SetValue("U_OPDesc", index, dtwl(0).Item("工序名称"))
                        oProDataSource.SetValue("U_InspProc", index, dtwl(0).Item("是否检验"))
                        oProDataSource.SetValue("U_InspRec", index, dtwl(0).Item("是否检验单"))
                        ' A line whose master requires an inspection record gets the text 未维护 as
                        ' its template; otherwise the template stays blank.
                        If Trim(dtwl(0).Item("是否检验单")) = "Y" Then
                            oProDataSource.SetValue("U_CheckDoc", index, "未维护")
                        Else
                            oProDataSource.SetValue("U_CheckDoc", index, "")
                        End If
                        ' U_OPType follows the subcontract flag: Y gives W, and any other value
                        ' gives Z.
                        If Trim(dtwl(0).Item("是否委外")) = "Y" Then
                            oProDataSource.SetValue("U_OPType", index, "W") '委外工序
                        Else
                            oProDataSource.SetValue("U_OPType", index, "Z") '非委外工序
                        End If
                        oProDataSource.SetValue("U_CardCode", index, dtwl(0).Item("加工商代码"))
                        oProDataSource.SetValue("U_CardName", index, dtwl(0).Item("加工商描述"))
                        oProDataSource.SetValue("U_SubRemark", index, dtwl(0).Item("备注"))

                    End If

                Next
                ' The grid is loaded once, after all lines are in the data source.
                oMatrix.LoadFromDataSource()
            Else
                SboApplication.SetStatusBarMessage("未找到当前单据所包含工序，请在【工序设置】检查基础数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                ' Exit Sub inside the Try still runs Finally, so the form is shown and unfrozen on
                ' this path as well.
                Exit Sub
            End If
            ' Add is disabled only when lines were found and loaded.
            oForm.EnableMenu("1282", False) '可用-添加
        Catch ex As Exception

        Finally
            oForm.Visible = True
            oForm.Freeze(False)

        End Try
    End Sub
    ''' <summary>
    ''' Starts a new routing from the one on screen. It switches to add mode, then loads the saved
    ''' operation lines and inspection lines of that routing from the database, not from the grid.
    ''' </summary>
    Private Sub Copy_CurrentData(ByVal oForm As SAPbouiCOM.Form, ByRef BubbleEvent As Boolean)
        Dim BaseCode As String = Trim(oForm.Items.Item("RTCode").Specific.string)
        ' The routing code is read into BaseCode before add mode is entered, because add mode
        ' empties the header and RTCode would then read blank. Activating menu 1282 also runs
        ' Menu_Add after the action, which resets both matrices and sets User and Date. Only then
        ' does the copy below fill the grids.
        SboApplication.ActivateMenuItem(1282) '点击添加按钮 进入添加模式
        ' Both data sources are fetched after add mode has been entered and the grids have been
        ' reset.
        Dim oProDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
        Dim oProDataSource2 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT2")
        ' This method sets no header fields. The save checks require RTCode and ItemCode before an
        ' add goes through.
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix1").Specific
        Dim oMatrix2 As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix2").Specific
        Dim dtwl As DataRow()
        Try
            ' Everything from here on runs frozen. Finally unfreezes on every exit, including both
            ' Exit Sub paths.
            oForm.Freeze(True)
            oMatrix.Clear()
            oProDataSource.Clear()
            ' Only the columns in this query are carried into the copy. Other line fields are not
            ' copied, for example the parameter fields, U_PITTime, U_SGLUTime, U_WorkTime,
            ' U_ItemArea and U_IsAss. Lines with an empty OPCode are skipped.
            Dim qrStr As String = " Select Isnull(U_OPOrder,'') 工序号, " & vbLf & _
                                     "       Isnull(U_OPCode,'') 工序代码, " & vbLf & _
                                     "       Isnull(U_OPName,'') 工序描述, " & vbLf & _
                                     "       Isnull(U_ACode,'') 工序大类, " & vbLf & _
                                     "       Isnull(U_HowMany,'') 工艺进度, " & vbLf & _
                                     "       Isnull(U_OPDesc,'') 工序内容, " & vbLf & _
                                     "       Isnull(U_TestCont,'') 检验标准内容, " & vbLf & _
                                     "       Isnull(U_Shift,'') 班组代码, " & vbLf & _
                                     "       Isnull(U_TeamName,'') 班组名称, " & vbLf & _
                                     "       Isnull(U_WCRes,'') 机群代码, " & vbLf & _
                                     "       Isnull(U_WCResName,'') 机群名称, " & vbLf & _
                                     "       Isnull(U_STime,0) 加工时间,  " & vbLf & _
                                     "       Isnull(U_LossRate,0) 损耗率,  " & vbLf & _
                                     "       Isnull(U_OPType2,'') 工序位置, " & vbLf & _
                                     "       Isnull(U_IsMoldRT,'') 是否成型工艺, " & vbLf & _
                                     "       Isnull(U_NOPCode,'') 下道工序,  " & vbLf & _
                                     "       Isnull(U_PTime,0) 准备时间,  " & vbLf & _
                                     "       Isnull(U_sQty,0) 加工数量, " & vbLf & _
                                     "       Isnull(U_TType,'') 时间单位,  " & vbLf & _
                                     "       Isnull(U_OPType,'') 工序类型,  " & vbLf & _
                                     "       Isnull(U_WcRes,'') 占用资源,  " & vbLf & _
                                     "       Isnull(U_Subcont,'') 是否委外, " & vbLf & _
                                     "       Isnull(U_CardCode,'') 加工商代码, " & vbLf & _
                                     "       Isnull(U_CardName,'') 加工商描述, " & vbLf & _
                                     "       Isnull(U_CheckDoc,'') 检验模版,  " & vbLf & _
                                     "       Isnull(U_CheckName,'') 模版名称, " & vbLf & _
                                     "       Isnull(U_AccMode,'') 计费模式,   " & vbLf & _
                                     "       Isnull(U_AccRate,0) 费率,   " & vbLf & _
                                     "       Isnull(U_SubRemark,'') 备注 " & vbLf & _
                                     " From  [@SJ_MMSROUT]  " & vbLf & _
                                     " Where Code = '" & Replace(BaseCode, "'", "''") & "' And  Isnull(U_OPCode,'') <> '' "
            ' The query has no ORDER BY, so lines are copied in the order the database returns
            ' them, and their U_OPOrder values are copied as they are.
            dtwl = PublicClass.PublicFun.Get_DataRow(qrStr, Connection, "")
            If dtwl.Length > 0 Then
                For index As Integer = 0 To dtwl.Length - 1
                    ' Inserting at the running index keeps the copied lines in the order the query
                    ' returned them.
                    oProDataSource.InsertRecord(index)
                    oProDataSource.SetValue("U_OPOrder", index, dtwl(index).Item("工序号"))
                    oProDataSource.SetValue("U_OPCode", index, dtwl(index).Item("工序代码"))
                    oProDataSource.SetValue("U_OPName", index, dtwl(index).Item("工序描述"))
                    oProDataSource.SetValue("U_ACode", index, dtwl(index).Item("工序大类"))
                    oProDataSource.SetValue("U_HowMany", index, dtwl(index).Item("工艺进度"))
                    oProDataSource.SetValue("U_OPDesc", index, dtwl(index).Item("工序内容"))
                    oProDataSource.SetValue("U_TestCont", index, dtwl(index).Item("检验标准内容"))
                    oProDataSource.SetValue("U_Shift", index, dtwl(index).Item("班组代码"))
                    oProDataSource.SetValue("U_TeamName", index, dtwl(index).Item("班组名称"))
                    oProDataSource.SetValue("U_WCRes", index, dtwl(index).Item("机群代码"))
                    oProDataSource.SetValue("U_WCResName", index, dtwl(index).Item("机群名称"))
                    ' Isnull in the query turns missing numbers into 0, so U_STime, U_LossRate,
                    ' U_PTime, U_sQty and U_AccRate are never null here.
                    oProDataSource.SetValue("U_STime", index, dtwl(index).Item("加工时间"))
                    oProDataSource.SetValue("U_LossRate", index, dtwl(index).Item("损耗率"))
                    oProDataSource.SetValue("U_OPType2", index, dtwl(index).Item("工序位置"))
                    oProDataSource.SetValue("U_IsMoldRT", index, dtwl(index).Item("是否成型工艺"))
                    oProDataSource.SetValue("U_NOPCode", index, dtwl(index).Item("下道工序"))
                    oProDataSource.SetValue("U_PTime", index, dtwl(index).Item("准备时间"))
                    oProDataSource.SetValue("U_sQty", index, dtwl(index).Item("加工数量"))
                    oProDataSource.SetValue("U_TType", index, dtwl(index).Item("时间单位"))
                    oProDataSource.SetValue("U_OPType", index, dtwl(index).Item("工序类型"))
                    oProDataSource.SetValue("U_WcRes", index, dtwl(index).Item("占用资源"))
                    oProDataSource.SetValue("U_Subcont", index, dtwl(index).Item("是否委外"))
                    oProDataSource.SetValue("U_CardCode", index, dtwl(index).Item("加工商代码"))
                    oProDataSource.SetValue("U_CardName", index, dtwl(index).Item("加工商描述"))
                    oProDataSource.SetValue("U_CheckDoc", index, dtwl(index).Item("检验模版"))
                    oProDataSource.SetValue("U_CheckName", index, dtwl(index).Item("模版名称"))
                    oProDataSource.SetValue("U_AccMode", index, dtwl(index).Item("计费模式"))
                    oProDataSource.SetValue("U_AccRate", index, dtwl(index).Item("费率"))
                    oProDataSource.SetValue("U_SubRemark", index, dtwl(index).Item("备注"))
                Next
                ' Matrix1 is loaded before the inspection copy starts, so it stays filled even if
                ' the second query returns nothing.
                oMatrix.LoadFromDataSource()
            Else
                ' With no operation lines to copy, the method stops here. The form stays in add
                ' mode with an empty Matrix1, and clearing BubbleEvent cancels the COPY click.
                ' Finally still shows and unfreezes the form.
                BubbleEvent = False
                Exit Sub
            End If

            '复制检验子项
            oMatrix2.Clear()
            ' Matrix2 and its data source are emptied only after the operation copy has succeeded.
            oProDataSource2.Clear()
            ' The inspection query uses the same BaseCode and also skips lines whose OPCode is
            ' empty.
            qrStr = " Select Isnull(U_OPOrder,'') 工序号, " & vbLf & _
                                     "       Isnull(U_OPCode,'') 工序代码, " & vbLf & _
                                     "       Isnull(U_OPName,'') 工序描述, " & vbLf & _
                                     "       Isnull(U_ACode,'') 工序大类, " & vbLf & _
                                     "       Isnull(U_PCode,'') 工艺参数代码, " & vbLf & _
                                     "       Isnull(U_PName,'') 工艺参数名称, " & vbLf & _
                                     "       Isnull(U_Unit,'') 单位, " & vbLf & _
                                     "       Isnull(U_Variable,'') 单位值, " & vbLf & _
                                     "       Isnull(U_Remark,'') 说明 " & vbLf & _
                                     " From  [@SJ_MMSROUT2]  " & vbLf & _
                                     " Where Code = '" & Replace(BaseCode, "'", "''") & "' And  Isnull(U_OPCode,'') <> '' "
            dtwl = PublicClass.PublicFun.Get_DataRow(qrStr, Connection, "")
            If dtwl.Length > 0 Then
                For index As Integer = 0 To dtwl.Length - 1
                    oProDataSource2.InsertRecord(index)
                    oProDataSource2.SetValue("U_OPOrder", index, dtwl(index).Item("工序号"))
                    oProDataSource2.SetValue("U_OPCode", index, dtwl(index).Item("工序代码"))
                    oProDataSource2.SetValue("U_OPName", index, dtwl(index).Item("工序描述"))
                    oProDataSource2.SetValue("U_ACode", index, dtwl(index).Item("工序大类"))
                    oProDataSource2.SetValue("U_PCode", index, dtwl(index).Item("工艺参数代码"))
                    oProDataSource2.SetValue("U_PName", index, dtwl(index).Item("工艺参数名称"))
                    oProDataSource2.SetValue("U_Unit", index, dtwl(index).Item("单位"))
                    oProDataSource2.SetValue("U_Variable", index, dtwl(index).Item("单位值"))
                    oProDataSource2.SetValue("U_Remark", index, dtwl(index).Item("说明"))
                Next
                oMatrix2.LoadFromDataSource()
            Else
                ' If the routing has operation lines but no inspection lines, it also stops here,
                ' after Matrix1 has already been filled. Matrix2 stays empty and menu 1282 is not
                ' disabled.
                BubbleEvent = False
                Exit Sub
            End If
            ' Add is disabled only when both copies succeed.
            oForm.EnableMenu("1282", False) '可用-添加
        Catch ex As Exception

        Finally
            oForm.Visible = True
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' 删除基础资料行数据
    ''' </summary>
    ''' <param name="DBSName">数据源名</param>
    ''' <param name="sMatrixID">矩阵ID</param>
    ''' <param name="oForm">窗体</param>
    ''' <param name="sKeyCode">键字段</param>
    ''' <param name="sKeyValue">值</param>
    ''' <remarks></remarks>
    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, _
                                ByVal sKeyCode As String, Optional ByVal sKeyValue As Object = "", _
                                    Optional ByVal sKeyCode2 As Object = "", Optional ByVal sKeyValue2 As Object = "")
        ' Removes trailing records whose key equals sKeyValue, keeping at least one record, then
        ' makes sure a blank entry row ends the list. Example with keys "A", "B", "", "": two
        ' records are removed, leaving "A", "B", and a blank record is then appended, giving "A",
        ' "B", "". A saved record moves to update mode; add mode is kept.
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        ' The data source is looked up by the name passed in, so the caller must pair it with the
        ' matching matrix ID.
        oDBDataSource = oForm.DataSources.DBDataSources.Item(DBSName)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item(sMatrixID).Specific
        ' Flushing first makes the data source match what is typed, because the trimming and
        ' reloading below work on the data source.
        oMatrix.FlushToDataSource()
        ' A single record is never removed, so the grid always keeps at least one row.
        If oDBDataSource.Size > 1 Then
            Do
                ' The key is compared without trimming, so only a value exactly equal to sKeyValue
                ' counts as empty.
                If oDBDataSource.GetValue(sKeyCode, oDBDataSource.Size - 1) = sKeyValue Then
                    oDBDataSource.RemoveRecord(oDBDataSource.Size - 1)
                End If
            Loop Until oDBDataSource.Size = 1 Or oDBDataSource.GetValue(sKeyCode, oDBDataSource.Size - 1) <> sKeyValue
        End If
        ' The reload shows the trimmed list before the row count is checked.
        oMatrix.LoadFromDataSource()
        ' If the matrix is left with no rows, one row is added and flushed so the data source
        ' again holds an entry record.
        If oMatrix.RowCount = 0 Then
            ' AddRow followed by a flush gives the data source its one entry record again.
            oMatrix.AddRow(1)
            oMatrix.FlushToDataSource()
        Else

            ' If the last remaining record has a key, an empty record is appended after it, so
            ' entry can continue.
            If oDBDataSource.GetValue(sKeyCode, oDBDataSource.Size - 1) <> "" Then
                oDBDataSource.InsertRecord(oDBDataSource.Size)
            End If
        End If
        ' A second reload shows any record that was appended.
        oMatrix.LoadFromDataSource()
        '切换状态
        If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
            oForm.Mode = BoFormMode.fm_UPDATE_MODE
        End If
    End Sub

    Private Sub Set_ChooseFromData(ByVal oForm As SAPbouiCOM.Form)
        Dim oChoose As SAPbouiCOM.ChooseFromList
        Dim oChoose2 As SAPbouiCOM.ChooseFromList
        ' Conditions are built only for CFL_CraftCode and are added to those the list already had.
        oChoose = oForm.ChooseFromLists.Item("CFL_CraftCode")
        oChoose2 = oForm.ChooseFromLists.Item("CFL_ProCode")
        Dim oCons As SAPbouiCOM.Conditions
        Dim oCon As SAPbouiCOM.Condition
        oCons = oChoose.GetConditions()
        oCon = Nothing
        Dim dtwl As DataRow()
        ' TOP 1 returns at most one code, so the loop below adds at most one condition.
        Dim qrStr As String = " select TOP 1 Code From [@SJ_MMSTEPS1] " & vbLf & _
                              " Where U_InspProc = 'Y' " & vbLf & _
                              " And U_InspRec = 'Y' " & vbLf & _
                              " And U_ProCode " & vbLf & _
                              vbTab & "Not in " & vbLf & _
                              vbTab & "   (" & vbLf & _
                              " Select T0.U_ProCode" & vbLf & _
                              vbTab & vbTab & " From  [@SJ_MMSMMTS] T0 LEFT JOIN (SELECT DISTINCT Code,U_ProCode FROM [@SJ_MMSTEPS1]) T1 " & vbLf & _
                              vbTab & vbTab & " ON T0.U_CraftCode = T1.Code" & vbLf & _
                              vbTab & vbTab & ") "
        dtwl = PublicClass.PublicFun.Get_DataRow(qrStr, Connection, "")
        If dtwl.Length > 0 Then
            For i As Integer = 0 To dtwl.Length - 1
                oCon = oCons.Add()
                oCon.Alias = "Code"
                oCon.Operation = BoConditionOperation.co_EQUAL
                oCon.CondVal = dtwl(i).Item("Code")
                ' Each condition is chained with AND to the next; the chain is closed after the
                ' loop.
                oCon.Relationship = BoConditionRelationship.cr_AND
            Next
        Else
            ' When no code qualifies, a single equality condition with an empty value is added
            ' instead, so the chain always ends with a condition to close.
            oCon = oCons.Add()
            oCon.Alias = "Code"
            oCon.Operation = BoConditionOperation.co_EQUAL
            oCon.CondVal = ""
            oCon.Relationship = BoConditionRelationship.cr_AND
        End If
        ' The last condition added gets no relationship, which ends the chain.
        oCon.Relationship = BoConditionRelationship.cr_NONE
        oChoose = oForm.ChooseFromLists.Item("CFL_CraftCode")
        ' SetConditions applies the edited condition set to the list.
        oChoose.SetConditions(oCons)
    End Sub

    ''' <summary>
    ''' Shows or hides the quick-entry fields for one team code. Each field has a label of the same
    ''' name with a "T" prefix, and both are switched together. A team code not listed here changes
    ''' nothing, so the dialog keeps the visibility it already has. With ISOpen False every field is
    ''' hidden. A missing item name stops the method at that line; the error is ignored and later
    ''' items stay unchanged.
    ''' </summary>
    Public Sub SetItemStatus(ByVal uForm As SAPbouiCOM.Form, ByVal TeamCode As String, ByVal ISOpen As Boolean)
        Try
            ' Each listed team sets all 29 fields and their labels explicitly, each item once, so
            ' the result never depends on which team was shown before and the order of the lines
            ' within a branch does not matter.
            If ISOpen = True Then
                ' Team codes are compared exactly, including case and spaces; the CEntry caller
                ' trims the code before passing it.
                If TeamCode = "ZA01" Then  '修边
                    ' Every field is hidden for this team.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZL01" Then   '砂光
                    ' Only machine code, machine name and PITTime are shown.
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    '---------------
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZB01" Then   '装配
                    ' Machine, PITTime and ToolNum are shown; everything else is hidden.
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    '------------------
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    uForm.Items.Item("ToolNum").Visible = True
                    uForm.Items.Item("TToolNum").Visible = True
                ElseIf TeamCode = "ZD01" Then   '喷胶
                    ' Machine and ROUTNum are shown; everything else is hidden.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    '-----------------
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("ROUTNum").Visible = True
                    uForm.Items.Item("TROUTNum").Visible = True
                ElseIf TeamCode = "ZE01" Then   '二次压纹
                    ' Machine, BendNum, CutNum, UpMold, LowMold, Specoef and BendSide are shown.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    '---------------------
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("BendNum").Visible = True
                    uForm.Items.Item("TBendNum").Visible = True
                    uForm.Items.Item("CutNum").Visible = True
                    uForm.Items.Item("TCutNum").Visible = True
                    uForm.Items.Item("UpMold").Visible = True
                    uForm.Items.Item("TUpMold").Visible = True
                    uForm.Items.Item("LowMold").Visible = True
                    uForm.Items.Item("TLowMold").Visible = True
                    uForm.Items.Item("Specoef").Visible = True
                    uForm.Items.Item("TSpecoef").Visible = True
                    uForm.Items.Item("TBendSide").Visible = True
                    uForm.Items.Item("BendSide").Visible = True

                ElseIf TeamCode = "ZF01" Then   '糊瓷
                    ' RollView, JoinNum, JoinLgth, SowNum, PolLgth, PolNum, PuSdFace, DrawFace,
                    ' DrawView, Worklgth, ByBitNum, AcTimes and ItemArea are shown; machine fields
                    ' are hidden.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    '-------------
                    uForm.Items.Item("RollView").Visible = True
                    uForm.Items.Item("TRollView").Visible = True

                    uForm.Items.Item("JoinNum").Visible = True
                    uForm.Items.Item("TJoinNum").Visible = True
                    uForm.Items.Item("JoinLgth").Visible = True
                    uForm.Items.Item("TJoinLgth").Visible = True
                    uForm.Items.Item("TSowNum").Visible = True
                    uForm.Items.Item("SowNum").Visible = True
                    uForm.Items.Item("PolLgth").Visible = True
                    uForm.Items.Item("TPolLgth").Visible = True
                    uForm.Items.Item("PolNum").Visible = True
                    uForm.Items.Item("TPolNum").Visible = True
                    uForm.Items.Item("PuSdFace").Visible = True
                    uForm.Items.Item("TPuSdFace").Visible = True
                    uForm.Items.Item("DrawFace").Visible = True
                    uForm.Items.Item("TDrawFace").Visible = True
                    uForm.Items.Item("DrawView").Visible = True
                    uForm.Items.Item("TDrawView").Visible = True
                    uForm.Items.Item("Worklgth").Visible = True
                    uForm.Items.Item("TWorklgth").Visible = True
                    uForm.Items.Item("ByBitNum").Visible = True
                    uForm.Items.Item("TByBitNum").Visible = True
                    uForm.Items.Item("AcTimes").Visible = True
                    uForm.Items.Item("TAcTimes").Visible = True
                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True
                ElseIf TeamCode = "ZH01" Then   '磨边
                    ' Only ItemArea and DODCode are shown.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    '---------------
                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True

                    uForm.Items.Item("DODCode").Visible = True
                    uForm.Items.Item("TDODCode").Visible = True
                ElseIf TeamCode = "ZP01" Then   '包装
                    ' Only PackLay, SecShape and PackNorm are shown; machine fields are hidden.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    '---------------------
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    '--------------------
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = True
                    uForm.Items.Item("TPackLay").Visible = True
                    uForm.Items.Item("SecShape").Visible = True
                    uForm.Items.Item("TSecShape").Visible = True
                    uForm.Items.Item("PackNorm").Visible = True
                    uForm.Items.Item("TPackNorm").Visible = True

                ElseIf TeamCode = "ZJ01" Then  '低中温批烧
                    ' Only ScrView is shown.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    '---------------------
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    uForm.Items.Item("TScrView").Visible = True
                    uForm.Items.Item("ScrView").Visible = True
                ElseIf TeamCode = "ZK01" Then  '测试
                    ' Every field is hidden for this team as well.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                End If
            Else
                '隐藏所有标准工时便捷录入所包含项目
                uForm.Items.Item("McCode").Visible = False
                uForm.Items.Item("TMcCode").Visible = False
                uForm.Items.Item("McName").Visible = False
                uForm.Items.Item("TMcName").Visible = False
                uForm.Items.Item("PITTime").Visible = False
                uForm.Items.Item("TPITTime").Visible = False
                uForm.Items.Item("ToolNum").Visible = False
                uForm.Items.Item("TToolNum").Visible = False
                uForm.Items.Item("ROUTNum").Visible = False
                uForm.Items.Item("TROUTNum").Visible = False
                uForm.Items.Item("BendNum").Visible = False
                uForm.Items.Item("TBendNum").Visible = False
                uForm.Items.Item("CutNum").Visible = False
                uForm.Items.Item("TCutNum").Visible = False
                uForm.Items.Item("JoinNum").Visible = False
                uForm.Items.Item("TJoinNum").Visible = False
                uForm.Items.Item("JoinLgth").Visible = False
                uForm.Items.Item("TJoinLgth").Visible = False
                uForm.Items.Item("TSowNum").Visible = False
                uForm.Items.Item("SowNum").Visible = False
                uForm.Items.Item("PolLgth").Visible = False
                uForm.Items.Item("TPolLgth").Visible = False
                uForm.Items.Item("PolNum").Visible = False
                uForm.Items.Item("TPolNum").Visible = False
                uForm.Items.Item("PuSdFace").Visible = False
                uForm.Items.Item("TPuSdFace").Visible = False
                uForm.Items.Item("DrawFace").Visible = False
                uForm.Items.Item("TDrawFace").Visible = False
                uForm.Items.Item("DrawView").Visible = False
                uForm.Items.Item("TDrawView").Visible = False
                uForm.Items.Item("Worklgth").Visible = False
                uForm.Items.Item("TWorklgth").Visible = False
                uForm.Items.Item("ByBitNum").Visible = False
                uForm.Items.Item("TByBitNum").Visible = False
                uForm.Items.Item("DODCode").Visible = False
                uForm.Items.Item("TDODCode").Visible = False
                uForm.Items.Item("RollView").Visible = False
                uForm.Items.Item("TRollView").Visible = False
                uForm.Items.Item("PackLay").Visible = False
                uForm.Items.Item("TPackLay").Visible = False
                uForm.Items.Item("SecShape").Visible = False
                uForm.Items.Item("TSecShape").Visible = False
                uForm.Items.Item("PackNorm").Visible = False
                uForm.Items.Item("TPackNorm").Visible = False
                uForm.Items.Item("AcTimes").Visible = False
                uForm.Items.Item("TAcTimes").Visible = False
                uForm.Items.Item("UpMold").Visible = False
                uForm.Items.Item("TUpMold").Visible = False
                uForm.Items.Item("LowMold").Visible = False
                uForm.Items.Item("TLowMold").Visible = False
                uForm.Items.Item("Specoef").Visible = False
                uForm.Items.Item("TSpecoef").Visible = False
                uForm.Items.Item("TScrView").Visible = False
                uForm.Items.Item("ScrView").Visible = False
                uForm.Items.Item("TBendSide").Visible = False
                uForm.Items.Item("BendSide").Visible = False
                uForm.Items.Item("TItemArea").Visible = False
                uForm.Items.Item("ItemArea").Visible = False
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region
#End Region
End Class
End Namespace
