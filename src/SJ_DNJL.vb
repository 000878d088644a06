' Handles the events of an SAP Business One UI form that is bound to the @SJ_DNJL header table and
' to its line matrix Mat1, which is backed by @SJ_DNJL1. When a quantity is validated, the code
' keeps the good, second good and L quantities adding up to SQty and recomputes the pass rate.
' Choosing a value in the FResult combo stamps the check time and date. Linked forms are tracked
' in two GlobalObject dictionaries, one mapping parent to child and the other child to parent.
' While a parent has a child open, the parent's events are blocked; when a child closes, the
' parent reloads its document and reselects the matrix row that was kept for that child.
' MenuEvent_FormCreate builds the form, applies the user's rights and fills in defaults through
' Set_FormData.
Namespace MMS
Public Class SJ_DNJL
    Inherits BaseForm

    Public Shared sProCode As String
    ''' <summary>
    ''' Row number read from the PvalRow item on the last save in Update or Add mode. Because the
    ''' field is Shared, it holds the value from whichever form saved most recently.
    ''' </summary>
    Public Shared sPvalRow As String
    ''' <summary>
    ''' Keeps the PvalRow value for each form, keyed by its UniqueID. This lets several open forms
    ''' each keep their own row for the close handler, which the single shared field cannot do.
    ''' </summary>
    Private Shared PvalRows As New System.Collections.Generic.Dictionary(Of String, String)

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        ' Resolves the form object from FormUID. Every branch below reads and writes items through
        ' this object, unless a branch reassigns it to a newly created form.
        oform = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent form UID to the UID of the child it opened. While that
        ' entry exists, the parent's events are cancelled and the child is brought to the front.
        ' The method does not exit here, so the Select Case below still runs for the event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.BeforeAction = False Then
                        ' Editing either good quantity recomputes the L quantity as the remainder.
                        ' For example, SQty 100, GoodQty 80 and GoodQty2 15 give LQty 100 − 95 =
                        ' 5, and PassRate 80 / 100 × 100 = 80. The values are written to the data
                        ' source, so the items bound to them are refreshed as well.
                        If pVal.ItemUID = "GoodQty" Or pVal.ItemUID = "GoodQty2" Then
                            If pVal.ItemChanged = True Then
                                With oform.DataSources.DBDataSources.Item("@SJ_DNJL")
                                    ' Each operand is parsed from the item's displayed text with
                                    ' CDbl, so the values are read from the screen at the moment
                                    ' of validation.
                                    .SetValue("U_LQty", 0, CDbl(oform.Items.Item("SQty").Specific.string) - (CDbl(oform.Items.Item("GoodQty").Specific.string) + CDbl(oform.Items.Item("GoodQty2").Specific.string)))
                                    .SetValue("U_PassRate", 0, CDbl(oform.Items.Item("GoodQty").Specific.string) / CDbl(oform.Items.Item("SQty").Specific.string) * 100)
                                End With
                            End If
                        ElseIf pVal.ItemUID = "LQty" Then
                            If pVal.ItemChanged = True Then
                                With oform.DataSources.DBDataSources.Item("@SJ_DNJL")
                                    .SetValue("U_GoodQty", 0, CDbl(oform.Items.Item("SQty").Specific.string) - (CDbl(oform.Items.Item("GoodQty2").Specific.string) + CDbl(oform.Items.Item("LQty").Specific.string)))
                                    ' PassRate is computed from the GoodQty item's text as it
                                    ' reads after the SetValue just above. The rate therefore uses
                                    ' only GoodQty and never GoodQty2.
                                    .SetValue("U_PassRate", 0, CDbl(oform.Items.Item("GoodQty").Specific.string) / CDbl(oform.Items.Item("SQty").Specific.string) * 100)
                                End With
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Dim oDBS_Head As SAPbouiCOM.DBDataSource
                    Dim h As String = ""
                    Dim m As String = ""

                    ' Builds a four-character HHmm time with zero padding. For example, 9:05 gives
                    ' h "09" and m "05", which are stored as "0905". This runs on every combo
                    ' select, before the code checks which item fired the event.
                    If Len(CStr(Now.Hour)) = 1 Then
                        h = "0" & Now.Hour
                    Else
                        h = Now.Hour
                    End If

                    If Len(CStr(Now.Minute)) = 1 Then
                        m = "0" & Now.Minute
                    Else
                        m = Now.Minute
                    End If

                    oDBS_Head = oform.DataSources.DBDataSources.Item("@SJ_DNJL")
                    ' Acts only after the FResult combo has changed, reading the new choice from
                    ' the header data source rather than from the item.
                    If pVal.BeforeAction = False And pVal.ItemUID = "FResult" Then
                        Dim oDBS As SAPbouiCOM.DBDataSource
                        Dim ptime As String
                        ' Choosing "N" only stamps the check time and date. The date comes from
                        ' Get_NowDate on the database connection, while the time comes from the
                        ' local clock.
                        If Trim(oDBS_Head.GetValue("U_FResult", 0)) = "N" Then
                            ptime = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)

                            ' Freezing the form batches the two writes into one redraw. The
                            ' Freeze(False) that follows re-enables drawing.
                            oform.Freeze(True)
                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oform, h & m, "@SJ_DNJL", "WL_XL")
                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oform, ptime, "@SJ_DNJL", "WL_XL")
                            oDBS = oform.DataSources.DBDataSources.Item("@SJ_DNJL")
                            oform.Freeze(False)
                        ElseIf Trim(oDBS_Head.GetValue("U_FResult", 0)) = "Y" Then
                            ptime = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)

                            oform.Freeze(True)
                            Try
                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oform, h & m, "@SJ_DNJL", "WL_XL")
                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oform, ptime, "@SJ_DNJL", "WL_XL")

                            With oform.DataSources.DBDataSources.Item("@SJ_DNJL")
                                .SetValue("U_GoodQty", 0, CDbl(oform.Items.Item("ChkQty").Specific.string))
                                Call PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oform, ptime, "@SJ_DNJL", "WL_XL")
                            End With
                            Finally
                            oform.Freeze(False)
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMat As SAPbouiCOM.Matrix
                    oMat = oform.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        ' Choosing a record for a DetePro cell fills five cells of the same row
                        ' from fields of that choice. Each fill has its own Try, so a field that
                        ' cannot be read leaves its cell unchanged without stopping the fills that
                        ' follow it.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "DetePro" Then
                            Try
                                oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMat.Columns.Item("DeteName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Name", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMat.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_InspeType", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMat.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_Remark", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                ' FieldType is a combo cell, so the chosen value is selected by
                                ' value rather than assigned as text.
                                oMat.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_FieldType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception
                            End Try


                            ' When the row now has a DetePro code, one new row is added to the
                            ' matrix and the matrix is flushed into @SJ_DNJL1. This leaves an
                            ' empty line ready for the next pick. The Finally block clicks the
                            ' edited cell so that focus returns to it whether or not the row was
                            ' added.
                            Try
                                If oMat.VisualRowCount > 0 Then
                                    If Trim(oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                        oMat.AddRow(1)
                                        oMat.FlushToDataSource()
                                    End If
                                End If
                            Catch ex As Exception

                            Finally
                                oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                ' CheckUser and BadRes are header fields. Each takes the Code
                                ' field of the chosen record.
                                oform.Items.Item("CheckUser").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "BadRes" Then
                            Try
                                oform.Items.Item("BadRes").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' CopyFrom works only in Add mode. Otherwise a short status-bar message is
                    ' shown and the handler returns.
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        If oform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' Opens a form from an embedded XML resource and registers it in both
                        ' directions: parent to child in Form_ModuleHas and child to parent in
                        ' Module_FormModuleHas. From then on the guard at the top of this method
                        ' blocks this form until the child closes.
                        oform = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DRATETEC.采购订单列表.xml"), GlobalObject.FormCount, "")
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                    ElseIf pVal.ItemUID = "LChkPDoc" And pVal.BeforeAction = False Then
                        Dim strSql As String
                        ' The single quotes in the ChkPDoc text are doubled by SqlText before it
                        ' is placed inside the quoted literal.
                        strSql = " select TOP 1 DocEntry from [@SJ_PURC] where DocEntry = '" & SqlText(oform.Items.Item("ChkPDoc").Specific.string) & "'"
                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(strSql, GlobalObject.Connection, "")

                        ' The linked document opens only when a DocEntry is found for it. The
                        ' first DocEntry returned is passed to FormCreate_Mgs together with
                        ' "DocNum", and the new form is made visible.
                        If GlobalObject.RecordSet.Length > 0 Then
                            oform = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DRATETEC.采购送检单.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "", "DocNum")
                            oform.Visible = True
                        End If

                    End If

                    ' The click branches above run after the action and this block runs before it,
                    ' so the same event never reaches both. As a result, the oform reassigned
                    ' above never reaches this block.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            ' The row number is kept in the shared field and per form before
                            ' saving. When this form closes as a linked child, its parent
                            ' reselects the row kept for it.
                            sPvalRow = Trim(oform.Items.Item("PvalRow").Specific.String)
                            PvalRows(oform.UniqueID) = sPvalRow

                            ' Runs before the save, on the matrix Mat1 and its table @SJ_DNJL1,
                            ' with U_DetePro as the column passed to Menu_Del_MatErrRow.
                            Call PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_DNJL1", oform, "U_DetePro", "", "", "")

                        ElseIf pVal.ItemUID = "1" And oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            If CDbl(oform.Items.Item("GoodQty").Specific.string) + CDbl(oform.Items.Item("GoodQty2").Specific.string) <= CDbl(oform.Items.Item("ChkQty").Specific.string) Then

                                Dim sql_whse As String = ""
                                Dim sql_batch As String = ""
                                Dim sql_insert As String = ""
                                sql_whse = " select t0.U_TWarehouse from [@SJ_DNJL1] t0 where t0.DocEntry='" & SqlText(oform.Items.Item("ChkPDoc").Specific.string) & "' and t0.LineId='" & SqlText(oform.Items.Item("ChkPLine").Specific.string) & "'"
                                Dim dataSQLwhse() As System.Data.DataRow
                                dataSQLwhse = PublicClass.PublicFun.Get_DataRow(sql_whse, GlobalObject.Connection, "")

                                sql_batch = " select SysNumber from OBTN t0 where t0.DistNumber='" & SqlText(oform.Items.Item("BatchNo").Specific.string) & "' and t0.ItemCode='" & SqlText(oform.Items.Item("ItemCode").Specific.string) & "'"
                                Dim dataSQLSysNum() As System.Data.DataRow
                                dataSQLSysNum = PublicClass.PublicFun.Get_DataRow(sql_batch, GlobalObject.Connection, "")

                                sql_insert = sql_insert & " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
                                            values('" & SqlText(oform.Items.Item("PurDoc").Specific.string) & "'
                                                  ,'" & SqlText(oform.Items.Item("PurLine").Specific.string) & "'
                                                  ,'" & SqlText(oform.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & dataSQLSysNum(0)(0) & "'
                                                  ,'" & SqlText(oform.Items.Item("BatchNo").Specific.string) & "'
                                                  ,'" & CDbl(oform.Items.Item("GoodQty").Specific.string) + CDbl(oform.Items.Item("GoodQty2").Specific.string) & "'
                                                  ,'SJ_SDLR','Y','" & dataSQLwhse(0)(0) & "') " & Chr(10)

                                PublicClass.PublicFun.Get_DataRow(sql_insert, GlobalObject.Connection, "")

                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Applies only when the closing form is registered as a child. The
                        ' parent's UID is looked up in Module_FormModuleHas.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Dim oModForm As SAPbouiCOM.Form
                            ' The parent must have a Mat1 matrix and a DocNum item. The DocNum
                            ' value is read before the parent is refreshed.
                            oModForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))

                            Dim oModMat As SAPbouiCOM.Matrix
                            oModMat = oModForm.Items.Item("Mat1").Specific
                            Dim Doc As String
                            Doc = Trim(oModForm.Items.Item("DocNum").Specific.String)
                            Dim sRow As String = ""
                            ' Fetches the row that this form kept on its last save. When nothing
                            ' was kept, sRow stays empty and no row is reselected.
                            PvalRows.TryGetValue(pVal.FormUID, sRow)
                            ' Both mappings are removed before the parent is driven. Otherwise the
                            ' guard at the top would cancel the Find click that the parent
                            ' receives below.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)

                            Try
                                oModForm.Freeze(True)
                                oModForm.Refresh()
                                ' A parent with a document number is reloaded by switching to Find
                                ' mode, entering DocNum and clicking button "1". The kept row is
                                ' then selected in its matrix. A parent with an empty DocNum is
                                ' only refreshed.
                                If Doc <> "" Then
                                    oModForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    oModForm.Items.Item("DocNum").Enabled = True
                                    oModForm.Items.Item("DocNum").Specific.String = Doc
                                    oModForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    If sRow <> "" Then
                                        oModMat.SelectRow(CInt(sRow), True, True)
                                    End If
                                End If

                            Catch ex As Exception
                            Finally
                                ' Unfreezes the parent even when the reload fails. Any such
                                ' failure is swallowed by the empty Catch.
                                oModForm.Freeze(False)
                            End Try

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After button "1" is pressed, a form that is still in Add mode with an empty
                    ' ItemCode is closed.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False Then
                        If oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE AndAlso Trim(oform.Items.Item("ItemCode").Specific.String) = "" Then
                            oform.Close()
                        End If

                    End If


                ' CharPressed holds the Windows virtual-key code: 37 is Left, 38 is Up, 39 is
                ' Right and 40 is Down. Column indexes 6, 7 and 8 are treated as the Data, Result
                ' and Remark columns, and arrow navigation moves between them.
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                    Dim rowid As Integer = 0
                    Dim objMatrix As SAPbouiCOM.Matrix
                    objMatrix = oform.Items.Item("Mat1").Specific
                    If pVal.CharPressed = "40" And pVal.BeforeAction = False Then
                        Try
                            Try
                                ' GetCellFocus throws when no matrix cell has focus. In that case
                                ' focus is placed on Data in row 1, the key is cancelled and the
                                ' handler exits.
                                rowid = objMatrix.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If objMatrix.VisualRowCount > 0 Then
                                    objMatrix.Columns.Item("Data").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' Down arrow wraps from the last row to the first. For example, with 5
                            ' rows and focus on row 5, rowid becomes 0 and the click goes to row 0
                            ' + 1 = 1. Any other row moves down one.
                            If IsDBNull(rowid) Or rowid = objMatrix.VisualRowCount Then
                                rowid = 0
                            End If
                            ' The column with focus is kept when it is Result or Remark. Focus in
                            ' any other column lands on Data.
                            If objMatrix.GetCellFocus.ColumnIndex = 6 Then
                                objMatrix.Columns.Item("Data").Cells.Item(rowid + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 7 Then
                                objMatrix.Columns.Item("Result").Cells.Item(rowid + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 8 Then
                                objMatrix.Columns.Item("Remark").Cells.Item(rowid + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                objMatrix.Columns.Item("Data").Cells.Item(rowid + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try

                    ElseIf pVal.CharPressed = "37" And pVal.BeforeAction = False Then
                        Try
                            Try
                                rowid = objMatrix.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If objMatrix.VisualRowCount > 0 Then
                                    objMatrix.Columns.Item("Data").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' Left arrow stays on the same row. From Result it goes to Data and
                            ' from Remark it goes to Result. On Data it is cancelled, and in other
                            ' columns it does nothing.
                            If IsDBNull(rowid) Then
                                rowid = 0
                            End If
                            If objMatrix.GetCellFocus.ColumnIndex = 6 Then
                                BubbleEvent = False
                                Exit Sub
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 7 Then
                                objMatrix.Columns.Item("Data").Cells.Item(rowid).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 8 Then
                                objMatrix.Columns.Item("Result").Cells.Item(rowid).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "38" And pVal.BeforeAction = False Then
                        Try
                            Try
                                rowid = objMatrix.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If objMatrix.VisualRowCount > 0 Then
                                    objMatrix.Columns.Item("Data").Cells.Item(objMatrix.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' Up arrow wraps from row 1 to the last row. For example, with 5 rows,
                            ' rowid becomes 6 and the click goes to 6 − 1 = 5. Any other row moves
                            ' up one.
                            If IsDBNull(rowid) Or rowid = 1 Then
                                rowid = objMatrix.VisualRowCount + 1
                            End If
                            If objMatrix.GetCellFocus.ColumnIndex = 6 Then
                                objMatrix.Columns.Item("Data").Cells.Item(rowid - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 7 Then
                                objMatrix.Columns.Item("Result").Cells.Item(rowid - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 8 Then
                                objMatrix.Columns.Item("Remark").Cells.Item(rowid - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                objMatrix.Columns.Item("Data").Cells.Item(rowid - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try

                    ElseIf pVal.CharPressed = "39" And pVal.BeforeAction = False Then
                        Try
                            Try
                                rowid = objMatrix.GetCellFocus.rowIndex
                            Catch ex As Exception
                                ' Right arrow with no focused cell starts at Remark in row 1. This
                                ' differs from the other arrows, which start at Data.
                                If objMatrix.VisualRowCount > 0 Then
                                    objMatrix.Columns.Item("Remark").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            If IsDBNull(rowid) Then
                                rowid = 0
                            End If
                            ' Right arrow moves from Data to Result and from Result to Remark on
                            ' the same row. On Remark it is cancelled.
                            If objMatrix.GetCellFocus.ColumnIndex = 6 Then
                                objMatrix.Columns.Item("Result").Cells.Item(rowid).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 7 Then
                                objMatrix.Columns.Item("Remark").Cells.Item(rowid).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf objMatrix.GetCellFocus.ColumnIndex = 8 Then
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf (pVal.CharPressed = "37" Or pVal.CharPressed = "39") And pVal.BeforeAction = True Then
                        Try
                            ' In the before-action pass, Left on Data and Right on Remark are
                            ' cancelled so the default cursor movement does not leave the three
                            ' columns.
                            If (pVal.CharPressed = "37" And objMatrix.GetCellFocus.ColumnIndex = 6) Or (pVal.CharPressed = "39" And objMatrix.GetCellFocus.ColumnIndex = 8) Then
                                BubbleEvent = False
                            End If
                        Catch ex As Exception

                        End Try
                    End If
            End Select
        Catch ex As Exception

            ' Any exception not caught inside a branch is shown in full on the status bar as an
            ' error, and the event itself is not cancelled.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        ' After menu 1292 runs, a matrix row is added to Mat1 of the active form, bound to
        ' @SJ_DNJL1 and keyed on DetePro. The target is the active form, not a form UID passed in.
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            Dim oform As SAPbouiCOM.Form
            oform = GlobalObject.SboApplication.Forms.ActiveForm
            Call PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_DNJL1", "Mat1", oform, "DetePro", "")
        End If

    End Sub
    ''' <summary>
    ''' Sets the layout key to the DocNum text of the active form, so the report layout is chosen
    ''' for the current document.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oform.Items.Item("DocNum").Specific.string
    End Sub
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        ' The form is created before the menu action, from the embedded resource named by
        ' docFormXml, through FormCreate_AddFields.
        If pVal.BeforeAction = True Then
            Dim oform As SAPbouiCOM.Form
            oform = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            ' A super user keeps the form's default modes. A user whose form right is "F" gets all
            ' modes. Anyone else starts in OK mode with view mode, and 4 is added to the
            ' SupportedModes flags.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = True Then
            ElseIf PublicClass.PublicFun.Get_FormRight("SJ_DNJL", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
            Else
                oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                oform.SupportedModes += 4
            End If


            ' Defaults are filled before the form is shown, so the user never sees it empty.
            Call Set_FormData(oform)
            oform.Visible = True
        End If
    End Sub

    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)

        Dim strNowDateTime As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim strNowUser As String = GlobalObject.SboApplication.Company.UserName

        oForm.Freeze(True)

        ' Sets the form's ReportType to "A001".
        oForm.ReportType = "A001"

        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, strNowDateTime, "@SJ_DNJL", "WL_XL")

        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, strNowUser, "@SJ_DNJL", "WL_XL")

        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_DNJL1", "Mat1", oForm)


        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so that the value can sit inside a '...' SQL literal. For example,
    ''' ab'c becomes ab''c. The ChkPDoc lookup above relies on this.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function


End Class
End Namespace
