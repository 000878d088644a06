Imports PublicClass

Namespace MMS
Partial Public Class MPS_WOPA
    Inherits BaseForm
    ''' <summary>
    ''' Handles every UI event SAP Business One routes to this form. Most events arrive twice, first
    ''' with pVal.BeforeAction True and then False. Setting the ByRef BubbleEvent to False in the
    ''' before pass stops the event, so its after pass never comes. Each branch below tests
    ''' BeforeAction itself to decide which pass it acts in.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' oForm starts as the form that raised the event. FormUID and pVal.FormUID name the same
        ' form here. The DataLoad branch later points this variable at the new selection form, and
        ' no later step of that call reads it again.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' While a child form opened from this one is registered in Form_ModuleHas, the event is
        ' blocked and the child is brought to the front. There is no Exit Sub here, so the
        ' branches below still run for this event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' Cancelling here stops the event in SAP Business One, but this call still runs its
            ' branches. Branches that act only in the after pass do nothing more, because a
            ' cancelled before pass gets no after pass.
            BubbleEvent = False
            ' The value stored is the child's UniqueID, so this selects the open child, not this
            ' form.
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        ' Branches without a Try of their own end in the Catch at the bottom. BubbleEvent keeps
        ' whatever value it had when the exception was thrown, so an error in a before pass does
        ' not by itself cancel the event.
        Try
            ' These five variables are shared by all the branches. Each branch assigns the ones it
            ' uses before reading them, so nothing carries over between calls. oDBDataSource1 is
            ' used only by the Approve button, and oDBDataSourceLine0 only by the Mat2 list and
            ' the List button.
            Dim oMatrix As SAPbouiCOM.Matrix
            Dim oDBDataSource As SAPbouiCOM.DBDataSource
            Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
            Dim oDBDataSourceLine As SAPbouiCOM.DBDataSource
            Dim oDBDataSourceLine0 As SAPbouiCOM.DBDataSource
            ' The event type picks the branch. Item 1 is handled in two places: its before-pass
            ' checks sit under et_CLICK, and the work after a successful add sits under
            ' et_ITEM_PRESSED.
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' On the order grid only the Rout column reacts to a choose-from-list. Other
                    ' Mat1 columns fall through to the mode switch at the end of this case.
                    If pVal.ItemUID = "Mat1" Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If pVal.ColUID = "Rout" Then
                            ' Routing is taken from the list only for a line that already carries
                            ' a production order number. The cell is written in the after pass,
                            ' and a value that cannot be read leaves the cell unchanged.
                            If oMatrix.Columns.Item("OWORNO").Cells.Item(pVal.Row).Specific.string <> "" Then
                                ' The order-number test wraps both passes, but only the after pass
                                ' writes. The list therefore opens normally on a line that has an
                                ' order number and then fills Rout once a routing is picked.
                                If pVal.BeforeAction = False Then
                                    Try
                                        ' SetCellWithoutValidation writes the cell without raising
                                        ' et_VALIDATE, so no validate handler runs for this
                                        ' change. The value is what
                                        ' PublicFun.Get_CHOOSE_FROM_LIST_Value returns for field
                                        ' Code of this event's selection.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "Rout", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    ElseIf pVal.ItemUID = "Mat2" Then
                        ' Both passes of every Mat2 list event reach this point, so the grid is
                        ' fetched and flushed before the column is even known.
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        oDBDataSourceLine0 = oForm.DataSources.DBDataSources.Add("@SJ_MMSWOPAT")
                        ' FlushToDataSource copies every Mat2 cell into its bound data source, so
                        ' the data source holds the edits typed so far before any cell below is
                        ' set.
                        oMatrix.FlushToDataSource()
                        ' For CardCode the two passes do different jobs. The after pass copies the
                        ' chosen supplier onto a subcontracted line, and the before pass refuses
                        ' the list on a line that is not subcontracted.
                        If pVal.ColUID = "CardCode" Then
                            ' The supplier list fills CardCode and CardName only when the line's
                            ' Subcont box is ticked.
                            If oMatrix.Columns.Item("Subcont").Cells.Item(pVal.Row).Specific.Checked = True Then
                                ' The before pass of a ticked line does nothing, so the supplier
                                ' list opens normally. The write waits for the after pass, once a
                                ' supplier has been picked.
                                If Not pVal.BeforeAction Then
                                    Try
                                        ' Code and name are written in separate Try blocks, so a
                                        ' failed read of one field still lets the other be
                                        ' written.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardCode", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' CardName comes from the same selection as CardCode, so
                                        ' the two cells describe the same supplier unless one read
                                        ' fails.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardName", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0))
                                    Catch ex As Exception
                                    End Try
                                End If
                            ElseIf pVal.ColUID = "CardCode" And oMatrix.Columns.Item("Subcont").Cells.Item(pVal.Row).Specific.Checked <> True Then
                                ' Only the before pass acts for an unticked line. Cancelling there
                                ' keeps the list from opening, so no after pass has to be handled.
                                If pVal.BeforeAction = True Then
                                    Try
                                        ' Any supplier already on the line is cleared along with
                                        ' the refusal, so an unticked line does not keep a
                                        ' supplier chosen earlier by hand.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardCode", "")
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardName", "")
                                    Catch ex As Exception
                                    End Try
                                    ' The message says the current operation is not a
                                    ' subcontracted one. The final True shows it as an error in
                                    ' the status bar.
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前工序不是外协工序!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    ' The Exit Sub below skips the shared mode switch after this
                                    ' Select Case, so the switch to update mode is also made here.
                                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                    ' Cancelling the before pass is what stops the list from
                                    ' opening. The cleared cells stay cleared.
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        ElseIf pVal.ColUID = "Shift" Then
                            ' Shift has no BeforeAction test, so these writes are attempted in
                            ' both passes. Whatever the read returns or throws in the before pass,
                            ' the empty Catch lets the list open.
                            Try
                                ' Team code and name come from the same chosen row. A read that
                                ' fails leaves that cell as it was.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "Shift", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                            Catch ex As Exception
                            End Try
                            Try
                                ' TeamName here comes from the chosen team's Name. The OPCode
                                ' branch below fills the same cell from the operation's U_TeamName
                                ' instead.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "TeamName", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ColUID = "WCRes" Then
                            ' Like Shift, this runs in both passes and needs no order number, so a
                            ' resource can be picked on any line.
                            Try
                                ' The resource code and its name are handled the same way.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "WCRes", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                            Catch ex As Exception
                            End Try
                            Try
                                ' WCResName is set only by this branch. Picking an operation below
                                ' changes WCRes but leaves the name beside it as it was.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "WCResName", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ColUID = "OPCode" Then
                            ' Picking an operation requires an order number on the line. The
                            ' chosen operation's defaults overwrite the line: type, resource,
                            ' team, supplier, check template and remark. OPDesc and TestCont are
                            ' blanked.
                            If Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                ' The whole operation copy happens in the after pass; the before
                                ' pass only lets the list open. A line without an order number
                                ' gets nothing written, even though the list still opens for it.
                                If Not pVal.BeforeAction Then
                                    Try
                                        ' Every field below is read again from the same list
                                        ' selection rather than cached. One chosen operation
                                        ' therefore feeds the code, the name, the type and the
                                        ' lookups that follow.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPCode", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' OPName is written in its own Try, so a failed name read
                                        ' does not stop the code and type from being set.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPName", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' OPType takes the operation's U_OPType. When a user later
                                        ' picks a type other than A or B in this column, the
                                        ' COMBO_SELECT handler clears the supplier.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPType", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPType", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "OPDesc", "")
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "TestCont", "")
                                    Catch ex As Exception
                                    End Try
                                    ' Timing is looked up only when the line has a routing. With
                                    ' no routing, the six timing cells keep whatever they held.
                                    ' With a routing that lacks this operation, they are all
                                    ' blanked, so values from the previously chosen operation
                                    ' never remain.
                                    If Trim(oMatrix.Columns.Item("Rout").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                        ' Each If block that needs a query declares its own
                                        ' sQuery, so the three lookups in this branch do not share
                                        ' a variable.
                                        Dim sQuery As String
                                        ' The Chinese column aliases are the keys read back below.
                                        ' Renaming one here breaks the matching read, and that
                                        ' cell is then left unchanged. Only the first returned row
                                        ' is used.
                                        sQuery = " SELECT ISNULL(U_PTime,0) 准备时间,ISNULL(U_SQty,0) 基准数量, " & Chr(10) & "" & _
                                                 "      ISNULL( U_AccMode,'') 计费模式,ISNULL(U_AccRate,0) 费率, " & Chr(10) & "" & _
                                                 "       ISNULL(U_STime,0) 基准时间,ISNULL(U_TType,'') 时间单位  " & Chr(10) & "" & _
                                                 " FROM  [@SJ_MMSROUT] " & Chr(10) & "" & _
                                                 " WHERE Code = '" & Replace(Trim(oMatrix.Columns.Item("Rout").Cells.Item(pVal.Row).Specific.string), "'", "''") & "' and U_OPCode = '" & Replace(Trim(PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)), "'", "''") & "' "
                                        ' GlobalObject.RecordSet is shared across the add-on and
                                        ' replaced by every query. The values below are read from
                                        ' it before the next lookup in this branch overwrites it.
                                        GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                        ' The WHERE clause matches both the routing Code and
                                        ' U_OPCode, so only rows for this operation within this
                                        ' routing come back.
                                        If GlobalObject.RecordSet.Length > 0 Then
                                            Try
                                                ' The alias 基准时间 carries the routing's U_STime into
                                                ' UnitTime. The List rebuild uses the same mapping
                                                ' when it copies U_STime into U_UnitTime.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "UnitTime", GlobalObject.RecordSet(0)("基准时间"))
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                ' BaseQty takes the routing's U_SQty, which matches
                                                ' the U_SQty to U_BaseQty mapping in the List
                                                ' rebuild.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "BaseQty", GlobalObject.RecordSet(0)("基准数量"))
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                ' AccMode and TType go through ISNULL with '' in the
                                                ' query, so a routing without them blanks these
                                                ' cells instead of leaving them unchanged.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "AccMode", GlobalObject.RecordSet(0)("计费模式"))
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                ' AccRate, like the other numeric fields, goes
                                                ' through ISNULL with 0, so a missing rate writes 0
                                                ' rather than an empty cell.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "AccRate", GlobalObject.RecordSet(0)("费率"))
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                ' PTime takes the routing's U_PTime. The List
                                                ' rebuild puts the same column into U_PTime, and
                                                ' Approve sends it to the ticket's U_PTime.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "PTime", GlobalObject.RecordSet(0)("准备时间"))
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "TType", GlobalObject.RecordSet(0)("时间单位"))
                                            Catch ex As Exception
                                            End Try
                                        Else
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "UnitTime", "")
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "BaseQty", "")
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "AccMode", "")
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "AccRate", "")
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "PTime", "")
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "TType", "")
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    Try
                                        ' Resource, team and team name are replaced with whatever
                                        ' the list returns for the chosen operation, so a resource
                                        ' picked earlier by hand does not survive an operation
                                        ' change.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "WCRes", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WCRes", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' Shift takes the operation's U_Shift. Approve later sends
                                        ' this value into the ticket's U_Shift.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "Shift", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Shift", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "TeamName", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_TeamName", 0))
                                    Catch ex As Exception
                                    End Try
                                    ' Work centre and department are filled only when the
                                    ' operation has a default resource; otherwise WOCE and DEPT
                                    ' keep their old values. TOP 1 takes a single row, and the
                                    ' LEFT JOIN returns '' for DEPT when the work centre has no
                                    ' @SJ_MMSRETM record.
                                    If Trim(PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WCRes", 0)) <> "" Then
                                        Dim sQuery As String
                                        ' The lookup reads the resource again from the list
                                        ' selection, not from the WCRes cell just written. Replace
                                        ' doubles each single quote so it stays inside the SQL
                                        ' literal; for example, O'1 is sent as 'O''1'.
                                        sQuery = " select TOP 1 ISNULL(T0.U_WCCode,'') U_WCCode ,ISNULL(T1.U_DEPT,'') U_DEPT " & Chr(10) & "" & _
                                                " from [@SJ_MMSWCGP] T0 LEFT JOIN   [@SJ_MMSRETM] T1 ON T0.U_WCCode = T1.Code " & Chr(10) & "" & _
                                                " where T0.code = '" & Replace(Trim(PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WCRes", 0)), "'", "''") & "' "
                                        ' The result replaces GlobalObject.RecordSet, so the
                                        ' timing values read earlier in this branch are no longer
                                        ' available from it.
                                        GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                        ' A resource with no @SJ_MMSWCGP record leaves both cells
                                        ' as they were.
                                        If GlobalObject.RecordSet.Length > 0 Then
                                            Try
                                                ' The work centre goes to WOCE, and Approve later
                                                ' copies U_WOCE into the ticket's U_WCenter. Trim
                                                ' removes padding from the database value before it
                                                ' is written.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "WOCE", Trim(GlobalObject.RecordSet(0)("U_WCCode")))
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                ' DEPT becomes the ticket's U_DeptCode when Approve
                                                ' creates the ticket.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "DEPT", Trim(GlobalObject.RecordSet(0)("U_DEPT")))
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    ' Supplier defaults are copied from the operation whether or
                                    ' not the line is subcontracted.
                                    Try
                                        ' The operation's U_CardCode and U_CardName become the
                                        ' line's CardCode and CardName. Approve later copies them
                                        ' into the ticket's U_CardCode and U_CardName.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardCode", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CardCode", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' This write does not depend on the Subcont box, unlike
                                        ' the CardCode list, which refuses a supplier on an
                                        ' unticked line.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CardName", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CardName", 0))
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        ' The template and the check flag come from the
                                        ' operation's U_QCTemp and U_IsCheck.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "CheckDoc", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_QCTemp", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' IsCheck becomes the ticket's U_IsCheck when Approve
                                        ' creates it.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "IsCheck", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_IsCheck", 0))
                                    Catch ex As Exception
                                    End Try

                                    ' The template name is looked up by the template's DocEntry.
                                    ' With no template, CheckName keeps its old value.
                                    If Trim(PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_QCTemp", 0)) <> "" Then
                                        Dim sQuery As String
                                        ' The template is matched by DocEntry, so the operation's
                                        ' U_QCTemp has to hold a DocEntry of @SJ_MMSMMTS for a
                                        ' name to be found.
                                        sQuery = "Select U_CheckName From [@SJ_MMSMMTS] U_CheckName WHERE DocEntry = '" & Replace(Trim(PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_QCTemp", 0)), "'", "''") & "' "
                                        GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                        If GlobalObject.RecordSet.Length > 0 Then
                                            Try
                                                ' The name is read by position, as the first column
                                                ' of the first row, so the column's alias in the
                                                ' query makes no difference.
                                                oMatrix.SetCellWithoutValidation(pVal.Row, "CheckName", Trim(GlobalObject.RecordSet(0)(0)))
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    Try
                                        ' SubRemark takes the operation's U_Remark. Approve sends
                                        ' SubRemark into the ticket's U_Remark.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "SubRemark", PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0))
                                    Catch ex As Exception
                                    End Try

                                End If
                            End If
                        End If
                    End If
                    ' Any choose-from-list on either grid, in either pass, puts a loaded document
                    ' into update mode, so the change is saved with the next press of item 1.
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ' Resizing is handled in the after pass, once SAP Business One has laid out
                    ' the items, so Mat1 already has its new size when RECT is stretched.
                    If pVal.BeforeAction = False Then
                        ' A form that is not yet visible is skipped, so a resize during loading
                        ' leaves RECT as the form definition sets it.
                        If oForm.Visible = True Then
                            ' RECT is stretched to enclose Mat1, with a 5-pixel margin on the
                            ' right and 10 pixels at the bottom. For example, RECT.Left 10,
                            ' Mat1.Left 20 and Mat1.Width 500 give a width of 20 − 10 + 500 + 5 =
                            ' 515.
                            oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                            ' Height follows the same pattern with a 10-pixel bottom margin.
                            ' RECT.Top 5, Mat1.Top 30 and Mat1.Height 200 give 30 − 5 + 200 + 10 =
                            ' 235.
                            oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                        End If
                    End If
                ' et_CLICK arrives for clicks on buttons, folders and grids. Each item below
                ' chooses its own pass, and the SetMenuStatus call after the item branches runs
                ' for every before pass.
                Case SAPbouiCOM.BoEventTypes.et_CLICK    '点击
                    ' Item 1 is the form's add/update button. Both modes click WL_XL first, so
                    ' focus leaves the grids before they are read.
                    If pVal.ItemUID = "1" Then
                        ' sFlag turns True once any schedule line lacks a work ticket. After all
                        ' line checks pass, it decides the header status.
                        Dim sFlag As Boolean: sFlag = False
                        ' Mat1 is read here only for its row count in add mode.
                        Dim Mat1 As SAPbouiCOM.Matrix: Mat1 = oForm.Items.Item("Mat1").Specific
                        Dim oMatrix1 As SAPbouiCOM.Matrix: oMatrix1 = oForm.Items.Item("Mat2").Specific
                        ' All checks for item 1 run in the before pass, so a failure cancels the
                        ' add or update. The after pass of an add is handled under
                        ' et_ITEM_PRESSED.
                        If pVal.BeforeAction = True Then
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                ' Menu_Del_MatErrRow is given the grid, its bound table and
                                ' U_ItemCode. The schedule grid is passed before the order grid.
                                Menu_Del_MatErrRow("Mat2", "@SJ_MMSWOPAT", oForm, "U_ItemCode", "", "", "")
                                Menu_Del_MatErrRow("Mat1", "@SJ_MMSWOPAL", oForm, "U_ItemCode", "", "", "")
                                ' An add is refused when no production order line is left after
                                ' the cleanup above.
                                If Mat1.VisualRowCount = 0 Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    ' Cancelling the before pass stops the add. The form stays in
                                    ' add mode with the data it had after the cleanup.
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                ' Saving is refused while menu 4870 is checked.
                                If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    ' Same cleanup as for an add, but only Mat2 is cleaned here.
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Menu_Del_MatErrRow("Mat2", "@SJ_MMSWOPAT", oForm, "U_ItemCode", "", "", "")
                                    ' The header data source receives U_Status below. Because this
                                    ' before pass lets the update continue, the status is saved
                                    ' with the document.
                                    oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                                    ' The schedule lines are checked in this data source after the
                                    ' flush below, not in the grid cells.
                                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                                    oMatrix1 = oForm.Items.Item("Mat2").Specific
                                    ' Without this flush, edits still sitting in Mat2's cells
                                    ' would be missing from the data source the loop reads.
                                    oMatrix1.FlushToDataSource()
                                    ' Each schedule line is checked in grid order, and the first
                                    ' failing cell gets focus. Data source rows are 0-based and
                                    ' grid rows 1-based, hence i + 1.
                                    For i As Integer = 0 To oDBDataSource.Size - 1
                                        ' The loop stops at the first failure, so one problem is
                                        ' reported per save even when several lines are
                                        ' incomplete.
                                        If Trim(oDBDataSource.GetValue("U_ItemCode", i)) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("物料代码不允许为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            ' Clicking the cell moves focus to the failing value
                                            ' so it can be corrected at once. Data source row i is
                                            ' grid row i + 1.
                                            oMatrix1.Columns.Item("ItemCode").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' OrElse is needed here. With Or, an empty string would
                                        ' also be compared with 0, and converting "" to a number
                                        ' throws.
                                        If Trim(oDBDataSource.GetValue("U_OPOrder", i)) = "" OrElse Trim(oDBDataSource.GetValue("U_OPOrder", i)) = 0 Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("工序序号不能为空或者0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix1.Columns.Item("OPOrder").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' An operation code is required on every line, ticketed or
                                        ' not, because the data source holds all of them.
                                        If Trim(oDBDataSource.GetValue("U_OPCode", i)) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("工序代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix1.Columns.Item("OPCode").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' The check reads U_Subcont "Y" from the data source, not
                                        ' the tick box in the grid.
                                        If Trim(oDBDataSource.GetValue("U_Subcont", i)) = "Y" AndAlso Trim(oDBDataSource.GetValue("U_CardCode", i)) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("委外工序必须指定供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix1.Columns.Item("CardCode").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' Quantity uses the same empty-before-zero test as the
                                        ' operation order.
                                        If Trim(oDBDataSource.GetValue("U_QTY", i)) = "" OrElse Trim(oDBDataSource.GetValue("U_QTY", i)) = 0 Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("加工数量不允许为空或者0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix1.Columns.Item("QTY").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' A single line without a ticket (U_IsApp not "Y") is
                                        ' enough to set the flag.
                                        If Trim(IIf(IsDBNull(oDBDataSource.GetValue("U_IsApp", i)), "", oDBDataSource.GetValue("U_IsApp", i))) <> "Y" Then
                                            sFlag = True
                                        End If
                                    Next
                                    ' The header status is "Y" only when every line has U_IsApp =
                                    ' "Y"; one line without a ticket makes it "N". With no lines
                                    ' at all, the flag stays False and the header is set to "Y".
                                    If sFlag Then
                                        ' N marks a schedule that still has lines to ticket. The
                                        ' List and Approve buttons refuse to work only when
                                        ' U_Status is Y.
                                        oDBDataSourceLine.SetValue("U_Status", 0, "N")
                                    Else
                                        ' Y also results when every line already has U_IsApp Y.
                                        ' The List button then refuses to rebuild, and Approve
                                        ' locks the form.
                                        oDBDataSourceLine.SetValue("U_Status", 0, "Y")
                                    End If

                                End If
                            End If
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" Then
                        ' DataLoad acts only in the after pass, once the click has gone through.
                        If pVal.BeforeAction = False Then
                            ' Loading orders is allowed only in add mode.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' In the after pass, Exit Sub only skips the rest. The click has
                                ' already happened, so BubbleEvent is left alone.
                                Exit Sub
                            End If
                            ' From here on, oForm refers to the new selection form, not this one.
                            ' The pair is recorded in both maps: Form_ModuleHas is keyed by this
                            ' form, which the check at the top uses, and Module_FormModuleHas is
                            ' keyed by the child.
                            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.排程计划单_选择.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                            ' Add throws if this form is already registered. While a child is
                            ' open, the check at the top cancels the before pass, so this after
                            ' pass is not reached again.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            ' The reverse map lets the child find this form from its own UniqueID.
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        End If
                    ElseIf pVal.ItemUID = "List" Then
                        ' List rebuilds the schedule lines from the routings of the order lines in
                        ' Mat1. Lines that already have a work ticket are kept or cancelled, lines
                        ' without one are dropped, and a fresh line is generated for every routing
                        ' operation not yet covered.
                        If pVal.BeforeAction = False Then
                            ' liner holds the ticketed lines whose key still exists in a routing,
                            ' and liner1 the rows of the working table. Both are DataRow arrays
                            ' from PublicFun.Get_DataRow.
                            Dim sQuery As String = "", liner() As DataRow, liner1() As DataRow
                            Dim oDBDataSourceLine1 As SAPbouiCOM.DBDataSource
                            Dim oDBDataSourceLine2 As SAPbouiCOM.DBDataSource
                            Dim sOpOK As String = ""
                            Dim sOpName As String = ""
                            ' iRow indexes the data source in the reconciliation loops. It starts
                            ' at 0 and is stepped back by one after each removal.
                            Dim iRow As Integer = 0
                            ' The Finally of this Try runs SetMatrixStatus and unfreezes the form
                            ' on every way out, including the refusals below.
                            Try
                                ' Rebuilding is refused while menu 4870 is checked, which the
                                ' message calls filter mode.
                                If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                Else

                                    ' Every exit from here also unfreezes the form in the Finally
                                    ' block below.
                                    oForm.Freeze(True)
                                    ' The header data source is read for U_Status here and later
                                    ' for DocNum.
                                    oDBDataSourceLine0 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                                    ' A header with status "Y" is finished, so the form is locked
                                    ' and nothing is rebuilt.
                                    If Trim(oDBDataSourceLine0.GetValue("U_Status", 0)) = "Y" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("单据已创建,停止操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        ' SetItemStatus is called with False for a finished
                                        ' document. Approve calls it the same way once every line
                                        ' has a ticket.
                                        SetItemStatus(False, oForm)
                                        ' The Finally repeats Freeze(False), and both calls leave
                                        ' the form unfrozen.
                                        oForm.Freeze(False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' The on-screen DocNum is used as DocEntry in this query and
                                    ' in those that follow. The two must stay equal for this
                                    ' document, or the queries find none of its lines. The rebuild
                                    ' is refused once any line has a work ticket.
                                    sQuery = "SELECT count(LineId)  FROM [@SJ_MMSWOPAT] T0  WHERE Isnull(T0.U_IsApp,'') = 'Y' And DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'"
                                    GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                    ' The count comes from the saved rows in the database, not the
                                    ' grid, so a ticket created by Approve counts as soon as it
                                    ' exists.
                                    If GlobalObject.RecordSet(0)(0) > 0 Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("已经创建过施工单，不能进行排程操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oForm.Freeze(False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' sFlag records whether the current schedule line matched one
                                    ' of the valid ticketed keys. It is reset for every row.
                                    Dim sFlag As Boolean
                                    Dim Mat1 As SAPbouiCOM.Matrix: Mat1 = oForm.Items.Item("Mat1").Specific
                                    ' The order-line data source is checked, not Mat1's cells,
                                    ' after the flush copies any edits into it.
                                    oDBDataSourceLine1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAL")
                                    ' The flush comes before the checks, so an order number or
                                    ' routing typed but not yet saved counts.
                                    Mat1.FlushToDataSource()
                                    ' Every order line needs an order number and a routing before
                                    ' operations can be generated from it.
                                    For i As Integer = 0 To oDBDataSourceLine1.Size - 1
                                        ' The value is compared without Trim, so only an exactly
                                        ' empty order number fails this test. Nothing has been
                                        ' removed or cleared yet, so a refusal leaves the schedule
                                        ' as it was.
                                        If oDBDataSourceLine1.GetValue("U_OWORNO", i) = "" Then
                                            ' LineId in the message names the order line whose
                                            ' order number is missing.
                                            GlobalObject.SboApplication.SetStatusBarMessage("引用数据：生产订单信息-明细行【" & oDBDataSourceLine1.GetValue("LineId", i) & "】生产订单号缺失,请检查数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Freeze(False)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' A routing is needed because the operations are generated
                                        ' from @SJ_MMSROUT rows looked up by routing code.
                                        If oDBDataSourceLine1.GetValue("U_Rout", i) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & oDBDataSourceLine1.GetValue("U_OWORNO", i) & "】未制定工艺,请完善所有订单工艺后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Freeze(False)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    Next
                                    Dim oMatrix1 As SAPbouiCOM.Matrix: oMatrix1 = oForm.Items.Item("Mat2").Specific
                                    ' New lines are added to this schedule line data source, and
                                    ' the reconciliation edits it.
                                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                                    ' When the saved document has lines with work tickets, the
                                    ' current lines are reconciled against the routings before new
                                    ' lines are added. Otherwise all lines are cleared first.
                                    sQuery = "Select U_Oworno FROM [@SJ_MMSWOPAT] Where U_IsApp = 'Y' and DocEntry = '" & Replace(Trim(oDBDataSourceLine0.GetValue("DocNum", 0)), "'", "''") & "'"
                                    ' Only the length of this result is tested; the order numbers
                                    ' it returns are not read.
                                    GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                    ' The saved data decides the path. Lines ticketed only on
                                    ' screen and not yet saved do not count here.
                                    If GlobalObject.RecordSet.Length > 0 Then
                                        ' Returns the ticketed, non-cancelled lines whose key
                                        ' still exists in the routing of an order line. The key
                                        ' joins order number, routing, operation order and
                                        ' operation code with '*', each part cut to 30 characters.
                                        ' For example, order 1001, routing R1, order 20 and code
                                        ' 100 give "1001*R1*20*100".
                                        sQuery = " select ISNULL(t1.U_OWORNO,'') U_OWORNO,ISNULL(t1.U_Rout,'') U_Rout, ISNULL(t1.U_OPOrder,'') U_OPOrder ,ISNULL(t1.U_OPCode,'') U_OPCode " & Chr(10) & "" & _
                                                 " From [@SJ_MMSWOPAT] t1   " & Chr(10) & "" & _
                                                 " Where t1.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'  " & Chr(10) & "" & _
                                                 "   AND t1.U_OWORNO IS NOT NULL  " & Chr(10) & "" & _
                                                 "   AND ISNULL(U_IsApp,'N') =  'Y' and ISNULL(U_IsCancel,'N') <> 'Y'    " & Chr(10) & "" & _
                                                 "   AND (" & Chr(10) & "" & _
                                                 "        cast(ISNULL(t1.U_OWORNO,'') as nvarchar(30))+'*' " & Chr(10) & "" & _
                                                 "       +cast(ISNULL(t1.U_Rout,'') as nvarchar(30))+'*' " & Chr(10) & "" & _
                                                 "       +cast(ISNULL(t1.U_OPOrder,'') as nvarchar(30))+'*' " & Chr(10) & "" & _
                                                 "       +cast(ISNULL(t1.U_OPCode,'') as nvarchar(30)) " & Chr(10) & "" & _
                                                 "       ) IN   " & Chr(10) & "" & _
                                                 "		(SELECT DISTINCT (cast(ISNULL(t1.U_OWORNO,'') as nvarchar(30))+'*' " & Chr(10) & "" & _
                                                 "		                 +cast(ISNULL(t1.U_Rout,'') as nvarchar(30))+'*' " & Chr(10) & "" & _
                                                 "		                 +cast(ISNULL(t4.U_OPOrder,'') as nvarchar(30))+'*' " & Chr(10) & "" & _
                                                 "		                 +cast(ISNULL(t4.U_OPCode,'') as nvarchar(30)) " & Chr(10) & "" & _
                                                 "		                 )   " & Chr(10) & "" & _
                                                 "		 FROM [@SJ_MMSWOPAL] t1 left join [@SJ_MMSROUT] t4 on t1.U_Rout = t4.Code    " & Chr(10) & "" & _
                                                 "		 WHERE t1.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "' and isnull(t4.u_opcode,'') <> '' order by t1.U_OWORNO,t1.U_OPOrder ) "
                                        ' liner holds the ticketed lines that are still valid. An
                                        ' empty result sends all ticketed lines to cancellation
                                        ' below.
                                        liner = PublicFun.Get_DataRow(sQuery, GlobalObject.Connection, "")
                                        ' liner comes from the saved rows, while the loop compares
                                        ' it with the data source's current values. A ticketed
                                        ' line whose key was changed on screen without saving does
                                        ' not match, and it is cancelled.
                                        If liner.Length > 0 Then
                                            ' Flushed so the loop sees the lines as they stand on
                                            ' screen.
                                            oMatrix1.FlushToDataSource()

                                            ' Ticketed lines whose key is still in a routing are
                                            ' kept. Ticketed lines no longer in it get U_IsCancel
                                            ' = "Y", and lines without a ticket are removed. Lines
                                            ' already cancelled are left as they are.
                                            Do
                                                ' Trace with rows A (ticketed, key valid), B (no
                                                ' ticket) and C (ticketed, key gone). A is kept. B
                                                ' is removed, and iRow steps back. C is read at
                                                ' index 1 and gets U_IsCancel Y. iRow then equals
                                                ' Size 2, and the loop ends.
                                                sFlag = False
                                                ' A NULL cancel flag counts as "N".
                                                If IIf(IsDBNull(oDBDataSource.GetValue("U_IsCancel", iRow)), "N", Trim(oDBDataSource.GetValue("U_IsCancel", iRow))) <> "Y" Then
                                                    ' A line counts as ticketed only when its trimmed
                                                    ' U_IsApp is exactly Y.
                                                    If Trim(oDBDataSource.GetValue("U_IsApp", iRow)) = "Y" Then
                                                        ' Every valid key is compared with this line. The
                                                        ' loop does not stop early, and sFlag stays True
                                                        ' once any key matches.
                                                        For i As Integer = 0 To liner.Length - 1
                                                            ' The four parts are compared after Trim and in
                                                            ' full, not cut to 30 characters as in the SQL key.
                                                            If Trim(oDBDataSource.GetValue("U_OWORNO", iRow)) = Trim(liner(i).Item("U_OWORNO")) _
                                                            And Trim(oDBDataSource.GetValue("U_Rout", iRow)) = Trim(liner(i).Item("U_Rout")) _
                                                            And Trim(oDBDataSource.GetValue("U_OPOrder", iRow)) = Trim(liner(i).Item("U_OPOrder")) _
                                                            And Trim(oDBDataSource.GetValue("U_OPCode", iRow)) = Trim(liner(i).Item("U_OPCode")) Then
                                                                sFlag = True
                                                            End If
                                                        Next
                                                        If sFlag = False Then
                                                            ' Cancelling only sets the flag in the data source.
                                                            ' It reaches the database when the document is next
                                                            ' saved.
                                                            oDBDataSource.SetValue("U_IsCancel", iRow, "Y")
                                                        End If
                                                    Else
                                                        ' RemoveRecord moves the following rows up by one,
                                                        ' so iRow is stepped back to read the same index
                                                        ' again.
                                                        oDBDataSource.RemoveRecord(iRow)
                                                        iRow = iRow - 1
                                                    End If
                                                End If
                                                ' Loop Until compares with the current Size, which
                                                ' shrinks after each removal, so the loop ends once
                                                ' every remaining row has been read.
                                                iRow = iRow + 1
                                            Loop Until iRow = oDBDataSource.Size
                                        Else
                                            ' No ticketed line still matches a routing, so every
                                            ' ticketed line is cancelled and all the others are
                                            ' removed.
                                            Do
                                                sFlag = False
                                                ' Rows already cancelled are skipped in this loop as
                                                ' well, so their flags stay as they are.
                                                If IIf(IsDBNull(oDBDataSource.GetValue("U_IsCancel", iRow)), "N", Trim(oDBDataSource.GetValue("U_IsCancel", iRow))) <> "Y" Then
                                                    If Trim(oDBDataSource.GetValue("U_IsApp", iRow)) = "Y" Then
                                                        ' Every open ticketed line is cancelled here,
                                                        ' because none of the saved ticketed keys matched a
                                                        ' current routing operation.
                                                        oDBDataSource.SetValue("U_IsCancel", iRow, "Y")
                                                    Else
                                                        ' Lines without a ticket are removed. The
                                                        ' working-table insert below brings them back while
                                                        ' their operation still exists in the routing.
                                                        oDBDataSource.RemoveRecord(iRow)
                                                        iRow = iRow - 1
                                                    End If
                                                End If
                                                ' As in the loop above, the step after a removal
                                                ' leaves iRow on the row that moved into the freed
                                                ' index.
                                                iRow = iRow + 1
                                            Loop Until iRow = oDBDataSource.Size
                                        End If
                                    ElseIf GlobalObject.RecordSet.Length = 0 Then
                                        ' No line of this document has a ticket yet, so all lines
                                        ' are regenerated from scratch.
                                        oDBDataSource.Clear()
                                    End If

                                    ' Builds the working table SJ_MMS_PP_100 and fills it in one
                                    ' batch. The table is dropped and recreated on every run, so
                                    ' it only ever holds the rows of the last run. One row is
                                    ' inserted for each routing operation of each order line in
                                    ' this document. Operations whose key already belongs to a
                                    ' line with a work ticket that is not cancelled are skipped.
                                    ' sTime is unit time times quantity plus preparation time,
                                    ' divided by the largest resource count recorded for that
                                    ' resource and operation, or by 1 when none is recorded. For
                                    ' example, unit time 0.5, quantity 100, preparation 10 and a
                                    ' count of 2 give (50 + 10) / 2 = 30. sumTime adds up sTime
                                    ' over every operation of the order's routing, including
                                    ' operations that already have a ticket and get no row here.
                                    ' The insert list, not the table definition, sets the column
                                    ' order, so the select list must match the insert list
                                    ' position for position.
                                    sQuery = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[SJ_MMS_PP_100]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)  " & Chr(10) & "" & _
                                            "-- 删除表  " & Chr(10) & "" & _
                                            "drop table [dbo].[SJ_MMS_PP_100]  " & Chr(10) & "" & _
                                            "  " & Chr(10) & "" & _
                                            "create table SJ_MMS_PP_100 " & Chr(10) & "" & _
                                            "( " & Chr(10) & "" & _
                                            "	ID					int not null,			--rowNumber " & Chr(10) & "" & _
                                            "	U_OWORNO			nvarchar(50) not null,	--生产订单编号  " & Chr(10) & "" & _
                                            "	U_PO				nvarchar(50) null,		--关键字标题  " & Chr(10) & "" & _
                                            "	U_DTL010			nvarchar(50) null,		--关键字(明细) " & Chr(10) & "" & _
                                            "	U_ItemCode			nvarchar(50) null,		--物料代码  " & Chr(10) & "" & _
                                            "	U_ItemName			nvarchar(50) null,		--物料描述 " & Chr(10) & "" & _
                                            "	U_PrdEntry			nvarchar(50) null,		--流程单号 " & Chr(10) & "" & _
                                            "	U_Rout				nvarchar(50) null,		--工艺路线代码 " & Chr(10) & "" & _
                                            "	U_RoutDesc			nvarchar(100) null,		--工艺路线描述 " & Chr(10) & "" & _
                                            "	U_IsCheck			nvarchar(1) null,		--需检验 " & Chr(10) & "" & _
                                            "	U_IsFC			nvarchar(1) null,		--需首检 " & Chr(10) & "" & _
                                            "	U_Subcont 			nvarchar(1) null,		--需委外 " & Chr(10) & "" & _
                                            "	U_OWORHL			nvarchar(1) null,		--按工单核料 " & Chr(10) & "" & _
                                            "	U_OPCode 			nvarchar(50) null,		--工序代码 " & Chr(10) & "" & _
                                            "	U_OPName  			nvarchar(50) null,		--工序描述 " & Chr(10) & "" & _
                                            "	U_OPOrder 			nvarchar(50) null,		--工序序号 " & Chr(10) & "" & _
                                            "	U_ItemArea			numeric(18,6) null,		--工件面积 " & Chr(10) & "" & _
                                            "	U_DODCode			nvarchar(50) null,		--难度等级  " & Chr(10) & "" & _
                                            "	U_QTY 				numeric(18,6) null,		--加工数量  " & Chr(10) & "" & _
                                            "	U_BOM 				nvarchar(50) null,		--BOM版本号 " & Chr(10) & "" & _
                                            "	U_Shift 			nvarchar(50) null,		--班组  " & Chr(10) & "" & _
                                            "	U_TeamName 			nvarchar(50) null,		--班组名称 " & Chr(10) & "" & _
                                            "	U_HowMany 			nvarchar(50) null,		--工艺进度 " & Chr(10) & "" & _
                                            "	U_CardCodeS			nvarchar(50) null,		--委外加工商编码 " & Chr(10) & "" & _
                                            "	U_CardNameS 		nvarchar(100) null,		--委外加工商名称 " & Chr(10) & "" & _
                                            "	U_CheckDoc 			nvarchar(50) null,		--检验模版 " & Chr(10) & "" & _
                                            "	U_OPDesc 			nvarchar(254) null,		--工序内容 " & Chr(10) & "" & _
                                            "	U_TestCont 			nvarchar(50) null,		--检验标准内容 " & Chr(10) & "" & _
                                            "	U_OPType 			nvarchar(50) null,		--检验类型 " & Chr(10) & "" & _
                                            "	U_NOPCode 			nvarchar(50) null,		--下道工序 " & Chr(10) & "" & _
                                            "	U_OPType2			nvarchar(50) null,		--工序位置  " & Chr(10) & "" & _
                                            "	U_SubRemark 		nvarchar(254) null,		--行备注  " & Chr(10) & "" & _
                                            "	U_WCRes 			nvarchar(100) null,		--资源代码 " & Chr(10) & "" & _
                                            "	U_WCCode 			nvarchar(50) null,		--工作中心  " & Chr(10) & "" & _
                                            "	U_DEPT 				nvarchar(50) null,		--车间 " & Chr(10) & "" & _
                                            "	U_DSPHDoc 			nvarchar(50) null,		--返修施工单 " & Chr(10) & "" & _
                                            "	U_FAIHDoc 			nvarchar(50) null,		--不良品处理单 " & Chr(10) & "" & _
                                            "	U_FAIHLine 			nvarchar(50) null,		--不良品处理行号 " & Chr(10) & "" & _
                                            "	U_SalesDoc 			nvarchar(50) null,		--销售订单 " & Chr(10) & "" & _
                                            "	U_CardCodeC			nvarchar(50) null,		--客户编码  " & Chr(10) & "" & _
                                            "	U_SalesLine 		nvarchar(50) null,		--销售行 " & Chr(10) & "" & _
                                            "	U_PTime 			numeric(18,6) null,		--准备时间 " & Chr(10) & "" & _
                                            "	U_SQty 				numeric(18,6) null,		--基准数量 " & Chr(10) & "" & _
                                            "	U_AccMode			nvarchar(50) null,		--计费模式  " & Chr(10) & "" & _
                                            "	U_AccRate 			numeric(18,6) null,		--费率  " & Chr(10) & "" & _
                                            "	U_STime 			numeric(18,6) null,		--开始时间 " & Chr(10) & "" & _
                                            "	U_TType 			nvarchar(50) null,		--时间单位  " & Chr(10) & "" & _
                                            "	U_BluePrintCode 	nvarchar(100) null,		--图号 " & Chr(10) & "" & _
                                            "	StartDate 			datetime null,			--生产订单开始日期 " & Chr(10) & "" & _
                                            "	DueDate 			datetime null,			--生产订单完工日期 " & Chr(10) & "" & _
                                            "	sTime				numeric(18,6) null,		--单个工序对应资源数量的工时(不考虑单位) " & Chr(10) & "" & _
                                            "	sTimePlus			numeric(18,6) null,		--按工艺路线的工序及资源分配的工时行累计(不考虑单位) " & Chr(10) & "" & _
                                            "	sumTime				numeric(18,6) null,		--按工艺路线的工序及资源分配的工时汇总(不考虑单位) " & Chr(10) & "" & _
                                            "	u_sDate 			datetime null,			--工序建议开始日期 " & Chr(10) & "" & _
                                            "	U_eDate 			datetime null,			--工序建议完工日期 " & Chr(10) & "" & _
                                            "	)" & Chr(10) & "" & _
                                            "" & Chr(10) & "" & _
                                            "insert into SJ_MMS_PP_100 " & Chr(10) & "" & _
                                            "(                   " & Chr(10) & "" & _
                                            "	ID               " & Chr(10) & "" & _
                                            "	,U_OWORNO		 " & Chr(10) & "" & _
                                            "	,U_PO			 " & Chr(10) & "" & _
                                            "	,U_DTL010		 " & Chr(10) & "" & _
                                            "	,U_ItemCode		 " & Chr(10) & "" & _
                                            "	,U_ItemName		 " & Chr(10) & "" & _
                                            "	,U_PrdEntry			 " & Chr(10) & "" & _
                                            "	,U_Rout			 " & Chr(10) & "" & _
                                            "	,U_RoutDesc		 " & Chr(10) & "" & _
                                            "	,U_IsCheck		 " & Chr(10) & "" & _
                                            "	,U_IsFC		 " & Chr(10) & "" & _
                                            "	,U_OWORHL		 " & Chr(10) & "" & _
                                            "	,U_Subcont 		 " & Chr(10) & "" & _
                                            "	,U_OPCode 		 " & Chr(10) & "" & _
                                            "	,U_OPName  		 " & Chr(10) & "" & _
                                            "	,U_OPOrder 		 " & Chr(10) & "" & _
                                            "	,U_ItemArea		 " & Chr(10) & "" & _
                                            "	,U_DODCode		 " & Chr(10) & "" & _
                                            "	,U_QTY 			 " & Chr(10) & "" & _
                                            "	,U_BOM 			 " & Chr(10) & "" & _
                                            "	,U_Shift 		 " & Chr(10) & "" & _
                                            "	,U_TeamName 	 " & Chr(10) & "" & _
                                            "	,U_HowMany 		 " & Chr(10) & "" & _
                                            "	,U_CardCodeS	 " & Chr(10) & "" & _
                                            "	,U_CardNameS 	 " & Chr(10) & "" & _
                                            "	,U_CheckDoc 	 " & Chr(10) & "" & _
                                            "	,U_OPDesc 		 " & Chr(10) & "" & _
                                            "	,U_TestCont 	 " & Chr(10) & "" & _
                                            "	,U_OPType 		 " & Chr(10) & "" & _
                                            "	,U_NOPCode 		 " & Chr(10) & "" & _
                                            "	,U_OPType2		 " & Chr(10) & "" & _
                                            "	,U_SubRemark 	 " & Chr(10) & "" & _
                                            "	,U_WCRes 		 " & Chr(10) & "" & _
                                            "	,U_WCCode 		 " & Chr(10) & "" & _
                                            "	,U_DEPT 		 " & Chr(10) & "" & _
                                            "	,U_DSPHDoc 		 " & Chr(10) & "" & _
                                            "	,U_FAIHDoc 		 " & Chr(10) & "" & _
                                            "	,U_FAIHLine 	 " & Chr(10) & "" & _
                                            "	,U_SalesDoc 	 " & Chr(10) & "" & _
                                            "	,U_CardCodeC	 " & Chr(10) & "" & _
                                            "	,U_SalesLine 	 " & Chr(10) & "" & _
                                            "	,U_PTime 		 " & Chr(10) & "" & _
                                            "	,U_SQty 		 " & Chr(10) & "" & _
                                            "	,U_AccMode		 " & Chr(10) & "" & _
                                            "	,U_AccRate 		 " & Chr(10) & "" & _
                                            "	,U_STime 		 " & Chr(10) & "" & _
                                            "	,U_TType 		 " & Chr(10) & "" & _
                                            "	,U_BluePrintCode  " & Chr(10) & "" & _
                                            "	,StartDate 		 " & Chr(10) & "" & _
                                            "	,DueDate 		 " & Chr(10) & "" & _
                                            "	,sTime			 " & Chr(10) & "" & _
                                            "	,sumTime		 " & Chr(10) & "" & _
                                            "	)			 " & Chr(10) & "" & _
                                            "" & Chr(10) & "" & _
                                            " Select ROW_NUMBER() over(order by t1.U_OWORNO,t4.U_OPOrder,t4.U_OPCode) As id " & Chr(10) & "" & _
                                            "		,t1.U_OWORNO " & Chr(10) & "" & _
                                            "		,t1.U_PO " & Chr(10) & "" & _
                                            "		,t1.U_DTL010 " & Chr(10) & "" & _
                                            "		,t1.U_ItemCode " & Chr(10) & "" & _
                                            "		,t1.U_ItemName " & Chr(10) & "" & _
                                            "		,t1.U_PrdEntry " & Chr(10) & "" & _
                                            "		,t1.U_Rout " & Chr(10) & "" & _
                                            "		,isnull(t7.name,'') as name " & Chr(10) & "" & _
                                            "		,isnull(t4.U_IsCheck,'N') as U_IsCheck " & Chr(10) & "" & _
                                            "		,isnull(t4.U_IsFC,'N') as U_IsFC " & Chr(10) & "" & _
                                            "		,isnull(t4.U_OWORHL,'N') " & Chr(10) & "" & _
                                            "		,t4.U_Subcont " & Chr(10) & "" & _
                                            "		,t4.U_OPCode " & Chr(10) & "" & _
                                            "		,t4.U_OPName  " & Chr(10) & "" & _
                                            "		,t4.U_OPOrder " & Chr(10) & "" & _
                                            "		,isnull(t4.U_ItemArea,0) as U_ItemArea " & Chr(10) & "" & _
                                            "		,t4.U_DODCode " & Chr(10) & "" & _
                                            "		,t1.U_QTY " & Chr(10) & "" & _
                                            "		,t1.U_BOM " & Chr(10) & "" & _
                                            "		,t4.U_Shift " & Chr(10) & "" & _
                                            "		,t4.U_TeamName " & Chr(10) & "" & _
                                            "		,t4.U_HowMany " & Chr(10) & "" & _
                                            "		,t4.U_CardCode as U_CardCodeS " & Chr(10) & "" & _
                                            "		,t4.U_CardName as U_CardNameS" & Chr(10) & "" & _
                                            "		,t4.U_CheckDoc " & Chr(10) & "" & _
                                            "		,t4.U_OPDesc " & Chr(10) & "" & _
                                            "		,t4.U_TestCont " & Chr(10) & "" & _
                                            "		,t4.U_OPType " & Chr(10) & "" & _
                                            "		,t4.U_NOPCode " & Chr(10) & "" & _
                                            "		,t4.U_OPType2 " & Chr(10) & "" & _
                                            "		,t4.U_SubRemark " & Chr(10) & "" & _
                                            "		,t4.U_WCRes " & Chr(10) & "" & _
                                            "		,t5.U_WCCode " & Chr(10) & "" & _
                                            "		,t6.U_DEPT " & Chr(10) & "" & _
                                            "		,t1.U_DSPHDoc " & Chr(10) & "" & _
                                            "		,t1.U_FAIHDoc " & Chr(10) & "" & _
                                            "		,t1.U_FAIHLine " & Chr(10) & "" & _
                                            "		,t1.U_SalesDoc " & Chr(10) & "" & _
                                            "		,t1.U_CardCode as U_CardCodeC " & Chr(10) & "" & _
                                            "		,t1.U_SalesLine " & Chr(10) & "" & _
                                            "		,t4.U_PTime " & Chr(10) & "" & _
                                            "		,t4.U_SQty " & Chr(10) & "" & _
                                            "		,t4.U_AccMode " & Chr(10) & "" & _
                                            "		,t4.U_AccRate " & Chr(10) & "" & _
                                            "		,t4.U_STime " & Chr(10) & "" & _
                                            "		,t4.U_TType " & Chr(10) & "" & _
                                            "		,t8.U_BluePrintCode " & Chr(10) & "" & _
                                            "		,t3.StartDate " & Chr(10) & "" & _
                                            "		,t3.DueDate " & Chr(10) & "" & _
                                            "		,(isnull(t4.U_STime,0) * t1.U_QTY + isnull(t4.U_PTime,0))/(case when t9.U_QTY is null then 1 else t9.U_QTY end) as sTime " & Chr(10) & "" & _
                                            "		,t10.sumTime " & Chr(10) & "" & _
                                            " from [@SJ_MMSWOPAL] t1 " & Chr(10) & "" & _
                                            "      left join OWOR t3 on t1.U_OWORNO = t3.DocEntry    " & Chr(10) & "" & _
                                            "      left join [@SJ_MMSROUT] t4 on t1.U_Rout = t4.Code    " & Chr(10) & "" & _
                                            "      left join [@SJ_MMSWCGP] t5 on t4.U_WCRes = t5.Code   " & Chr(10) & "" & _
                                            "      left join [@SJ_MMSRETM] t6 on t5.U_WCCode = t6.Code  " & Chr(10) & "" & _
                                            "      left join [@SJ_MMSROUM] t7 on t1.U_Rout = t7.Code   " & Chr(10) & "" & _
                                            "      left join [OITM] t8 on t1.U_ItemCode = t8.ItemCode  " & Chr(10) & "" & _
                                            "	  left join (	select ibt0.Code,ibt1.U_OPCode,max(ibt1.U_QTY) as U_QTY " & Chr(10) & "" & _
                                            "					from  [@SJ_MMSWCGP] ibt0  " & Chr(10) & "" & _
                                            "						inner join [@SJ_MMSWCGP1] ibt1 on ibt0.Code = ibt1.Code " & Chr(10) & "" & _
                                            "					where ibt1.U_QTY > 0  " & Chr(10) & "" & _
                                            "					group by ibt0.Code,ibt1.U_OPCode  " & Chr(10) & "" & _
                                            "					) t9 on t9.Code = t4.U_WCRes and t9.U_OPCode = t4.U_OPCode  " & Chr(10) & "" & _
                                            "	  left join ( select  iat0.U_OWORNO " & Chr(10) & "" & _
                                            "						  ,iat0.U_Rout " & Chr(10) & "" & _
                                            "						  ,sum((isnull(iat2.U_STime,0) * iat0.U_QTY + isnull(iat2.U_PTime,0))/(case when iat3.U_QTY is null then 1 else iat3.U_QTY end)) as sumTime " & Chr(10) & "" & _
                                            "				  from [@SJ_MMSWOPAL] iat0  " & Chr(10) & "" & _
                                            "					inner join [@SJ_MMSROUM] iat1 on iat1.Code = iat0.U_Rout " & Chr(10) & "" & _
                                            "					inner join [@SJ_MMSROUT] iat2 on iat2.Code = iat1.Code   " & Chr(10) & "" & _
                                            "					left join (	select ibt0.Code,ibt1.U_OPCode,max(ibt1.U_QTY) as U_QTY " & Chr(10) & "" & _
                                            "								from  [@SJ_MMSWCGP] ibt0  " & Chr(10) & "" & _
                                            "									inner join [@SJ_MMSWCGP1] ibt1 on ibt0.Code = ibt1.Code " & Chr(10) & "" & _
                                            "								where ibt1.U_QTY > 0  " & Chr(10) & "" & _
                                            "								group by ibt0.Code,ibt1.U_OPCode  " & Chr(10) & "" & _
                                            "								) iat3 on iat3.Code = iat2.U_WCRes and iat3.U_OPCode = iat2.U_OPCode " & Chr(10) & "" & _
                                            "				  where iat0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'   " & Chr(10) & "" & _
                                            "				  group by iat0.U_OWORNO,iat0.U_Rout " & Chr(10) & "" & _
                                            "				  ) t10 on t10.U_OWORNO = t1.U_OWORNO and t10.U_Rout = t1.U_Rout  " & Chr(10) & "" & _
                                            " where t1.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'  " & Chr(10) & "" & _
                                            "	and isnull(t4.u_opcode,'') <> ''    " & Chr(10) & "" & _
                                            "	and (	cast( isnull(t1.U_OWORNO,'') as nvarchar(30)) " & Chr(10) & "" & _
                                            "				  +N'*'+cast(isnull(t1.U_Rout,'') as nvarchar(30)) " & Chr(10) & "" & _
                                            "				  +N'*'+cast(isnull(t4.U_OPOrder,'') as nvarchar(30)) " & Chr(10) & "" & _
                                            "				  +N'*'+cast(isnull(t4.U_OPCode,'') as nvarchar(30)))  " & Chr(10) & "" & _
                                            "		not in   " & Chr(10) & "" & _
                                            "		(	select distinct ( cast( isnull(t1.U_OWORNO,'') as nvarchar(30)) " & Chr(10) & "" & _
                                            "							  +N'*'+cast(isnull(t1.U_Rout,'') as nvarchar(30)) " & Chr(10) & "" & _
                                            "							  +N'*'+cast(isnull(t1.U_OPOrder,'') as nvarchar(30)) " & Chr(10) & "" & _
                                            "							  +N'*'+cast(isnull(t1.U_OPCode,'') as nvarchar(30)))   " & Chr(10) & "" & _
                                            "			 from [@SJ_MMSWOPAT] t1    " & Chr(10) & "" & _
                                            "			 where t1.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'  " & Chr(10) & "" & _
                                            "				and t1.U_OWORNO is not null  " & Chr(10) & "" & _
                                            "				and isnull(U_IsApp,N'N') =  N'Y'  " & Chr(10) & "" & _
                                            "				and isnull(U_IsCancel,N'N') <> N'Y' )  " & Chr(10) & "" & _
                                            "order by t1.U_OWORNO,t1.U_PrdEntry,t4.U_OPOrder,t4.U_OPCode  " & Chr(10) & "" & _
                                            " " & Chr(10) & "" & _
                                            "--通过累计的工时占比,更新各个工序的开工日期和完工日期 " & Chr(10) & "" & _
                                            "update t0  " & Chr(10) & "" & _
                                            "set t0.sTimePlus = ( select sum(sTime) " & Chr(10) & "" & _
                                            "					 from [SJ_MMS_PP_100]  " & Chr(10) & "" & _
                                            "					 where U_OWORNO = t0.U_OWORNO  " & Chr(10) & "" & _
                                            "					 	and id <= t0.id  " & Chr(10) & "" & _
                                            "					 ) " & Chr(10) & "" & _
                                            "	,t0.u_sDate = case when datediff(day,t0.StartDate,t0.DueDate) = 0 " & Chr(10) & "" & _
                                            "							then t0.StartDate " & Chr(10) & "" & _
                                            "					   else ( select dateadd(day,floor(sum(sTime)/t0.sumTime * datediff(day,t0.StartDate,t0.DueDate)),t0.StartDate) " & Chr(10) & "" & _
                                            "						      from [SJ_MMS_PP_100]  " & Chr(10) & "" & _
                                            "						      where U_OWORNO = t0.U_OWORNO  " & Chr(10) & "" & _
                                            "								and id < t0.id  " & Chr(10) & "" & _
                                            "							  ) " & Chr(10) & "" & _
                                            "					   end " & Chr(10) & "" & _
                                            "	,t0.U_eDate = case when datediff(day,t0.StartDate,t0.DueDate) = 0 " & Chr(10) & "" & _
                                            "							then t0.StartDate " & Chr(10) & "" & _
                                            "					   else ( select dateadd(day,floor(sum(sTime)/t0.sumTime * datediff(day,t0.StartDate,t0.DueDate)),t0.StartDate) " & Chr(10) & "" & _
                                            "						      from [SJ_MMS_PP_100]  " & Chr(10) & "" & _
                                            "						      where U_OWORNO = t0.U_OWORNO  " & Chr(10) & "" & _
                                            "								and id <= t0.id  " & Chr(10) & "" & _
                                            "							  ) " & Chr(10) & "" & _
                                            "					   end " & Chr(10) & "" & _
                                            "from [SJ_MMS_PP_100] t0 " & Chr(10) & "" & _
                                            " "
                                    ' The last statement of the batch dates each operation by its
                                    ' running share of the order's sumTime. The share is applied
                                    ' to the days from StartDate to DueDate and rounded down to
                                    ' whole days. The start date uses the rows before this one and
                                    ' the end date includes this row. Example: a 10-day order with
                                    ' sTime 30, 50 and 20 (sumTime 100). The first operation ends
                                    ' on day floor(0.3 × 10) = 3, the second runs from day 3 to
                                    ' day 8, and the third from day 8 to day 10. The first
                                    ' operation of an order has no earlier rows, so its start
                                    ' comes out NULL. When StartDate and DueDate fall on the same
                                    ' day, both dates are StartDate. IDs follow order number, then
                                    ' operation order, then operation code, and that sequence
                                    ' drives the running sum.
                                    PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                    ' Read back in the same order as the insert, so each order's
                                    ' lines appear per process document in operation order.
                                    sQuery = "select * from [SJ_MMS_PP_100] t0 order by t0.U_OWORNO,t0.U_PrdEntry,t0.U_OPOrder,t0.U_OPCode "
                                    ' liner1 reads the working table after the batch has filled it
                                    ' and set the dates.
                                    liner1 = PublicFun.Get_DataRow(sQuery, GlobalObject.Connection, "")
                                    ' With no rows nothing is added, but the grid is still
                                    ' reloaded after this block, so removals and cancellations
                                    ' show.
                                    If liner1.Length > 0 Then
                                        ' New lines are appended after the iKeptCount lines kept by the
                                        ' reconciliation above.
                                        Dim iKeptCount As Integer = oDBDataSource.Size
                                        For i As Integer = 0 To liner1.Length - 1
                                            ' Records are inserted after the kept lines, so
                                            ' reconciled lines stay first and the new ones follow
                                            ' in working-table order.
                                            oDBDataSource.InsertRecord(iKeptCount + i)
                                            ' VisOrder counts the new lines from 1, whatever
                                            ' number of lines was kept.
                                            oDBDataSource.SetValue("VisOrder", iKeptCount + i, i + 1)
                                            ' Some column names differ between the working table
                                            ' and the line table. U_PrdEntry goes to U_PerDoc,
                                            ' U_RoutDesc to U_RTName, U_CardCodeS to U_CardCode,
                                            ' U_WCCode to U_WOCE, U_STime to U_UnitTime, and
                                            ' U_SQty to U_BaseQty. NULLs become empty strings.
                                            oDBDataSource.SetValue("U_CardCodeC", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_CardCodeC")), "", liner1(i)("U_CardCodeC")))
                                            ' The working table declares U_OWORNO not null, so the
                                            ' value itself is written here.
                                            oDBDataSource.SetValue("U_OWORNO", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OWORNO")), "", liner1(i)("U_OWORNO")))
                                            ' The order dates come from OWOR through a left join,
                                            ' so an order number without an OWOR row leaves both
                                            ' dates unset.
                                            If Not IsDBNull(liner1(i)("StartDate")) Then
                                                ' Dates go into the data source as yyyyMMdd strings.
                                                oDBDataSource.SetValue("U_StartDate", iKeptCount + i, CType(liner1(i)("StartDate"), Date).ToString("yyyyMMdd"))
                                            End If
                                            If Not IsDBNull(liner1(i)("DueDate")) Then
                                                oDBDataSource.SetValue("U_DueDate", iKeptCount + i, CType(liner1(i)("DueDate"), Date).ToString("yyyyMMdd"))
                                            End If
                                            ' U_PO and U_DTL010 come straight from the order line.
                                            oDBDataSource.SetValue("U_PO", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_PO")), "", liner1(i)("U_PO")))
                                            oDBDataSource.SetValue("U_DTL010", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_DTL010")), "", liner1(i)("U_DTL010")))
                                            oDBDataSource.SetValue("U_PerDoc", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_PrdEntry")), "", liner1(i)("U_PrdEntry")))
                                            oDBDataSource.SetValue("U_ItemCode", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_ItemCode")), "", liner1(i)("U_ItemCode")))
                                            oDBDataSource.SetValue("U_ItemName", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_ItemName")), "", liner1(i)("U_ItemName")))
                                            oDBDataSource.SetValue("U_Rout", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_Rout")), "", liner1(i)("U_Rout")))
                                            oDBDataSource.SetValue("U_RTName", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_RoutDesc")), "", liner1(i)("U_RoutDesc")))
                                            ' Order number, routing, operation order and operation
                                            ' code together form the key the next rebuild uses to
                                            ' recognise ticketed lines.
                                            oDBDataSource.SetValue("U_OPCode", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OPCode")), "", liner1(i)("U_OPCode")))
                                            oDBDataSource.SetValue("U_OPName", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OPName")), "", liner1(i)("U_OPName")))
                                            oDBDataSource.SetValue("U_OPDesc", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OPDesc")), "", liner1(i)("U_OPDesc")))
                                            oDBDataSource.SetValue("U_TestCont", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_TestCont")), "", liner1(i)("U_TestCont")))
                                            oDBDataSource.SetValue("U_OPOrder", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OPOrder")), "", liner1(i)("U_OPOrder")))
                                            ' The quantity comes from the order line, so each
                                            ' operation line carries the full order quantity.
                                            oDBDataSource.SetValue("U_QTY", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_QTY")), "", liner1(i)("U_QTY")))
                                            oDBDataSource.SetValue("U_BOM", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_BOM")), "", liner1(i)("U_BOM")))
                                            oDBDataSource.SetValue("U_Shift", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_Shift")), "", liner1(i)("U_Shift")))
                                            oDBDataSource.SetValue("U_TeamName", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_TeamName")), "", liner1(i)("U_TeamName")))
                                            ' U_CardCode gets the routing operation's supplier,
                                            ' while the order line's customer code goes to
                                            ' U_CardCodeC.
                                            oDBDataSource.SetValue("U_CardCode", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_CardCodeS")), "", liner1(i)("U_CardCodeS")))
                                            oDBDataSource.SetValue("U_CardName", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_CardNameS")), "", liner1(i)("U_CardNameS")))
                                            oDBDataSource.SetValue("U_CheckDoc", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_CheckDoc")), "", liner1(i)("U_CheckDoc")))
                                            oDBDataSource.SetValue("U_OPType", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OPType")), "", liner1(i)("U_OPType")))
                                            oDBDataSource.SetValue("U_NOPCode", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_NOPCode")), "", liner1(i)("U_NOPCode")))
                                            oDBDataSource.SetValue("U_OPType2", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OPType2")), "", liner1(i)("U_OPType2")))
                                            oDBDataSource.SetValue("U_SubRemark", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_SubRemark")), "", liner1(i)("U_SubRemark")))
                                            ' U_WCRes is the routing operation's resource. The
                                            ' work centre and department written beside it come
                                            ' from that resource's @SJ_MMSWCGP and @SJ_MMSRETM
                                            ' records.
                                            oDBDataSource.SetValue("U_WCRes", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_WCRes")), "", liner1(i)("U_WCRes")))
                                            oDBDataSource.SetValue("U_WOCE", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_WCCode")), "", liner1(i)("U_WCCode")))
                                            oDBDataSource.SetValue("U_DTL010", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_DTL010")), "", liner1(i)("U_DTL010")))
                                            oDBDataSource.SetValue("U_DEPT", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_DEPT")), "", liner1(i)("U_DEPT")))
                                            oDBDataSource.SetValue("U_DSPHDoc", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_DSPHDoc")), "", liner1(i)("U_DSPHDoc")))
                                            oDBDataSource.SetValue("U_FAIHDoc", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_FAIHDoc")), "", liner1(i)("U_FAIHDoc")))
                                            oDBDataSource.SetValue("U_FAIHLine", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_FAIHLine")), "", liner1(i)("U_FAIHLine")))
                                            oDBDataSource.SetValue("U_SalesDoc", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_SalesDoc")), "", liner1(i)("U_SalesDoc")))
                                            oDBDataSource.SetValue("U_SalesLine", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_SalesLine")), "", liner1(i)("U_SalesLine")))
                                            ' U_STime is the routing's unit time, the same value
                                            ' the working table multiplies by quantity when it
                                            ' computes sTime.
                                            oDBDataSource.SetValue("U_UnitTime", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_STime")), "", liner1(i)("U_STime")))
                                            oDBDataSource.SetValue("U_PTime", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_PTime")), "", liner1(i)("U_PTime")))
                                            oDBDataSource.SetValue("U_BaseQty", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_SQty")), "", liner1(i)("U_SQty")))
                                            oDBDataSource.SetValue("U_AccMode", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_AccMode")), "", liner1(i)("U_AccMode")))
                                            oDBDataSource.SetValue("U_TType", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_TType")), "", liner1(i)("U_TType")))
                                            oDBDataSource.SetValue("U_AccRate", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_AccRate")), "", liner1(i)("U_AccRate")))
                                            ' Approve later passes U_HowMany through CInt,
                                            ' treating an empty value as 0.
                                            oDBDataSource.SetValue("U_HowMany", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_HowMany")), "", liner1(i)("U_HowMany")))
                                            ' The insert wraps U_IsCheck, U_IsFC and U_OWORHL in
                                            ' ISNULL with N, so these three always carry a value.
                                            oDBDataSource.SetValue("U_IsCheck", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_IsCheck")), "", liner1(i)("U_IsCheck")))
                                            oDBDataSource.SetValue("U_IsFC", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_IsFC")), "", liner1(i)("U_IsFC")))
                                            oDBDataSource.SetValue("U_OWORHL", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_OWORHL")), "", liner1(i)("U_OWORHL")))
                                            ' U_Subcont is copied without a default, so it stays
                                            ' empty when the routing operation has no flag.
                                            oDBDataSource.SetValue("U_Subcont", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_Subcont")), "", liner1(i)("U_Subcont")))
                                            ' No DBNull check is needed, because the insert
                                            ' replaced a missing area with 0.
                                            oDBDataSource.SetValue("U_ItemArea", iKeptCount + i, CDbl(liner1(i)("U_ItemArea")))
                                            ' U_DODCode comes from the routing operation, not from
                                            ' the order line.
                                            oDBDataSource.SetValue("U_DODCode", iKeptCount + i, IIf(IsDBNull(liner1(i)("U_DODCode")), "", liner1(i)("U_DODCode")))
                                            ' This is where the NULL start of each order's first
                                            ' operation is replaced by the order's start date.
                                            If Not IsDBNull(liner1(i)("u_sDate")) Then
                                                ' Dates are read as Date and written as yyyyMMdd
                                                ' text, the same form used for the order dates
                                                ' above.
                                                oDBDataSource.SetValue("U_SDate", iKeptCount + i, CType(liner1(i)("u_sDate"), Date).ToString("yyyyMMdd"))
                                            Else
                                                ' StartDate is the order's start date from OWOR.
                                                oDBDataSource.SetValue("U_SDate", iKeptCount + i, CType(liner1(i)("StartDate"), Date).ToString("yyyyMMdd"))
                                            End If
                                            ' Unlike the start date, an empty end date has no
                                            ' fallback and leaves U_EDate unset.
                                            If Not IsDBNull(liner1(i)("U_EDate")) Then
                                                oDBDataSource.SetValue("U_EDate", iKeptCount + i, CType(liner1(i)("U_EDate"), Date).ToString("yyyyMMdd"))
                                            End If
                                        Next
                                    End If
                                    ' The grid is reloaded from the data source, and a loaded
                                    ' document moves to update mode so the new lines are saved.
                                    oMatrix1.LoadFromDataSource()
                                    ' A document that was already loaded moves to update mode, so
                                    ' the rebuilt lines are saved with the next press of item 1.
                                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                ' SetMatrixStatus(oForm) runs on every exit from this Try,
                                ' refusals included, and after the grid has been reloaded when the
                                ' rebuild succeeds.
                                SetMatrixStatus(oForm)
                                oForm.Freeze(False)
                            End Try

                        End If
                    ElseIf pVal.ItemUID = "F1" Then
                        If pVal.BeforeAction = True Then
                            ' Pane 1 is set in the before pass of the folder click.
                            oForm.PaneLevel = 1
                        End If
                    ElseIf pVal.ItemUID = "F2" Then
                        ' Switching to pane 2 clears WL_XL and selects O1. When menu 4870 is
                        ' checked, it is activated again, which leaves what the other branches
                        ' treat as filter mode.
                        If pVal.BeforeAction = False Then
                            ' Pane 2 is set in the after pass, once the folder click has been
                            ' processed.
                            oForm.PaneLevel = 2
                            ' WL_XL is emptied through the late-bound STRING property. Visual
                            ' Basic resolves late-bound member names regardless of case.
                            oForm.Items.Item("WL_XL").Specific.STRING = ""
                            oForm.Items.Item("O1").Specific.Selected = True
                            If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                GlobalObject.SboApplication.Menus.Item("4870").Activate()
                            End If
                            ' Mat2 is made editable every time pane 2 opens, whatever an earlier
                            ' SetMatrixStatus or SetItemStatus call left.
                            oForm.Items.Item("Mat2").Enabled = True
                        End If
                    ElseIf pVal.ItemUID = "selected" Then
                        ' Presets U_Choose on lines without a work ticket; ticketed lines are not
                        ' touched. Button 1 chooses every operation except codes 100 and 110.
                        ' Button 2 chooses every operation except 120. Button 3 cancels the event.
                        ' Only the choice flags change here.
                        If pVal.BeforeAction = False Then
                            ' bRes receives the number of the pressed button from MessageBox.
                            Dim bRes As Integer
                            Dim sQuery As String = ""
                            Dim sDocNum As String = 0, sDocEntr As String = ""
                            Dim oDBDataSourceLine1 As SAPbouiCOM.DBDataSource
                            Dim oDBDataSourceLine2 As SAPbouiCOM.DBDataSource
                            oMatrix = oForm.Items.Item("Mat2").Specific
                            oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                            ' U_Choose is read and written in the schedule line data source, and
                            ' the grid is refreshed from it afterwards.
                            oDBDataSourceLine2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                            ' MessageBox returns the 1-based number of the pressed button.
                            bRes = GlobalObject.SboApplication.MessageBox("请确认本次排程订卷、熔接工序是否合并？ " & Chr(10) & Chr(13) & "选择【合并】将自动将生产订单中的 100钉卷、110熔接工序 替换为 120钉卷熔接（替换操作不可逆）并选中勾选钉卷熔接工序", 3, "合并", "不合并", "取消")
                            ' Button 1 is 合并 (merge). It leaves operations 100 and 110 unchosen
                            ' and chooses every other open line, 120 included.
                            If bRes = 1 Then
                                ' The flush comes first so unsaved edits reach the data source.
                                ' Otherwise LoadFromDataSource would replace them with the older
                                ' values.
                                oMatrix.FlushToDataSource()
                                For i As Integer = 0 To oDBDataSourceLine2.Size - 1
                                    If Trim(oDBDataSourceLine2.GetValue("U_IsApp", i)) <> "Y" Then
                                        ' Codes are compared as trimmed text, so only exactly 100
                                        ' and 110 are left out.
                                        If Trim(oDBDataSourceLine2.GetValue("U_OPCode", i)) <> "100" And Trim(oDBDataSourceLine2.GetValue("U_OPCode", i)) <> "110" Then
                                            oDBDataSourceLine2.SetValue("U_Choose", i, "Y")
                                        Else
                                            oDBDataSourceLine2.SetValue("U_Choose", i, "N")
                                        End If
                                    End If
                                Next
                                oMatrix.LoadFromDataSource()
                                ' A loaded document moves to update mode, so the changed choice
                                ' flags are saved with the next press of item 1.
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                End If
                            ElseIf bRes = 2 Then
                                ' Button 2 is 不合并 (do not merge). Every open line except operation
                                ' 120 is chosen.
                                oMatrix.FlushToDataSource()
                                For i As Integer = 0 To oDBDataSourceLine2.Size - 1
                                    If Trim(oDBDataSourceLine2.GetValue("U_IsApp", i)) <> "Y" Then
                                        If Trim(oDBDataSourceLine2.GetValue("U_OPCode", i)) <> "120" Then
                                            oDBDataSourceLine2.SetValue("U_Choose", i, "Y")
                                        Else
                                            oDBDataSourceLine2.SetValue("U_Choose", i, "N")
                                        End If
                                    End If
                                Next
                                oMatrix.LoadFromDataSource()
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                End If
                            Else
                                ' Any other result, the third button included, changes nothing,
                                ' and the handler ends here.
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    ElseIf pVal.ItemUID = "isNY" Then
                        ' isNY works like the selected button, but it touches only open lines
                        ' whose operation name is 捺印, and it asks yes, no or cancel.
                        If pVal.BeforeAction = False Then
                            Dim bRes As Integer
                            Dim sQuery As String = ""
                            Dim sDocNum As String = 0, sDocEntr As String = ""
                            Dim oDBDataSourceLine1 As SAPbouiCOM.DBDataSource
                            Dim oDBDataSourceLine2 As SAPbouiCOM.DBDataSource
                            oMatrix = oForm.Items.Item("Mat2").Specific
                            oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                            oDBDataSourceLine2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                            bRes = GlobalObject.SboApplication.MessageBox("请选择是否有捺印工序?", 3, "是", "否", "取消")
                            ' Yes chooses every open 捺印 line. Lines with other names keep the
                            ' choice they had.
                            If bRes = 1 Then
                                oMatrix.FlushToDataSource()
                                For i As Integer = 0 To oDBDataSourceLine2.Size - 1
                                    If Trim(oDBDataSourceLine2.GetValue("U_IsApp", i)) <> "Y" Then
                                        ' The match is on the operation name, not its code, so an
                                        ' operation whose name differs from 捺印 is not picked up.
                                        If Trim(oDBDataSourceLine2.GetValue("U_OPName", i)) = "捺印" Then
                                            oDBDataSourceLine2.SetValue("U_Choose", i, "Y")
                                        End If
                                    End If
                                Next
                                oMatrix.LoadFromDataSource()
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                End If
                            ElseIf bRes = 2 Then
                                ' No removes the choice from the open 捺印 lines and leaves every
                                ' other line as it was.
                                oMatrix.FlushToDataSource()
                                For i As Integer = 0 To oDBDataSourceLine2.Size - 1
                                    If Trim(oDBDataSourceLine2.GetValue("U_IsApp", i)) <> "Y" Then
                                        If Trim(oDBDataSourceLine2.GetValue("U_OPName", i)) = "捺印" Then
                                            oDBDataSourceLine2.SetValue("U_Choose", i, "N")
                                        End If
                                    End If
                                Next
                                oMatrix.LoadFromDataSource()
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                End If
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    ElseIf pVal.ItemUID = "AppDate" Then
                        ' AppDate runs in both passes. The before pass checks the date range, and
                        ' the after pass spreads each order's range over its open lines.
                        Dim oDBDataSourceLine2 As SAPbouiCOM.DBDataSource
                        ' sRow and sCol record a cell to focus after a failed check. sRow stays 0
                        ' when nothing failed.
                        Dim sRow As Integer = 0
                        Dim sCol As String = ""
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                        oDBDataSourceLine2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                        ' The Finally below reloads Mat2, focuses any recorded cell, moves a
                        ' loaded document to update mode and unfreezes the form on every way out
                        ' of this Try.
                        Try
                            ' The menu check runs in both passes, so in the before pass it cancels
                            ' the click before any date is read.
                            If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' The form is frozen in each pass, and each pass's Finally
                                ' unfreezes it again.
                                oForm.Freeze(True)
                                ' WL_XL is clicked in both passes to take focus off Mat2 before
                                ' its data is used.
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                If pVal.BeforeAction = True Then
                                    ' The flush in the before pass puts edits into the data
                                    ' source, which the after pass then reads without flushing
                                    ' again.
                                    oMatrix.FlushToDataSource()
                                    ' Both dates are required, and the start may not be later than
                                    ' the end. Any failure here cancels the event, so the after
                                    ' pass never runs.
                                    If Trim(oForm.Items.Item("FromDate").Specific.string) = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("排程开始日期不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If Trim(oForm.Items.Item("ToDate").Specific.string) = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("排程结束日期不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Both texts are parsed with the current culture's date
                                    ' format.
                                    If CType(oForm.Items.Item("FromDate").Specific.string, Date) > CType(Trim(oForm.Items.Item("ToDate").Specific.string), Date) Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("排程开始日期不能晚于结束日期！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                ElseIf pVal.BeforeAction = False Then
                                    '**********20190831  从生产订单行数heUDF U_ReqDocDate 读取改为总时间占比方式读取
                                    Dim htLineCount As New Hashtable
                                    ' htDayOffset holds each order's running day offset as a
                                    ' Double, so fractions carry over from one line to the next.
                                    Dim htDayOffset As New Hashtable
                                    ' htLinesDone counts, per order, the lines already dated in
                                    ' the second pass.
                                    Dim htLinesDone As New Hashtable
                                    ' htUnitTimeSum holds each order's total unit time, the
                                    ' denominator of every share.
                                    Dim htUnitTimeSum As New Hashtable
                                    ' iTemp holds counters, iTemp3 the running offset, and iTemp4
                                    ' a partial unit-time sum.
                                    Dim iTemp As Integer
                                    Dim iTemp3 As Double
                                    Dim iTemp4 As Double
                                    ' The range is read from the FromDate and ToDate items, while
                                    ' the same-day and single-line cases copy the header fields
                                    ' U_FromDate and U_ToDate. The two must hold the same dates
                                    ' for all lines to agree.
                                    Dim dFromDate As Date = CType(oForm.Items.Item("FromDate").Specific.string, Date)
                                    Dim dToDate As Date = CType(oForm.Items.Item("ToDate").Specific.string, Date)
                                    Dim dTemp As Date
                                    ' Whole days between the two dates; the 1st to the 11th gives
                                    ' 10.
                                    Dim spanDays As Integer = DateDiff(DateInterval.Day, dFromDate, dToDate)
                                    ' The first pass covers only lines without a work ticket. htLineCount
                                    ' counts those lines per order, htUnitTimeSum sums their unit time per
                                    ' order, and htDayOffset starts each order's running day offset at 0.
                                    ' A line where both unit time and preparation time are 0 stops
                                    ' the run, and the Finally block below focuses its cell.
                                    For i As Integer = 0 To oDBDataSourceLine2.Size - 1
                                        ' Ticketed lines are left out of both passes, so this
                                        ' routine does not change their dates.
                                        If Trim(oDBDataSourceLine2.GetValue("U_IsApp", i)) <> "Y" Then
                                            ' Converting text that is not a number to Double
                                            ' throws. The empty Catch ends the run, and the
                                            ' Finally still reloads the grid.
                                            If CType(oDBDataSourceLine2.GetValue("U_UnitTime", i), Double) = 0 AndAlso CType(oDBDataSourceLine2.GetValue("U_PTime", i), Double) = 0 Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("单件标准工时 和 准备时间 不能同时为空 - 生产订单[" & Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)) & "]对应工序[" & Trim(oDBDataSourceLine2.GetValue("U_OPCode", i)) & "]", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                If CType(oDBDataSourceLine2.GetValue("U_UnitTime", i), Double) = 0 Then
                                                    ' sRow is the 1-based grid row of the failing line.
                                                    sRow = i + 1
                                                    sCol = "UnitTime"
                                                Else
                                                    sRow = i + 1
                                                    sCol = "PTime"
                                                End If
                                                ' This is the after pass, so the flag does not undo
                                                ' the click. Exit Sub leaves through the Finally,
                                                ' which focuses the recorded cell.
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                            ' Order numbers are trimmed before they are used as
                                            ' keys, so values that differ only in surrounding
                                            ' spaces count as one order.
                                            If Not htLineCount.ContainsKey(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) Then
                                                htLineCount.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), 1)
                                                ' An order's running offset starts at 0 the first
                                                ' time one of its open lines is seen.
                                                If Not htDayOffset.ContainsKey(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) Then
                                                    htDayOffset.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), 0)
                                                End If
                                            Else
                                                ' Hashtable values are Object, so the + 1 is
                                                ' resolved at run time. Remove followed by Add
                                                ' replaces the count under the same key.
                                                iTemp = htLineCount.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) + 1
                                                htLineCount.Remove(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                htLineCount.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), iTemp)
                                            End If
                                            If Not htUnitTimeSum.ContainsKey(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) Then
                                                ' An order's first unit time starts its sum. For
                                                ' unit times 2, 5 and 3 the sum ends at 10.
                                                htUnitTimeSum.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), CType(oDBDataSourceLine2.GetValue("U_UnitTime", i), Double))
                                            Else
                                                iTemp4 = htUnitTimeSum.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                htUnitTimeSum.Remove(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                htUnitTimeSum.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), iTemp4 + CType(oDBDataSourceLine2.GetValue("U_UnitTime", i), Double))
                                            End If
                                        End If
                                    Next
                                    ' The second pass runs in grid order. "First" and "last"
                                    ' therefore mean position in the grid, not operation order,
                                    ' and the lines of one order need not be next to each other.
                                    ' Only unit time sets the shares; quantity and preparation
                                    ' time play no part. Example: a 10-day range and three lines
                                    ' with unit times 2, 5 and 3. The first line runs from
                                    ' FromDate to day 2, the second from day 2 to day 7, and the
                                    ' last from day 7 to ToDate.
                                    For i As Integer = 0 To oDBDataSourceLine2.Size - 1
                                        If Trim(oDBDataSourceLine2.GetValue("U_IsApp", i)) <> "Y" Then
                                            ' With a single-day range, or an order with only one
                                            ' open line, the line gets the full header range.
                                            If spanDays = 0 Then  '开始日期和结束日期是同一天
                                                ' The header values are copied as stored, already in
                                                ' the data source's yyyyMMdd form.
                                                oDBDataSourceLine2.SetValue("U_SDate", i, oDBDataSourceLine.GetValue("U_FromDate", 0))
                                                ' Both header dates are copied unchanged, so every
                                                ' open line gets the same range.
                                                oDBDataSourceLine2.SetValue("U_EDate", i, oDBDataSourceLine.GetValue("U_ToDate", 0))
                                            ElseIf htLineCount.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) = 1 Then  '生产订单下只有一个工序
                                                oDBDataSourceLine2.SetValue("U_SDate", i, oDBDataSourceLine.GetValue("U_FromDate", 0))
                                                oDBDataSourceLine2.SetValue("U_EDate", i, oDBDataSourceLine.GetValue("U_ToDate", 0))
                                            Else
                                                ' htLinesDone counts the lines of this order handled so far.
                                                ' Comparing it with htLineCount finds the order's last line.
                                                If Not htLinesDone.ContainsKey(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) Then  '生产订单的第一个工序
                                                    ' In grid order, the first open line of an order
                                                    ' always starts on FromDate.
                                                    htLinesDone.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), 1)
                                                    oDBDataSourceLine2.SetValue("U_SDate", i, oDBDataSourceLine.GetValue("U_FromDate", 0))
                                                    ' The share is cut to six decimals before it is
                                                    ' added, and the running offset keeps the fraction;
                                                    ' only the date is rounded down to whole days.
                                                    ' Example: 10 × 1/3 adds 3.333333, so this line ends
                                                    ' on day 3 and the next line continues from
                                                    ' 3.333333.
                                                    iTemp3 = CType(htDayOffset.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))), Double) + Math.Floor(spanDays * (CType(oDBDataSourceLine2.GetValue("U_UnitTime", i), Double) / htUnitTimeSum.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))) * 1000000) / 1000000
                                                    htDayOffset.Remove(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                    htDayOffset.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), iTemp3)
                                                    ' The date is FromDate plus the whole days of the
                                                    ' running offset, so an offset of 3.9 gives FromDate
                                                    ' + 3.
                                                    dTemp = DateAdd(DateInterval.Day, Math.Floor(iTemp3), dFromDate)
                                                    ' With shares 2/10, 5/10 and 3/10 of 10 days, the
                                                    ' first end date is FromDate + 2.
                                                    oDBDataSourceLine2.SetValue("U_EDate", i, dTemp.ToString("yyyyMMdd"))
                                                Else  '生产订单的后续工序
                                                    ' The line is counted before the comparison below,
                                                    ' so the count equals htLineCount exactly on the
                                                    ' order's last open line.
                                                    iTemp = htLinesDone.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) + 1
                                                    htLinesDone.Remove(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                    htLinesDone.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), iTemp)
                                                    ' The stored offset is where the previous line of
                                                    ' this order ended, so consecutive lines share a
                                                    ' boundary day.
                                                    iTemp3 = htDayOffset.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                    ' Every line except the order's last ends at its
                                                    ' running offset. The last line always ends on
                                                    ' ToDate, so the order fills the whole range even
                                                    ' after rounding.
                                                    If Not htLinesDone.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) = htLineCount.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))) Then
                                                        ' The start is the previous end rounded down; an
                                                        ' offset of 3.333333 gives FromDate + 3.
                                                        dTemp = DateAdd(DateInterval.Day, Math.Floor(iTemp3), dFromDate)
                                                        oDBDataSourceLine2.SetValue("U_SDate", i, dTemp.ToString("yyyyMMdd"))
                                                        ' The new offset adds this line's share to the
                                                        ' previous one. 3.333333 + 10 × 1/3 gives 6.666666,
                                                        ' so the line ends on FromDate + 6.
                                                        iTemp3 = CType(htDayOffset.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i))), Double) + Math.Floor(spanDays * (CType(oDBDataSourceLine2.GetValue("U_UnitTime", i), Double) / htUnitTimeSum.Item(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))) * 1000000) / 1000000
                                                        dTemp = DateAdd(DateInterval.Day, Math.Floor(iTemp3), dFromDate)
                                                        oDBDataSourceLine2.SetValue("U_EDate", i, dTemp.ToString("yyyyMMdd"))
                                                        htDayOffset.Remove(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)))
                                                        htDayOffset.Add(Trim(oDBDataSourceLine2.GetValue("U_OWORNO", i)), iTemp3)
                                                    Else  '最后一个工序
                                                        ' The last line starts where the previous line of
                                                        ' its order ended.
                                                        dTemp = DateAdd(DateInterval.Day, Math.Floor(iTemp3), dFromDate)
                                                        oDBDataSourceLine2.SetValue("U_SDate", i, dTemp.ToString("yyyyMMdd"))
                                                        ' The end is the header's ToDate as stored, so no
                                                        ' share is computed for the last line.
                                                        oDBDataSourceLine2.SetValue("U_EDate", i, oDBDataSourceLine.GetValue("U_ToDate", 0))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The final False shows this as a success message rather than
                                    ' an error.
                                    GlobalObject.SboApplication.SetStatusBarMessage("日期分配完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            End If
                        Catch ex As Exception
                        Finally
                            ' Runs on every exit, including the validation exits, so the grid
                            ' always shows the data source again. A cell recorded by a failed
                            ' check gets focus.
                            oMatrix.LoadFromDataSource()
                            ' A cell is focused only when a check recorded both a row and a
                            ' column.
                            If sRow > 0 And sCol <> "" Then
                                Try
                                    ' A failed click is ignored so the rest of the Finally still
                                    ' runs.
                                    oMatrix.Columns.Item(sCol).Cells.Item(sRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                Catch ex As Exception

                                End Try

                            End If

                            ' A refused run also moves a loaded document to update mode here,
                            ' because the Finally runs on every path.
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.ItemUID = "Approve" Then
                        ' Approve acts in the after pass. It creates one work ticket in
                        ' @SJ_MMSDSPH for each chosen line that has none yet.
                        If pVal.BeforeAction = False Then
                            If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Dim i As Integer, bFlag As Boolean
                                Dim sQuery As String = ""
                                Dim liner As DataRow()
                                Dim oDBDataSourceLine2 As SAPbouiCOM.DBDataSource
                                Try
                                    ' Freezing covers the whole run, and the Finally unfreezes the
                                    ' form even after an exception.
                                    oForm.Freeze(True)
                                    oMatrix = oForm.Items.Item("Mat2").Specific
                                    oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                                    ' OK mode means the document has no unsaved changes, so the
                                    ' database checks below see the same lines as the grid.
                                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oForm.Freeze(False)
                                        BubbleEvent = False
                                        Exit Sub
                                    ElseIf oMatrix.VisualRowCount = 0 Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("请先进行计划排程!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oForm.Freeze(False)
                                        BubbleEvent = False
                                        Exit Sub
                                    ElseIf oMatrix.VisualRowCount = 1 AndAlso Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(1).Specific.string) = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("请先进行计划排程!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oForm.Freeze(False)
                                        BubbleEvent = False
                                        Exit Sub
                                    ElseIf Trim(oDBDataSourceLine.GetValue("U_Status", 0)) = "Y" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("施工单已创建,停止操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        SetItemStatus(False, oForm)
                                        oForm.Freeze(False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    '检测数据的完整性
                                    sQuery = " SELECT TOP 1 '1',U_OWORNO " & Chr(10) & "" & _
                                             " FROM [@SJ_MMSWOPAT]   " & Chr(10) & "" & _
                                             " Where  DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.STRING), "'", "''") & "'  AND U_OWORNO NOT IN  " & Chr(10) & "" & _
                                             "                                      (   " & Chr(10) & "" & _
                                             "                                       SELECT U_OWORNO   " & Chr(10) & "" & _
                                             "                                       FROM [@SJ_MMSWOPAT]  " & Chr(10) & "" & _
                                             "                                       Where ISNULL(U_OPType2,'') = 'E'  " & Chr(10) & "" & _
                                             "                                          AND ISNULL(U_IsCancel,'N') <> 'Y'  " & Chr(10) & "" & _
                                             "                                          AND DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.STRING), "'", "''") & "'   " & Chr(10) & "" & _
                                             "                                       GROUP BY U_Rout,U_OWORNO   " & Chr(10) & "" & _
                                             "                                        )  "
                                    ' The query returns a line of this document whose order has no
                                    ' non-cancelled line with U_OPType2 E. The message takes the
                                    ' order number from that line.
                                    GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                    ' Any returned row stops the run before tickets are made. The
                                    ' Finally unfreezes the form on this exit.
                                    If GlobalObject.RecordSet.Length > 0 Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & Trim(GlobalObject.RecordSet(0)(1)) & "】对应工艺中缺少入库工序!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' Each routing within one process document (U_PerDoc) may hold
                                    ' at most one such "E" line.
                                    sQuery = " Select  TOP 1 '2',U_PerDoc   " & Chr(10) & "" & _
                                             " FROM [@SJ_MMSWOPAT]  " & Chr(10) & "" & _
                                             " Where ISNULL(U_OPType2,'') = 'E'   " & Chr(10) & "" & _
                                             "   AND ISNULL(U_IsCancel,'N') <> 'Y'  " & Chr(10) & "" & _
                                             "   AND DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.STRING), "'", "''") & "' " & Chr(10) & "" & _
                                             " GROUP BY U_Rout, U_PerDoc " & Chr(10) & "" & _
                                             " HAVING COUNT(*) > 1  "

                                    ' The query groups the active E lines by routing and process
                                    ' document and reports the first group with more than one
                                    ' line.
                                    GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                    If GlobalObject.RecordSet.Length > 0 Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("流程单号【" & Trim(GlobalObject.RecordSet(0)(1)) & "】对应工艺中入库工序的数量超出（只能有唯一入库工序）!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' Flushed so unsaved choices in the grid are counted.
                                    oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                                    ' The flush brings unsaved grid changes, such as new ticks in
                                    ' the choice column, into the data source the loops read.
                                    oMatrix.FlushToDataSource()
                                    ' Only lines that are chosen and have no ticket yet are
                                    ' checked. In-house lines (U_Subcont "N") need a unit time.
                                    ' Subcontracted lines ("Y") need either a unit time or a
                                    ' preparation time.
                                    For i = 0 To oDBDataSource1.Size - 1
                                        ' A NULL choice counts as N, so only lines explicitly
                                        ' chosen are checked.
                                        If Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_Choose", i)), "N", oDBDataSource1.GetValue("U_Choose", i))) = "Y" Then
                                            If Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_IsApp", i)), "N", oDBDataSource1.GetValue("U_IsApp", i))) <> "Y" Then
                                                ' Each chosen open line needs an order number, a
                                                ' routing, an operation order and an operation code.
                                                ' The first gap stops the run with a message naming
                                                ' the line or its order.
                                                If Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_OWORNO", i)), "", oDBDataSource1.GetValue("U_OWORNO", i))) = "" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("生产订单信息-明细行【" & Trim(oDBDataSource1.GetValue("LineId", i)) & "】生产订单号缺失,请检查数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oForm.Freeze(False)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                ElseIf Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_Rout", i)), "", oDBDataSource1.GetValue("U_Rout", i))) = "" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & Trim(oDBDataSource1.GetValue("U_OWORNO", i)) & "】工艺代码缺失，请完善数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oForm.Freeze(False)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                ElseIf Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_OPOrder", i)), "", Trim(oDBDataSource1.GetValue("U_OPOrder", i)))) = "" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & Trim(oDBDataSource1.GetValue("U_OWORNO", i)) & "】工序序号缺失，请完善数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oForm.Freeze(False)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                ElseIf Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_OPCode", i)), "", oDBDataSource1.GetValue("U_OPCode", i))) = "" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & Trim(oDBDataSource1.GetValue("U_OWORNO", i)) & "】工序代码缺失，请完善数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oForm.Freeze(False)
                                                    BubbleEvent = False
                                                    Exit Sub

                                                ElseIf IIf(IsDBNull(oDBDataSource1.GetValue("U_UnitTime", i)), 0, oDBDataSource1.GetValue("U_UnitTime", i)) = 0 AndAlso Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_Subcont", i)), "N", oDBDataSource1.GetValue("U_Subcont", i))) = "N" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & Trim(oDBDataSource1.GetValue("U_OWORNO", i)) & "】单件工时不能为0，请完善数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oForm.Freeze(False)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                ElseIf IIf(IsDBNull(oDBDataSource1.GetValue("U_UnitTime", i)), 0, oDBDataSource1.GetValue("U_UnitTime", i)) = 0 AndAlso IIf(IsDBNull(oDBDataSource1.GetValue("U_PTime", i)), 0, oDBDataSource1.GetValue("U_PTime", i)) = 0 AndAlso Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_Subcont", i)), "N", oDBDataSource1.GetValue("U_Subcont", i))) = "Y" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("生产订单【" & Trim(oDBDataSource1.GetValue("U_OWORNO", i)) & "】单件工时和准备时间不能同时为0，请完善数据后进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oForm.Freeze(False)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            End If
                                        End If
                                    Next

                                    ' bFlag turns True once a ticket is created, so it records
                                    ' whether anything was done.
                                    bFlag = False
                                    GlobalObject.SboApplication.SetStatusBarMessage("开始创建!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' Tickets are created one line at a time in grid order.
                                    For i = 0 To oDBDataSource1.Size - 1
                                        ' Tickets go only to chosen lines that lack one, the same
                                        ' lines the checks above passed.
                                        If Trim(oDBDataSource1.GetValue("U_Choose", i)) = "Y" Then
                                            If Trim(oDBDataSource1.GetValue("U_IsApp", i)) <> "Y" Then
                                                ' The row number in the message is 1-based, like the
                                                ' grid.
                                                GlobalObject.SboApplication.SetStatusBarMessage("页面锁定 系统正在创建第[" & (i + 1).ToString & "]行施工单，请稍等...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                ' bFlag is set before the insert runs, so even a run
                                                ' whose first insert throws counts as having started
                                                ' work.
                                                bFlag = True
                                                ' The new ticket number is the current highest
                                                ' DocEntry plus 1. An empty table gives 2, because
                                                ' of ISNULL(MAX, 1) + 1. With a highest entry of 57
                                                ' the ticket becomes 58, and that number is used as
                                                ' both DocEntry and DocNum.
                                                sQuery = " select isnull(max(DocEntry),1) + 1 from  [@SJ_MMSDSPH] "
                                                ' The number read here is used for DocEntry, DocNum,
                                                ' the numbering update and the line's DEPTNO.
                                                GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                                ' Assigning the trimmed text to an Integer converts
                                                ' it. The MAX query has no GROUP BY, so it always
                                                ' returns exactly one row.
                                                Dim iNewEntry As Integer = Trim(GlobalObject.RecordSet(0)(0))
                                                ' The ticket header columns are written directly.
                                                ' Status is "O", not cancelled, and DataSource is
                                                ' "I". Create and update times are HHmm, so 14:05
                                                ' becomes "1405", and dates are yyyyMMdd (style
                                                ' 112). U_SQty and U_WIPQty both take the line
                                                ' quantity. U_DocType is "A" when the header has
                                                ' none.
                                                sQuery = "declare @DocEntry as int  " & Chr(10) & "" & _
                                                         "select @DocEntry = isnull(max(DocEntry),1) + 1 from  [@SJ_MMSDSPH] " & Chr(10) & "" & _
                                                         "INSERT INTO [@SJ_MMSDSPH] " & Chr(10) & "" & _
                                                         "           ([DocEntry],[DocNum],[Period],[Instance],[Series],[Handwrtten] " & Chr(10) & "" & _
                                                         "           ,[Canceled],[Object],[LogInst],[UserSign],[Transfered],[Status] " & Chr(10) & "" & _
                                                         "           ,[CreateDate],[CreateTime],[UpdateDate],[UpdateTime],[DataSource] " & Chr(10) & "" & _
                                                         "           ,[U_WODoc],[U_ORNO],[U_DTL010],[U_SQty],[U_WIPQty],[U_RTCode],[U_OPCode],[U_OPDesc],[U_TestCont] " & Chr(10) & "" & _
                                                         "           ,[U_DeptCode],[U_Shift],[U_TeamName],[U_WCenter],[U_DocType],[U_CardCodeC],[U_CardCode],[U_CardName],[U_ItemArea],[U_DODCode],[U_PerDoc]  " & Chr(10) & "" & _
                                                         "           ,[U_User],[U_Date],[U_OPType],[U_OPType2],[U_ItemCode],[U_NOPCode] " & Chr(10) & "" & _
                                                         "           ,[U_OPOrder],[U_CheckDoc],[U_OPName],[U_RTName],[U_ItemName],[U_Remark],[U_WcRes]" & Chr(10) & "" & _
                                                         "           ,[U_FrDate],[U_FrTime],[U_ToDate],[U_ToTime],[U_BOMCode],[U_RepaDoc],[U_FAIHDoc]" & Chr(10) & "" & _
                                                         "           ,[U_FAIHLine],[U_DocStatus],[U_SalesDoc],[U_SalesLine]" & Chr(10) & "" & _
                                                         "           ,[U_PTime],[U_BaseQty],[U_AccMode],[U_AccRate],[U_BaseTime],[U_TType],[U_HowMany],[U_Subcont],[U_IsCheck],[U_IsFC],[U_ISXJ],[U_OWORHL])" & Chr(10) & "" & _
                                                         " values('" & iNewEntry & "','" & iNewEntry & "',MONTH(GETDATE()),0,0,'N','N','SJ_MMSDSPH',NULL,'1', 'N','O',convert(nvarchar(10),getdate() ,112),    " & Chr(10) & "" & _
                                                         " replace(convert(varchar(5),getdate() ,108),':','' ),                                                                          " & Chr(10) & "" & _
                                                         " convert(nvarchar(10),getdate() ,112),replace(convert(varchar(5),getdate() ,108),':','' ),'I'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_OWORNO", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_PO", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_DTL010", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " " & Trim(CType(oDBDataSource1.GetValue("U_QTY", i), Double)) & "," & Trim(CType(oDBDataSource1.GetValue("U_QTY", i), Double)) & "," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_Rout", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_OPCode", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_OPDesc", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_TestCont", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" + Replace(Trim(oDBDataSource1.GetValue("U_DEPT", i)), "'", "''") + "','" + Replace(Trim(oDBDataSource1.GetValue("U_Shift", i)), "'", "''") + "','" + Replace(Trim(oDBDataSource1.GetValue("U_TeamName", i)), "'", "''") + "',N'" + Replace(Trim(oDBDataSource1.GetValue("U_WOCE", i)), "'", "''") + "'," & Chr(10) & "" & _
                                                         " N'" & IIf(Trim(oDBDataSourceLine.GetValue("U_DocType", 0)) = "", "A", Replace(Trim(oDBDataSourceLine.GetValue("U_DocType", 0)), "'", "''")) & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_CardCodeC", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_CardCode", i)), "'", "''") & "','" & Replace(Trim(oDBDataSource1.GetValue("U_CardName", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         "  " & CType(oDBDataSource1.GetValue("U_ItemArea", i), Double) & ",N'" & Replace(Trim(oDBDataSource1.GetValue("U_DODCode", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_PerDoc", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(GlobalObject.sSysUserName, "'", "''") & "',convert(nvarchar(10),getdate() ,112)," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_OPType", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_OPType2", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_ItemCode", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_NOPCode", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_OPOrder", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_CheckDoc", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_OPName", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_RTName", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_ItemName", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_SubRemark", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_WcRes", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         "  " & IIf(Trim(oDBDataSource1.GetValue("U_SDate", i)) = "", "NULL", "'" & Replace(Trim(oDBDataSource1.GetValue("U_SDate", i)), "'", "''") & "'") & "," & Chr(10) & "" & _
                                                         "  " & IIf(Trim(oDBDataSource1.GetValue("U_STime", i) = ""), "NULL", "'" & Replace(Trim(oDBDataSource1.GetValue("U_STime", i)), "'", "''") & "'") & "," & Chr(10) & "" & _
                                                         "  " & IIf(Trim(oDBDataSource1.GetValue("U_EDate", i)) = "", "NULL", "'" & Replace(Trim(oDBDataSource1.GetValue("U_EDate", i)), "'", "''") & "'") & "," & Chr(10) & "" & _
                                                         "  " & IIf(Trim(oDBDataSource1.GetValue("U_ETime", i) = ""), "NULL", "'" & Replace(Trim(oDBDataSource1.GetValue("U_ETime", i)), "'", "''") & "'") & "," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_BOM", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_DSPHDoc", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_FAIHDoc", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_FAIHLine", i)), "'", "''") & "',N'A'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_SalesDoc", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_SalesLine", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         "  " & CType(oDBDataSource1.GetValue("U_PTime", i), Double) & "," & CType(oDBDataSource1.GetValue("U_BaseQty", i), Double) & "," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_AccMode", i)), "'", "''") & "'," & CType(oDBDataSource1.GetValue("U_AccRate", i), Double) & "," & Chr(10) & "" & _
                                                         "  " & CType(oDBDataSource1.GetValue("U_UnitTime", i), Double) & ",N'" & Replace(Trim(oDBDataSource1.GetValue("U_TType", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         "  " & CInt(IIf(oDBDataSource1.GetValue("U_HowMany", i) = "", 0, oDBDataSource1.GetValue("U_HowMany", i))) & "," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_Subcont", i)), "'", "''") & "',N'" & Replace(Trim(oDBDataSource1.GetValue("U_IsCheck", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_IsFC", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_IsFC", i)), "'", "''") & "'," & Chr(10) & "" & _
                                                         " N'" & Replace(Trim(oDBDataSource1.GetValue("U_OWORHL", i)), "'", "''") & "')"
                                                ' The numbering rows for object code SJ_DSPH are
                                                ' moved to the number after this ticket, so
                                                ' numbering continues past it.
                                                sQuery = sQuery & " update nnm1 set nextnumber =  " & iNewEntry & " + 1 where objectcode = 'SJ_DSPH'  update onnm set autokey = " & iNewEntry & " + 1 where objectcode = 'SJ_DSPH'"
                                                ' The saved line is matched by DocEntry, taken from
                                                ' the on-screen DocNum, together with its LineId.
                                                Dim sQuery2 As String = " UpDate [@SJ_MMSWOPAT] Set U_IsApp = 'Y' Where DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "' And LineId = '" & Replace(Trim(oDBDataSource1.GetValue("LineId", i)), "'", "''") & "' "
                                                ' The insert, the numbering update and the U_IsApp
                                                ' flag go to the server in one batch. A later
                                                ' failure therefore leaves the tickets already
                                                ' created in place, with their lines already marked.
                                                GlobalObject.RecordSet = PublicFun.RecordSet(sQuery & sQuery2, GlobalObject.Connection, "")
                                                ' DEPTNO keeps the ticket number on the line. Cancel
                                                ' later finds the tickets to close through this
                                                ' U_DEPTNO value. The row is then made read-only.
                                                oMatrix.SetCellWithoutValidation(i + 1, "DEPTNO", iNewEntry)
                                                ' Grid row i + 1 is data source row i, because Mat2
                                                ' was flushed before this loop and has not been
                                                ' reloaded since.
                                                oMatrix.SetCellWithoutValidation(i + 1, "IsApp", "Y")
                                                oMatrix.CommonSetting.SetRowEditable(i + 1, False)
                                            End If
                                        End If

                                    Next
                                    ' Reached when nothing was chosen, or when every chosen line
                                    ' already had a ticket.
                                    If bFlag = False Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("请选择需要创建的订单!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    Else
                                        ' Flushing and reloading picks up the DEPTNO and IsApp
                                        ' values and the locked rows set above.
                                        oMatrix.FlushToDataSource()
                                        oMatrix.LoadFromDataSource()
                                        ' The header data source is taken here for the status
                                        ' change after the first save.
                                        oDBDataSourceLine2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                                        ' Update mode lets the click on item 1 save the document,
                                        ' including the DEPTNO and IsApp values set above.
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                        ' The programmatic click raises item 1's events as a user
                                        ' click would, so the update-mode checks and the U_Status
                                        ' calculation run before this save.
                                        oForm.Items.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        ' Once no line of the document is left without a ticket,
                                        ' the form is locked, the header is marked "Y", and the
                                        ' document is saved again. Cancelled lines count toward
                                        ' this total as well.
                                        sQuery = "SELECT count(LineId)  FROM [@SJ_MMSWOPAT] T0  WHERE Isnull(T0.U_IsApp,'') <> 'Y' And DocEntry = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'"
                                        GlobalObject.RecordSet = PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                        ' A count of 0 means every line of the saved document now
                                        ' has U_IsApp Y.
                                        If GlobalObject.RecordSet(0)(0) = 0 Then
                                            SetItemStatus(False, oForm)
                                            ' The status is set in the header data source and
                                            ' saved by the second click.
                                            oDBDataSourceLine2.SetValue("U_Status", 0, "Y")
                                        End If
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                        ' The second save stores the Y status and the locked form
                                        ' state.
                                        oForm.Items.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        GlobalObject.SboApplication.SetStatusBarMessage("创建完毕!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If
                                Catch ex As Exception
                                    ' An error here is shown with its full text for a medium time.
                                    ' No ticket created before it is undone.
                                    GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If
                        End If
                    ElseIf pVal.ItemUID = "Mat2" Then
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        ' Clicks on the title row (row 0) or below the last row are ignored.
                        If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                            ' Item_Click_MatrixRow receives the grid, the form and the 1-based
                            ' row.
                            PublicFun.Item_Click_MatrixRow("Mat2", oForm, pVal.Row)
                        End If
                    ElseIf pVal.ItemUID = "Cancel" Then
                        ' Cancel closes the whole schedule. The header status becomes "C", and
                        ' every ticket recorded in the lines' U_DEPTNO gets U_DocStatus "B".
                        ' U_SCHDoc is cleared on the production orders of the lines. This cannot
                        ' be undone, hence the confirmation.
                        If pVal.BeforeAction = False Then
                            oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                            If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Dim bRes As Long
                                ' Two buttons: 1 continues, and anything else stops the event.
                                bRes = GlobalObject.SboApplication.MessageBox("当前的操作【取消排程】将会关闭已经创建工单和当前排程计划单，过程不可逆,是否继续?", 2, "继续", "取消", "")
                                ' Only the first button continues. The second button, or closing
                                ' the box, stops here.
                                If bRes = 1 Then
                                    ' sDocNum is the document number on screen, and every
                                    ' statement below finds the document by DocNum.
                                    Dim sQuery As String = "", sDocNum As String = Trim(oForm.Items.Item("DocNum").Specific.string), sDocEntr As String = ""
                                    ' The three updates run in one batch. The header is updated
                                    ' first, then the tickets and production orders found through
                                    ' this document's lines.
                                    sQuery = " UPDATE [@SJ_MMSWOPAH] SET U_Status = 'C' WHERE DocNum = '" & Replace(sDocNum, "'", "''") & "' " & Chr(10) & "" & _
                                             " UPDATE [@SJ_MMSDSPH] SET U_DocStatus = 'B' WHERE DocNum in " & Chr(10) & "" & _
                                             " (SELECT DISTINCT U_DEPTNO FROM [@SJ_MMSWOPAT] WHERE DocEntry = (Select DocEntry FROM [@SJ_MMSWOPAH] WHERE DocNum = '" & Replace(sDocNum, "'", "''") & "' AND ISNULL(U_DEPTNO,'')<>'')) " & Chr(10) & "" & _
                                             " UPDATE OWOR SET U_SCHDoc = '' WHERE DocNum in " & Chr(10) & "" & _
                                             " (SELECT DISTINCT U_OWORNO FROM [@SJ_MMSWOPAT] WHERE DocEntry = (Select DocEntry FROM [@SJ_MMSWOPAH] WHERE DocNum = '" & Replace(sDocNum, "'", "''") & "' AND ISNULL(U_OWORNO,'')<>'')) "
                                    If sQuery <> "" Then
                                        Try
                                            oForm.Freeze(True)
                                            ' The batch runs directly against the database. The
                                            ' form still shows the old values until the document
                                            ' is reloaded below.
                                            PublicFun.RecordSet(sQuery, GlobalObject.Connection, "")
                                            ' The document is reopened through find mode, with its
                                            ' DocNum typed in and item 1 pressed, so the form
                                            ' shows the changed status.
                                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                            ' The number is typed into DocNum in find mode, and
                                            ' pressing item 1 then loads that document.
                                            oForm.Items.Item("DocNum").Specific.String = sDocNum
                                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        Catch ex As Exception

                                        Finally
                                            oForm.Freeze(False)
                                        End Try
                                    End If
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                    ' Runs in the before pass of every item click. An error from SetMenuStatus is
                    ' ignored, so it cannot stop the click.
                    If pVal.BeforeAction = True Then
                        Try
                            ' SetMenuStatus is called with False in the before pass of every item
                            ' click.
                            SetMenuStatus(False)
                        Catch ex As Exception
                        End Try
                    End If


                ' Validate fires when a changed cell is left. Only the after pass of a changed QTY
                ' or UnitTime cell acts.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Mat2 is fetched for every validate event, even when another item raised it.
                    oMatrix = oForm.Items.Item("Mat2").Specific
                    If pVal.ItemUID = "Mat2" Then
                        ' A change to either factor recalculates EffWTime for that row.
                        If pVal.ColUID = "QTY" Or pVal.ColUID = "UnitTime" Then
                            If pVal.ItemChanged = True Then
                                If pVal.BeforeAction = False Then
                                    ' Effective work time is unit time times quantity, e.g. 0.5 ×
                                    ' 200 = 100.
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "EffWTime", CType(oMatrix.Columns.Item("UnitTime").Cells.Item(pVal.Row).Specific.string, Double) * CType(oMatrix.Columns.Item("QTY").Cells.Item(pVal.Row).Specific.string, Double))
                                End If
                            End If
                        End If
                    End If
                ' Combo select fires when a value is picked in a combo cell. Only the after pass
                ' of a changed OPType cell acts.
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    oMatrix = oForm.Items.Item("Mat2").Specific
                    If pVal.ItemUID = "Mat2" Then
                        If pVal.ColUID = "OPType" Then
                            If pVal.ItemChanged = True Then
                                If pVal.BeforeAction = False Then
                                    ' Any operation type other than A or B clears the supplier on
                                    ' the line.
                                    If Trim(oMatrix.Columns.Item("OPType").Cells.Item(pVal.Row).Specific.selected.value) <> "A" Then
                                        ' Because the two tests are nested, a type of A or B keeps
                                        ' the supplier.
                                        If Trim(oMatrix.Columns.Item("OPType").Cells.Item(pVal.Row).Specific.selected.value) <> "B" Then
                                            ' The cells are cleared without raising a validate
                                            ' event.
                                            oMatrix.SetCellWithoutValidation(pVal.Row, "CardCode", "")
                                            oMatrix.SetCellWithoutValidation(pVal.Row, "CardName", "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' A link arrow pressed in a grid cell opens the linked object's form.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

                    ' Opens the linked object's form for the clicked cell. FormCount is raised
                    ' after each opened form, so the next form gets a new number.
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                        ' Only the after pass opens the form, once the press has been processed.
                        If Not pVal.BeforeAction Then
                            oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                            Try
                                ' LinkForm_Create receives the column's linked object type and the
                                ' cell text as the key of the object to open.
                                SysInit.LinkForm_Create.LinkForm_Create(oMatrix.Columns.Item(pVal.ColUID).ExtendedObject.LinkedObjectType, oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, GlobalObject.FormCount, GlobalObject.SboApplication, GlobalObject.Connection)
                                GlobalObject.FormCount = GlobalObject.FormCount + 1
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If
                ' Form load is handled in the before pass, where two entries are added under menu
                ' 1280.
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = True Then
                        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                        ' InsertRow and CancelRow are added under menu 1280 only when missing, so
                        ' reopening the form does not duplicate them. Both start disabled.
                        Dim oMenuItem As SAPbouiCOM.MenuItem = GlobalObject.SboApplication.Menus.Item("1280") ' 数据
                        ' The entries are added to the submenus of menu 1280.
                        Dim oMenus As SAPbouiCOM.Menus = oMenuItem.SubMenus
                        ' The Exists test stops a second entry from being added when the menu
                        ' already has one.
                        If Not oMenus.Exists("InsertRow") Then
                            '创建菜单项目
                            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                            oCreationPackage = GlobalObject.SboApplication.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                            oCreationPackage.UniqueID = "InsertRow"
                            oCreationPackage.String = "插入行"
                            oCreationPackage.Enabled = False
                            ' AddEx adds the entry described by the creation parameters.
                            oMenus.AddEx(oCreationPackage)
                        End If
                        If Not oMenus.Exists("CancelRow") Then
                            '创建菜单项目
                            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                            oCreationPackage = GlobalObject.SboApplication.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                            oCreationPackage.UniqueID = "CancelRow"
                            oCreationPackage.String = "关闭行"
                            oCreationPackage.Enabled = False
                            oMenus.AddEx(oCreationPackage)
                        End If
                    End If
                ' The two menu entries are removed when this form closes.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    Dim oMenuItem As SAPbouiCOM.MenuItem = GlobalObject.SboApplication.Menus.Item("1280") ' 数据
                    Dim oMenus As SAPbouiCOM.Menus = oMenuItem.SubMenus
                    ' The two entries are removed in the before pass of the close.
                    If pVal.BeforeAction = True Then
                        If oMenus.Exists("InsertRow") Then
                            oMenus.RemoveEx("InsertRow")
                        End If
                        If oMenus.Exists("CancelRow") Then
                            oMenus.RemoveEx("CancelRow")
                        End If
                    End If
                ' Double-click handling applies only to the OPName column of Mat2, in the after
                ' pass.
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    '双击 标准工时便捷录入 
                    If pVal.ItemUID = "Mat2" Then
                        If pVal.ColUID = "OPName" Then
                            If pVal.BeforeAction = False Then
                                ' A double-click on the operation name opens the standard-time
                                ' entry form for that line only when MMS_INIT.NormTimeEditable is
                                ' set. The new form is registered as a child of this one.
                                If MMS_INIT.NormTimeEditable Then
                                    oMatrix = oForm.Items.Item("Mat2").Specific
                                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                                    If GlobalObject.SboApplication.Menus.Item("4870").Checked Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Only real rows count; the title row is row 0.
                                    If oMatrix.VisualRowCount > 0 And pVal.Row > 0 Then
                                        ' Flushed first, so the values copied below include
                                        ' unsaved edits. Data source rows are 0-based, hence
                                        ' pVal.Row − 1.
                                        oMatrix.FlushToDataSource()
                                        ' The new form is built from the embedded resource
                                        ' MMS.标准工时便捷录入_排程.xml and numbered with
                                        ' GlobalObject.FormCount.
                                        Dim oForm2 As SAPbouiCOM.Form = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.标准工时便捷录入_排程.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                                        ' Registering the pair blocks this form's events through
                                        ' the check at the top until the entry is removed.
                                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm2.UniqueID)
                                        GlobalObject.Module_FormModuleHas.Add(oForm2.UniqueID, pVal.FormUID)
                                        Dim sQuery As String = "", liner As DataRow()
                                        Dim McType As String = ""
                                        Try
                                            ' The child form is frozen while its fields are
                                            ' filled, and the Finally unfreezes it.
                                            oForm2.Freeze(True)
                                            ' Values come from data source row pVal.Row − 1, which
                                            ' the flush has just refreshed.
                                            oForm2.DataSources.UserDataSources.Item("TeamCode").Value = oDBDataSource.GetValue("U_Shift", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("TeamName").Value = oDBDataSource.GetValue("U_TeamName", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("ProCode").Value = oDBDataSource.GetValue("U_OPCode", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("ProName").Value = oDBDataSource.GetValue("U_OPName", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("OPOrder").Value = oDBDataSource.GetValue("U_OPOrder", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("ProDesc").Value = oDBDataSource.GetValue("U_OPDesc", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("NormTime").Value = oDBDataSource.GetValue("U_UnitTime", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("PlanTime").Value = oDBDataSource.GetValue("U_PTime", pVal.Row - 1)
                                            ' RowNum carries the 1-based grid row.
                                            oForm2.DataSources.UserDataSources.Item("RowNum").Value = pVal.Row
                                            oForm2.DataSources.UserDataSources.Item("McCode").Value = oDBDataSource.GetValue("U_WCRes", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("McName").Value = oDBDataSource.GetValue("U_WCResName", pVal.Row - 1)
                                            oForm2.DataSources.UserDataSources.Item("Remark").Value = oDBDataSource.GetValue("U_SubRemark", pVal.Row - 1)
                                            ' Workpiece area is read from the item master field
                                            ' U_Acreage. With no item row, the field keeps its
                                            ' default.
                                            sQuery = "SELECT ISNULL(U_Acreage,0) From OITM WHERE ItemCode = '" & Replace(Trim(oDBDataSource.GetValue("U_ItemCode", pVal.Row - 1)), "'", "''") & "'"
                                            liner = PublicFun.Get_DataRow(sQuery, GlobalObject.Connection, "")
                                            If liner.Length > 0 Then
                                                ' The area is read by position from the single
                                                ' column the query returns.
                                                oForm2.DataSources.UserDataSources.Item("ItemArea").Value = liner(0)(0)
                                            End If
                                            ' IsFocus starts at N each time the child form opens.
                                            oForm2.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                                            ' Errors in this lookup are ignored, so the values
                                            ' copied from the line remain.
                                            Try
                                                ' When the resource or the process parameter is
                                                ' blank, team and process parameter are taken from
                                                ' the operation master @SJ_MMSOPRE. The team is also
                                                ' written back to the schedule line's data source.
                                                If Trim(oForm2.DataSources.UserDataSources.Item("McCode").Value) = "" OrElse Trim(oForm2.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                                    ' OPTeam is not filled above, so it holds whatever
                                                    ' the new form starts with. The Chinese aliases here
                                                    ' are the keys read back below.
                                                    sQuery = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & Chr(10) & "" & _
                                                             " From [@SJ_MMSOPRE] T0  " & Chr(10) & "" & _
                                                             " WHERE Code = '" & Replace(Trim(oForm2.DataSources.UserDataSources.Item("ProCode").Value), "'", "''") & "' "
                                                    liner = PublicFun.Get_DataRow(sQuery, GlobalObject.Connection, "")
                                                    If liner.Length > 0 Then
                                                        oForm2.DataSources.UserDataSources.Item("TeamCode").Value = liner(0)("班组代码")
                                                        oForm2.DataSources.UserDataSources.Item("TeamName").Value = liner(0)("班组名称")
                                                        oForm2.DataSources.UserDataSources.Item("OPTeam").Value = liner(0)("工艺参数")
                                                        ' The team is written to the data source row only.
                                                        ' Mat2 is not reloaded here.
                                                        oDBDataSource.SetValue("U_Shift", pVal.Row - 1, liner(0)("班组代码"))
                                                        oDBDataSource.SetValue("U_TeamName", pVal.Row - 1, liner(0)("班组名称"))
                                                    End If
                                                End If
                                            Catch ex As Exception

                                            End Try

                                            ' IsOpen is "Y" only when team, operation code and
                                            ' process parameter are all present. Otherwise it is
                                            ' "N", and the message lists what is missing.
                                            If Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oForm2.DataSources.UserDataSources.Item("ProCode").Value) <> "" And Trim(oForm2.DataSources.UserDataSources.Item("OPTeam").Value) <> "" Then
                                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                ' SetItemStatus on the child form is given the team
                                                ' code and True when all required values are
                                                ' present.
                                                SetItemStatus(oForm2, Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value), True)
                                                oForm2.DataSources.UserDataSources.Item("IsOpen").Value = "Y"
                                            Else
                                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                ' With data missing, the child form stays open and
                                                ' registered, with IsOpen N and SetItemStatus given
                                                ' False.
                                                SetItemStatus(oForm2, Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value), False)
                                                oForm2.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                                                GlobalObject.SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码、工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        Catch ex As Exception

                                        Finally
                                            oForm2.Freeze(False)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' Item pressed arrives after a button has been pressed. Only the after pass of a
                ' successful add acts here.
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED ',点击
                    Dim oMatrix1 As SAPbouiCOM.Matrix
                    Dim oMatrix2 As SAPbouiCOM.Matrix
                    Dim oDBDataSource2 As SAPbouiCOM.DBDataSource
                    Dim sFlag As Boolean: sFlag = False
                    oMatrix1 = oForm.Items.Item("Mat1").Specific
                    oMatrix2 = oForm.Items.Item("Mat2").Specific
                    ' Runs only in the after pass of a successful add. It marks every production
                    ' order listed in Mat1 with U_SCHDoc = 'Y', except on documents of type B.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE And pVal.ActionSuccess = True Then  '创建计划单
                        Dim sQuery As String = ""
                        Try
                            oForm.Freeze(True)
                            oDBDataSourceLine = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAL")
                            ' The flush makes the order lines in the data source match Mat1 before
                            ' the statements are built.
                            oMatrix1.FlushToDataSource()
                            sQuery = ""
                            ' One UPDATE statement is built per order line, and all of them run
                            ' together in a single EXEC.
                            For i As Integer = 0 To oDBDataSourceLine.Size - 1
                                ' These statements are built as text for EXEC, so each quote in an
                                ' order number is doubled twice. The first doubling is for the
                                ' N'...' literal that fills @sStr, the second for the statement
                                ' EXEC then runs. An order number O'1 is written here as O''''1,
                                ' stored in @sStr as O''1, and compared as O'1. The
                                ' ['+@TableName+'] pieces splice the chosen table name into the
                                ' text.
                                sQuery = sQuery & "update  ['+@TableName+']  set U_SCHDoc = ''Y'' where DocNum = ''" & Replace(Trim(oDBDataSourceLine.GetValue("U_OWORNO", i)), "'", "''''") & "''" & Chr(10)
                            Next
                            ' The target table is @SJ_MMSOWOR when U_ConUserAd is "Y" on entry 1
                            ' of @SJ_MMSNSET. Otherwise it is OWOR.
                            sUpdateStr = " DECLARE @U_ AS Nvarchar(10)  " & Chr(10) & "" & _
                                         " DECLARE @TableName AS Nvarchar(20) " & Chr(10) & "" & _
                                         " DECLARE @sStr AS Nvarchar(4000) " & Chr(10) & "" & _
                                         " SELECT @TableName = CASE ISNULL(U_ConUserAd,'N') WHEN 'Y' THEN '@SJ_MMSOWOR' WHEN 'N' THEN 'OWOR'  ELSE 'OWOR' END from [@SJ_MMSNSET] Where DocEntry = 1 " & Chr(10) & "" & _
                                         " SET @sStr = N'" & sQuery & "'" & Chr(10) & "" & _
                                         " EXEC(@sStr) "
                            ' The production orders are updated only when DocType is not B.
                            If Trim(oForm.Items.Item("DocType").Specific.selected.value) <> "B" Then
                                PublicFun.RecordSet(sUpdateStr, GlobalObject.Connection, "")
                            End If

                        Catch ex As Exception
                        Finally
                            ' The form is unfrozen before Set_FormData runs.
                            oForm.Freeze(False)
                            ' Set_FormData runs after unfreezing, whether or not the update
                            ' succeeded.
                            Set_FormData(oForm)
                        End Try
                    End If
            End Select

        Catch ex As Exception


            ' Any exception not caught inside a branch shows its full text in the status bar.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Sub
End Class
End Namespace
