' Runs an SAP Business One add-on form for a production receipt inspection document, whose header
' and lines live in the user tables @SJ_INVC and @SJ_INVC1. ItemEvent routes UI events.
' Double-clicking a line opens a prefilled batch-setting form or inspection-record form
' (@SJ_PRIR). Folders F3 and F4 load read-only grids. The Create button posts a receipt from
' production through the DI API and flags the lines it posted. MenuEvent handles the add, find,
' navigation, row and cancel menus, and cancelling recomputes U_FQty on the affected production
' orders. Set_FormData and Set_ItemStatus reset defaults and field access after new documents,
' loads and saves. Child forms are recorded in Form_ModuleHas and Module_FormModuleHas so that
' focus is sent back to them.
Imports System.Xml
Imports System.Reflection
Imports PublicClass.PublicFun


Namespace MMS
''' <summary>
''' ItemEvent and MenuEvent override BaseForm handlers, while FormDataEvent, LayoutKeyInfo and
''' MenuEvent_FormCreate are public entry points called from outside this class. All of them locate
''' their form through SboApplication and read or write the document through the Connection and
''' SboCompany members that the base class or shared module exposes.
''' </summary>
Public Class MMS_PRDC
    Inherits BaseForm

    ''' <summary>
    ''' Acts only after a data operation has completed (BeforeAction False), for example after a
    ''' record has been loaded. It locks or unlocks the line matrix according to Status and then
    ''' reapplies field access through Set_ItemStatus. Exceptions are swallowed, so a missing item
    ''' leaves the form as it was rather than failing the load.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)


        '----------------------------------------------------------------
        '--- FormData Event ---


        '----------------------------------------------------------------
        If Not BusinessObjectInfo.BeforeAction Then
            Try
                ' Freezing suppresses redraws while several items change; the Finally block
                ' unfreezes the form even when one of the steps throws.
                oForm.Freeze(True)
                Dim oColumn As SAPbouiCOM.Column
                ' Focus is moved to WL_XL first because the UI API refuses to disable the item
                ' that currently holds focus, and Mat1 may be disabled just below.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' A Status of Y makes the whole line matrix read-only. Any other value leaves it
                ' editable, matching the double-click handler, which refuses to record results on
                ' such documents.
                If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                    oForm.Items.Item("Mat1").Enabled = False
                Else
                    oForm.Items.Item("Mat1").Enabled = True
                End If

                ' Set_ItemStatus is called here so that a freshly loaded document receives the
                ' same Create-button right and the same non-add-mode field locks as one prepared
                ' by Set_FormData.
                Call Set_ItemStatus(oForm)

            Catch ex As Exception

            Finally
                oForm.Freeze(False)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Central UI dispatcher for this form type. Each event type has its own Case, and most
    ''' branches act only after the action (BeforeAction False). Any exception that is not caught
    ''' locally ends up in the outer Catch, which shows the full exception text on the status bar
    ''' instead of letting it reach SAP.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Dim Matrix_Rec() As System.Data.DataRow

        '----------------------------------------------------------------
        '--- Item Event ---
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        '----------------------------------------------------------------

        '----------------------------------------------------------------
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)


                    ' The resize runs only after the action and only for a visible form, because
                    ' item geometry is not final before then.
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' The frame RECT is stretched to enclose Mat1 with a margin of 5 on the
                        ' right and 10 at the bottom. For example, with RECT.Left 10, Mat1.Left 15
                        ' and Mat1.Width 600, the width becomes 15 - 10 + 600 + 5 = 610.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    ' Copies the columns of the row chosen in a Choose From List into the matrix
                    ' row or header fields. Get_CHOOSE_FROM_LIST_Value is asked for a named column
                    ' of the first selected row (index 0).
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "DetePro" Then
                                ' Each assignment has its own Try, so that a column or value
                                ' missing from the chosen record does not stop the fields that
                                ' follow from being filled.
                                Try
                                    oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' DeteType is a combo box, so the chosen value is selected by
                                    ' its value rather than by writing a string into the cell.
                                    oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' The detection date is taken from Get_NowDate(Connection)
                                    ' rather than the client clock, which keeps it consistent with
                                    ' the other server-dated fields on this form.
                                    oMatrix.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(Connection)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "Warehouse" Then
                                Try
                                    oMatrix.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception

                                End Try
                            End If

                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                        End If
                        ' Programmatic changes to cells do not move an OK-mode form into Update
                        ' mode by themselves, so the form is switched here; without this step the
                        ' change could not be saved with button 1.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If


                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.BeforeAction = False Then

                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oColumn As SAPbouiCOM.EditTextColumn
                        oGrid = oForm.Items.Item("SGrid3").Specific
                        ' Acts only on the inspection-record number column of grid SGrid3, which
                        ' F3 fills with rows and links to object SJ_PRIR.
                        If pVal.ColUID = "检验记录单号" And pVal.ItemUID = "SGrid3" Then
                            ' A zero value means the row has no inspection record, so no form is
                            ' opened. GetDataTableRowIndex turns the visible row into the
                            ' data-table row, which matters once the grid has been sorted.
                            If oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)) <> 0 Then
                                Dim CID As Integer
                                ' FormCreate_Mgs opens the inspection-record form from the
                                ' embedded XML resource and loads the document whose DocNum equals
                                ' the clicked value.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产检验记录.xml"), oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, "", "DocNum")

                                Dim PMatrix As SAPbouiCOM.Matrix
                                PMatrix = oForm.Items.Item("Mat1").Specific
                                ' Gives the loaded inspection-record matrix a row to type into: an
                                ' empty matrix gets a first new row, otherwise a row is appended
                                ' through the @SJ_PRIR1 line data source, keyed on DetePro.
                                If PMatrix.RowCount = 0 Then
                                    Menu_Add_MatrixNewRow("Mat1", oForm)
                                Else
                                    Menu_Add_MatrixRow("@SJ_PRIR1", "Mat1", oForm, "DetePro", "")
                                End If
                                oForm.Visible = True
                                PMatrix.AutoResizeColumns()
                            End If

                        End If

                    End If

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific


                        ' Results may be entered only for a document that is saved and not
                        ' received. A Status of Y, or any mode other than OK (for example Add or
                        ' Update), ends the handler with a message.
                        If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                            Call SboApplication.SetStatusBarMessage("已收货确认的单据不能登记检验结果，请重新做单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        ElseIf oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            Call SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If


                        ' A double-click on the ChkQty column opens the batch-setting form
                        ' (@SJ_OWBA) that belongs to this line, either by loading the existing one
                        ' or by creating a new one prefilled from the row.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "ChkQty" And pVal.BeforeAction = False Then
                            Dim itmCode, ItmTName, PODoc, POLine, CardCode, CardName, sPath, DocEntry, LineId As String
                            Dim ChkQty As Double
                            Dim searchSql As String
                            Dim oDataTable As SAPbobsCOM.Recordset
                            Dim buttonPressed As Integer
                            Dim Val_1, Val_2, Val_3, Val_4 As String
                            Dim DBS_Head, DBS_Line As SAPbouiCOM.DBDataSource
                            Dim NowDate, NowUser As String
                            Dim Matrix As SAPbouiCOM.Matrix

                            PODoc = ""
                            POLine = ""
                            Dim PO_I As Integer
                            Dim PO_Flag As String
                            PODoc = Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(pVal.Row).Specific.string)
                            POLine = Trim(oMatrix.Columns.Item("OWORLine").Cells.Item(pVal.Row).Specific.string)
                            itmCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                            ItmTName = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                            ' ChkQty is converted implicitly from the cell text. An empty or
                            ' non-numeric cell makes the conversion throw, and the outer Catch
                            ' reports the error.
                            ChkQty = oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.string
                            DocEntry = Trim(oForm.Items.Item("DocEntry").Specific.string)
                            LineId = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)


                            ' A batch-setting document belongs to one inspection line through the
                            ' pair U_ChkPDoc (this document's DocEntry) and U_ChkPLine (the
                            ' LineId). Quotes are doubled before the values are spliced into the
                            ' SQL.
                            searchSql = " select DocNum from [@SJ_OWBA]" & _
                                         " where U_ChkPDoc = '" & Replace(DocEntry, "'", "''") & "' and U_ChkPLine = '" & Replace(LineId, "'", "''") & "' "

                            Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                            If Matrix_Rec.Length > 0 Then
                                Dim FormID As String
                                Dim DocGuid As String
                                Dim ReportType As String
                                ' When a record exists, the first DocNum found is opened, linked
                                ' to this form so that focus returns to it, and given report type
                                ' A001.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工单送检批次设定.xml"), Matrix_Rec(0)(0), FormCount, "", "DocNum")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                oForm.ReportType = "A001"
                                oForm.Visible = True
                            Else
                                Dim ReportType As String
                                ' With no existing record a blank form is created. Its header data
                                ' source is filled from the clicked row so that the user saves a
                                ' record already tied to this line.
                                oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工单送检批次设定.xml"), FormCount, "")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                                oForm.Freeze(True)
                                oForm.ReportType = "A001"
                                DBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_OWBA")
                                DBS_Line = oForm.DataSources.DBDataSources.Item("@SJ_OWBA1")

                                ' Header values are written at offset 0 of @SJ_OWBA, the single
                                ' header record of a new form. U_Qty receives the full inspection
                                ' quantity.
                                Call DBS_Head.SetValue("U_ItemCode", 0, itmCode)
                                Call DBS_Head.SetValue("U_ItemName", 0, ItmTName)
                                Call DBS_Head.SetValue("U_ChkPDoc", 0, DocEntry)
                                Call DBS_Head.SetValue("U_ChkPLine", 0, LineId)
                                Call DBS_Head.SetValue("U_PODoc", 0, PODoc)
                                Call DBS_Head.SetValue("U_POLine", 0, POLine)
                                Call DBS_Head.SetValue("U_Qty", 0, ChkQty)

                                NowDate = Get_NowDate(Connection)
                                NowUser = SboApplication.Company.UserName
                                Call Set_ItemValue_DBS("U_Date", oForm, NowDate, "@SJ_OWBA", "WL_XL")
                                Call Set_ItemValue_DBS("U_User", oForm, NowUser, "@SJ_OWBA", "WL_XL")

                                Matrix = oForm.Items.Item("Mat1").Specific
                                Matrix.Clear()
                                DBS_Line.Clear()
                                ' A single line record is created (index 0 only) carrying the
                                ' whole inspection quantity. For example, ChkQty 120 gives one
                                ' batch line of 120 that the user can then split.
                                For PO_I = 0 To 0
                                    DBS_Line.InsertRecord(PO_I)
                                    Call DBS_Line.SetValue("U_Qty", PO_I, ChkQty)
                                Next
                                ' An extra empty record is appended at the end so that the matrix
                                ' shows a blank row for further entry after LoadFromDataSource.
                                Call DBS_Line.InsertRecord(DBS_Line.Size)
                                Call Matrix.LoadFromDataSource()
                                oForm.Freeze(False)
                                oForm.Visible = True
                            End If



                        End If

                        ' A double-click on ItemCode or ItemName opens the inspection-record form
                        ' (@SJ_PRIR) for this line. An existing record is loaded; otherwise a new
                        ' one is prefilled with quantities, dates and default inspection items.
                        If pVal.ItemUID = "Mat1" And (pVal.ColUID = "ItemCode" Or pVal.ColUID = "ItemName") And pVal.BeforeAction = False Then
                            Dim itmCode, itmName, PODoc, POLine, CardCode, CardName, sPath, DocEntry, LineId As String
                            Dim ChkQty As Double
                            Dim searchSql As String
                            Dim oDataTable As SAPbobsCOM.Recordset
                            Dim buttonPressed As Integer
                            Dim Val_1, Val_2, Val_3, Val_4 As String
                            Dim DBS_Head, DBS_Line As SAPbouiCOM.DBDataSource
                            Dim NowDate, NowUser As String
                            Dim Matrix As SAPbouiCOM.Matrix

                            Dim PO_I As Integer
                            Dim PO_Flag As String
                            PODoc = Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(pVal.Row).Specific.string)
                            itmCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                            itmName = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                            ChkQty = oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.string
                            CardCode = Trim(oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string)
                            CardName = Trim(oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string)
                            DocEntry = Trim(oForm.Items.Item("DocEntry").Specific.string)
                            LineId = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)

                            ' The lookup is keyed the same way as for batch setting: the
                            ' document's DocEntry in U_ChkPDoc and the row's LineId in U_ChkPLine.
                            searchSql = " select DocNum from [@SJ_PRIR] where  U_ChkPDoc = '" & Replace(DocEntry, "'", "''") & "' and  U_ChkPLine = '" & Replace(LineId, "'", "''") & "' "

                            Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                            If Matrix_Rec.Length > 0 Then
                                Dim FormID As String
                                Dim DocGuid As String
                                Dim ReportType As String
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产检验记录.xml"), Matrix_Rec(0)(0), FormCount, "", "DocNum")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                oForm.Visible = True
                            Else
                                Dim ReportType As String
                                ' The new inspection form is linked to this form before it is
                                ' filled, so that the guard at the top of ItemEvent keeps focus on
                                ' it while it is open.
                                oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产检验记录.xml"), FormCount, "")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                                oForm.Freeze(True)


                                DBS_Line = oForm.DataSources.DBDataSources.Item("@SJ_PRIR1")
                                '带行数的扩展表
                                DBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_PRIR")

                                Call DBS_Head.SetValue("U_ItemCode", 0, itmCode)
                                Call DBS_Head.SetValue("U_ItemName", 0, itmName)
                                Call DBS_Head.SetValue("U_ProDoc", 0, PODoc)
                                ' U_ChkQty is the quantity submitted for inspection. The sampled
                                ' and good quantities that follow are derived from it.
                                Call DBS_Head.SetValue("U_ChkQty", 0, ChkQty)

                                '通过送检数量获得抽检数量
                                searchSql = "declare @cjQty as numeric(18,6),  " & vbLf & _
                                       "		@lower as numeric(18,6), " & vbLf & _
                                       "		@planQty as numeric(18,6)," & vbLf & _
                                       "		@planQty2 as numeric(18,6) " & vbLf & _
                                       vbLf & _
                                       "set @cjQty = " & ChkQty & " " & vbLf & _
                                       " " & vbLf & _
                                       "select top 1 @planQty = isnull(U_PRT,0)*@cjQty/100.00  " & vbLf & _
                                       "from [@SJ_PRCJ] t0  " & vbLf & _
                                       "where t0.U_From < @cjQty and t0.U_To >= @cjQty and isnull(U_PRT,0) > 0" & vbLf & _
                                       "" & vbLf & _
                                       "select top 1 @planQty2 = ISNULL(U_Lower,0) " & vbLf & _
                                       "from [@SJ_PRCJ] t0  " & vbLf & _
                                       "where t0.U_From < @cjQty and t0.U_To >= @cjQty  " & vbLf & _
                                       " " & vbLf & _
                                       "select top 1 @lower = ISNULL(U_Lower,0) " & vbLf & _
                                       "from [@SJ_PRCJ] t0 " & vbLf & _
                                       "where U_IsLower = 'Y' " & vbLf & _
                                       "" & vbLf & _
                                       "if @planQty2 >0" & vbLf & _
                                       "begin" & vbLf & _
                                       "	if isnull(@planQty2,0) >= isnull(@lower,0) " & vbLf & _
                                       "	select isnull(@planQty2,0) " & vbLf & _
                                       "	else " & vbLf & _
                                       "	select isnull(@lower,0) " & vbLf & _
                                       "end" & vbLf & _
                                       "else" & vbLf & _
                                       "begin" & vbLf & _
                                       "	if isnull(@planQty,0) >= isnull(@lower,0) " & vbLf & _
                                       "	select isnull(@planQty,0) " & vbLf & _
                                       "	else " & vbLf & _
                                       "	select isnull(@lower,0) " & vbLf & _
                                       "end "
                                '获取默认抽检数量
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                ' The sampling query picks the @SJ_PRCJ range whose U_From <
                                ' quantity <= U_To. It prefers that range's U_Lower when it is
                                ' positive, and otherwise uses U_PRT percent of the quantity.
                                ' Either figure is raised to the global minimum (U_Lower of a
                                ' U_IsLower = Y row) when it falls below it. Example: a quantity
                                ' of 500 with a range giving U_PRT 5 and U_Lower 0, and a minimum
                                ' of 8, yields 25.
                                If Matrix_Rec.Length > 0 Then
                                    ' A result of 0 means no rule applied, since no range matched
                                    ' and there was no positive minimum. Every unit submitted is
                                    ' then treated as sampled and good, and the user is told so.
                                    If Matrix_Rec(0)(0) = 0 Then
                                        Call SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                        Call DBS_Head.SetValue("U_SQty", 0, ChkQty)
                                        Call DBS_Head.SetValue("U_GoodQty", 0, ChkQty)
                                    Else
                                        ' The sample can never exceed what was submitted. For
                                        ' example, a quantity of 5 with a computed sample of 8
                                        ' gives U_SQty 5, while a quantity of 500 with a sample of
                                        ' 25 gives U_SQty 25.
                                        If ChkQty < CDbl(Matrix_Rec(0)(0)) Then
                                            '检验数量小于最小抽检数量时，合格数量 = 送检数量
                                            Call DBS_Head.SetValue("U_SQty", 0, ChkQty)
                                            Call DBS_Head.SetValue("U_GoodQty", 0, ChkQty)
                                        Else
                                            Call DBS_Head.SetValue("U_SQty", 0, CDbl(Matrix_Rec(0)(0)))
                                            Call DBS_Head.SetValue("U_GoodQty", 0, CDbl(Matrix_Rec(0)(0)))
                                        End If
                                    End If
                                Else
                                    Call SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                    Call DBS_Head.SetValue("U_SQty", 0, ChkQty)
                                    Call DBS_Head.SetValue("U_GoodQty", 0, ChkQty)
                                End If

                                '-----------------------结束------------------------
                                Call DBS_Head.SetValue("U_ComQty", 0, ChkQty)
                                ' A new record starts fully accepted: the received quantity equals
                                ' the submitted one and the pass rate is 100 until results are
                                ' entered.
                                Call DBS_Head.SetValue("U_PassRate", 0, 100)

                                Call DBS_Head.SetValue("U_ChkPDoc", 0, DocEntry)
                                Call DBS_Head.SetValue("U_ChkPLine", 0, LineId)


                                NowDate = Get_NowDate(Connection)
                                NowUser = SboApplication.Company.UserName
                                Call Set_ItemValue_DBS("U_PrtDate", oForm, NowDate, "@SJ_PRIR", "WL_XL")
                                Call Set_ItemValue_DBS("U_DocUser", oForm, NowUser, "@SJ_PRIR", "WL_XL")

                                Dim sTime1 As String = ""
                                Dim sTime2 As String = ""

                                ' The hour and minute are zero-padded to two digits each and
                                ' joined into an HHMM string. For example, 9:05 becomes "09" and
                                ' "05", stored as "0905" in U_ChkTime.
                                If Len(CStr(Now.Hour)) = 1 Then
                                    sTime1 = "0" & Now.Hour
                                Else
                                    sTime1 = Now.Hour
                                End If

                                If Len(CStr(Now.Minute)) = 1 Then
                                    sTime2 = "0" & Now.Minute
                                Else
                                    sTime2 = Now.Minute
                                End If

                                ' U_ChkDate uses the server date from Get_NowDate, while U_ChkTime
                                ' uses the client clock through Now.
                                Call DBS_Head.SetValue("U_ChkDate", 0, NowDate)
                                Call DBS_Head.SetValue("U_ChkTime", 0, sTime1 & sTime2)
                                '--------------------
                                '“代码+类型+名称”相同的默认检验记录
                                Dim DefaultDeteCode As String
                                '获取默认的录入检验结果值
                                Matrix = oForm.Items.Item("Mat1").Specific
                                ' Default inspection items are taken from the first template that
                                ' applies, in this order. First comes a @SJ_QC0 template for this
                                ' exact item code. Next comes a template whose inspection group
                                ' matches the item's OITM group and whose item type matches
                                ' U_CateA. Last comes a template for the item's group with the
                                ' catch-all item type. Lines of type C default their result to a
                                ' fixed pass text.
                                searchSql = "IF EXISTS(SELECT TOP 1 1 FROM [@SJ_QC0] WHERE U_ItemCode = '" & Replace(itmCode, "'", "''") & "') " & vbLf & _
                                            "	SELECT	ISNULL(t2.U_DetePro,'') 检验代码," & vbLf & _
                                            "			ISNULL(t2.U_DeteType,'') 检验类别," & vbLf & _
                                            "			ISNULL(t2.U_DeteName,'') 检验内容," & vbLf & _
                                            "			ISNULL(t2.U_DeteDesc,'') 技术要求," & vbLf & _
                                            "			ISNULL(t2.U_FieldType,'') 结果确认方式,   " & vbLf & _
                                            "			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   " & vbLf & _
                                            "	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry " & vbLf & _
                                            "	WHERE T2.DocEntry = (SELECT TOP 1 DocEntry FROM [@SJ_QC0] WHERE U_ItemCode  = N'" & Replace(itmCode, "'", "''") & "') " & vbLf & _
                                            "ELSE IF EXISTS(	SELECT TOP 1 1 " & vbLf & _
                                            "				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = T1.U_CateA " & vbLf & _
                                            "				WHERE T1.ItemCode  = '" & Replace(itmCode, "'", "''") & "')" & vbLf & _
                                            "	SELECT	ISNULL(t2.U_DetePro,'')   AS 检验代码," & vbLf & _
                                            "			ISNULL(t2.U_DeteType,'')  AS 检验类别," & vbLf & _
                                            "			ISNULL(t2.U_DeteName,'')  AS 检验内容," & vbLf & _
                                            "			ISNULL(t2.U_DeteDesc,'')  AS 技术要求," & vbLf & _
                                            "			ISNULL(t2.U_FieldType,'') AS 结果确认方式 ,   " & vbLf & _
                                            "			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   " & vbLf & _
                                            "	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  " & vbLf & _
                                            "	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   " & vbLf & _
                                            "							FROM [@SJ_QC0] T1  " & vbLf & _
                                            "							WHERE   ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & Replace(itmCode, "'", "''") & "' )  " & vbLf & _
                                            "								AND  ISNULL(T1.U_ItemType,'') <> ''  " & vbLf & _
                                            "								AND  ISNULL(T1.U_InspeGrop,'') <> '' )  " & vbLf & _
                                            "ELSE IF EXISTS(	SELECT TOP 1 1   " & vbLf & _
                                            "				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = N'全部'   " & vbLf & _
                                            "				WHERE T1.ItemCode  = '" & Replace(itmCode, "'", "''") & "')  " & vbLf & _
                                            "	SELECT 	ISNULL(t2.U_DetePro,'')   AS 检验代码,  " & vbLf & _
                                            "			ISNULL(t2.U_DeteType,'')  AS 检验类别,  " & vbLf & _
                                            "			ISNULL(t2.U_DeteName,'')  AS 检验内容,  " & vbLf & _
                                            "			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,  " & vbLf & _
                                            "			ISNULL(t2.U_FieldType,'') AS 结果确认方式  ,   " & vbLf & _
                                            "			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   " & vbLf & _
                                            "	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  " & vbLf & _
                                            "	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   " & vbLf & _
                                            "							FROM [@SJ_QC0] T1  " & vbLf & _
                                            "							WHERE ISNULL(T1.U_ItemType,'') = N'全部'  " & vbLf & _
                                            "								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & Replace(itmCode, "'", "''") & "' )  " & vbLf & _
                                            "								AND  ISNULL(T1.U_ItemType,'') <> ''  " & vbLf & _
                                            "								AND  ISNULL(T1.U_InspeGrop,'') <> '' ) "
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length > 0 Then
                                    Matrix = oForm.Items.Item("Mat1").Specific
                                    Matrix.Clear()
                                    DBS_Line.Clear()
                                    ' Each template line becomes a line record at the same index,
                                    ' with every value trimmed. DataRow columns are read by the
                                    ' Chinese aliases given in the query.
                                    For i As Integer = 0 To Matrix_Rec.Length - 1
                                        Call DBS_Line.InsertRecord(i)
                                        Call DBS_Line.SetValue("U_DetePro", i, Trim(Matrix_Rec(i)("检验代码")))
                                        Call DBS_Line.SetValue("U_DeteName", i, Trim(Matrix_Rec(i)("检验内容")))
                                        Call DBS_Line.SetValue("U_DeteType", i, Trim(Matrix_Rec(i)("检验类别")))
                                        Call DBS_Line.SetValue("U_DeteDesc", i, Trim(Matrix_Rec(i)("技术要求")))
                                        Call DBS_Line.SetValue("U_FieldType", i, Trim(Matrix_Rec(i)("结果确认方式")))
                                        Call DBS_Line.SetValue("U_Data", i, Trim(Matrix_Rec(i)("默认值")))

                                    Next
                                    ' A trailing empty record gives the user a blank row after the
                                    ' template lines.
                                    Call DBS_Line.InsertRecord(DBS_Line.Size)

                                End If
                                ' This runs even when no template matched, so the matrix is loaded
                                ' from whatever the line data source already holds.
                                Call Matrix.LoadFromDataSource()

                                oForm.Freeze(False)
                                oForm.Visible = True
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Only a real change to the header date or time after validation is
                    ' propagated, so merely tabbing through the fields does nothing.
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        Dim oMatrix As SAPbouiCOM.Matrix

                        oMatrix = oForm.Items.Item("Mat1").Specific

                        Call SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Freeze(True)
                        Try
                            ' Matrix rows are 1-based. Each row's ClaimDate and ClaimTime is
                            ' overwritten with the header DocDate and DocTime, replacing any
                            ' per-row values.
                            For i As Integer = 1 To oMatrix.RowCount
                                oMatrix.Columns.Item("ClaimDate").Cells.Item(i).Specific.string = oForm.Items.Item("DocDate").Specific.string
                                oMatrix.Columns.Item("ClaimTime").Cells.Item(i).Specific.string = oForm.Items.Item("DocTime").Specific.string
                            Next
                        Finally
                            oForm.Freeze(False)
                        End Try
                        Call SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' F1 to F4 are folder tabs. Changing PaneLevel shows the items that belong to
                    ' that pane.
                    If pVal.ItemUID = "F1" Then
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F2" Then
                        oForm.PaneLevel = 2
                    ElseIf pVal.ItemUID = "F3" Then
                        oForm.PaneLevel = 3
                        Dim oGrid3 As SAPbouiCOM.Grid
                        Dim oColumn As SAPbouiCOM.EditTextColumn
                        Dim oColumnTemp As SAPbouiCOM.EditTextColumn

                        Dim searchSql As String
                        Dim oDataTable As SAPbobsCOM.Recordset
                        Dim buttonPressed As Integer
                        Dim val1 As String

                        Dim TMatrix_Rec() As System.Data.DataRow

                        ' Lists every inspection record created from this document (U_ChkPDoc =
                        ' DocEntry), with specification from OITM, ordered by source line, item
                        ' and record number. The Chinese aliases become the grid column titles
                        ' used below.
                        searchSql = "select t0.U_ChkPLine 送检单行号,t0.DocNum 检验记录单号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料描述,t3.U_ItemGG 规格型号,t0.U_BatchNo 批次号,t0.U_ChkQty 送检数量," & vbCrLf & _
                                        "	                                t0.U_SQty 抽检数量,t0.U_GoodQty 合格数,t0.U_GoodQty2 让步合格,t0.U_LQty 不合格数,t0.U_ComQty 收货数量,t0.U_PassRate 合格率,t0.U_ChkDate 检验日期," & vbCrLf & _
                                        "	                                t0.U_ChkTime 检验时间,t0.U_FResult 检验结论,t0.U_BResult 备注" & vbCrLf & _
                                        "                                from [@SJ_PRIR] t0 left join OITM t3 on t0.U_ItemCode=t3.ItemCode" & vbCrLf & _
                                        "                                where t0.U_ChkPDoc='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'" & vbCrLf & _
                                        "                                order by t0.U_ChkPLine,t0.U_ItemCode,t0.DocNum" & vbLf

                        ' This first run only checks whether any row exists. The grid is then
                        ' filled by running the same SQL through the form's data table.
                        TMatrix_Rec = Get_DataRow(searchSql, Connection, "")
                        If TMatrix_Rec.Length > 0 Then

                            oForm.Freeze(True)
                            oGrid3 = oForm.Items.Item("SGrid3").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(searchSql)
                            oGrid3.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Linking the record-number column to SJ_PRIR and the item column to
                            ' object type 4 (items) shows link arrows. The SJ_PRIR link is what
                            ' the MATRIX_LINK_PRESSED case handles.
                            oGrid3.Columns.Item("检验记录单号").LinkedObjectType = "SJ_PRIR"
                            oGrid3.Columns.Item("物料编号").LinkedObjectType = "4"

                            ' Every column is made sortable and read-only, so the grid is for
                            ' viewing only.
                            For i As Integer = 0 To oGrid3.Columns.Count - 1
                                oGrid3.Columns.Item(i).TitleObject.Sortable = True
                                oGrid3.Columns.Item(i).Editable = False
                            Next


                            oForm.Freeze(False)
                        Else
                            Call SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            ' With no rows the grid is still bound to the data table and cleared,
                            ' so results from an earlier document do not stay visible.
                            oGrid3 = oForm.Items.Item("SGrid3").Specific
                            oGrid3.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid3.DataTable.Clear()
                        End If

                    ElseIf pVal.ItemUID = "F4" Then
                        ' The batch grid SGrid4 is filled while pane level 3 is set.
                        oForm.PaneLevel = 3
                        Dim oGrid4 As SAPbouiCOM.Grid
                        Dim oColumn As SAPbouiCOM.EditTextColumn
                        Dim oColumnTemp As SAPbouiCOM.EditTextColumn

                        Dim searchSql As String
                        Dim oDataTable As SAPbobsCOM.Recordset
                        Dim buttonPressed As Integer
                        Dim val1 As String

                        Dim TMatrix_Rec() As System.Data.DataRow

                        ' Lists the batches chosen for this document's lines from SJ_BatchSelect
                        ' (DocType SJ_INVC), joined to the line, warehouse and item. The passed
                        ' quantity is computed as Quantity minus ChkQty, with a null ChkQty
                        ' treated as 0.
                        searchSql = "select  t2.U_OWORNO 生产订单,t2.U_OWORLine 生产单行号, t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ," & vbCrLf & _
                                        "                                    t1.Quantity 数量 ,t1.Quantity-isnull(t1.ChkQty,0) 检验合格数量 ,t2.U_Warehouse 仓库代码,t3.WhsName 仓库名称" & vbCrLf & _
                                        "                                from SJ_BatchSelect t1 left join [@SJ_INVC1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId " & vbCrLf & _
                                        "                                left join OWHS t3 on t3.WhsCode =t2.U_Warehouse " & vbCrLf & _
                                        "								left join OITM t4 on t1.ItemCode=t4.ItemCode " & vbCrLf & _
                                        "                                where t1.DocType='SJ_INVC' and t2.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'" & vbCrLf & _
                                        "                                order by t2.LineId,t2.U_ItemCode,t1.DistNumber " & vbLf

                        TMatrix_Rec = Get_DataRow(searchSql, Connection, "")
                        If TMatrix_Rec.Length > 0 Then

                            oForm.Freeze(True)
                            oGrid4 = oForm.Items.Item("SGrid4").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(searchSql)
                            oGrid4.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Object type 202 links the production-order column to production
                            ' orders, and type 4 links the item column to items.
                            oGrid4.Columns.Item("生产订单").LinkedObjectType = "202"
                            oGrid4.Columns.Item("物料编号").LinkedObjectType = "4"

                            For i As Integer = 0 To oGrid4.Columns.Count - 1
                                oGrid4.Columns.Item(i).TitleObject.Sortable = True
                                oGrid4.Columns.Item(i).Editable = False
                            Next


                            oForm.Freeze(False)
                        Else
                            Call SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            oGrid4 = oForm.Items.Item("SGrid4").Specific
                            oGrid4.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid4.DataTable.Clear()
                        End If

                    End If
                    If pVal.BeforeAction = False Then
                        ' CopyFrom is allowed only in Add mode. It opens a picker form whose date
                        ' range defaults to the header posting date; the picker is chosen by the
                        ' header U_Type, either production orders (A) or self-made inspections
                        ' (C).
                        If pVal.ItemUID = "CopyFrom" Then
                            Dim DBS_H As SAPbouiCOM.DBDataSource
                            DBS_H = oForm.DataSources.DBDataSources.Item("@SJ_INVC")
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                Call SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            ' U_Type is read from the header data source at offset 0. Any value
                            ' other than A or C stops with a message.
                            If Trim(DBS_H.GetValue("U_Type", 0)) = "A" Then
                                Dim sFromDate As String = Trim(oForm.Items.Item("PostDate").Specific.String)
                                oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产订单清单.xml"), FormCount, "")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                oForm.Items.Item("DateFrom").Specific.String = sFromDate
                                oForm.Items.Item("DateTo").Specific.String = sFromDate
                            ElseIf Trim(DBS_H.GetValue("U_Type", 0)) = "C" Then
                                Dim sFromDate As String = Trim(oForm.Items.Item("PostDate").Specific.String)
                                oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.自制检验清单.xml"), FormCount, "")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                oForm.Items.Item("DateFrom").Specific.String = sFromDate
                                oForm.Items.Item("DateTo").Specific.String = sFromDate
                            Else
                                Call SboApplication.SetStatusBarMessage("请选择检验类型！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.ItemUID = "Create" AndAlso oForm.Items.Item("Create").Enabled = True Then

                            ' Posting reads values that are already saved, so the form must be in
                            ' OK mode. Unsaved edits would not be seen by the database queries
                            ' below.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                Call SboApplication.SetStatusBarMessage("请在确定模式下操作！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' The receipt is dated from the header field PrtDate, so an empty
                            ' value stops the process before anything is posted.
                            If Trim(oForm.Items.Item("PrtDate").Specific.String) = "" Then
                                Call SboApplication.SetStatusBarMessage("收货过账日期不能为空，字段- [过账日期]!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Dim DBS_Head, DBS_Line As SAPbouiCOM.DBDataSource
                                Dim ML_Val As String
                                Dim searchSql As String


                                ' Checks the saved header status: C stops processing a cancelled
                                ' document, and Y (tested next) stops one that has already been
                                ' fully received.
                                searchSql = "select DocNum from  [@SJ_INVC] where   DocNum = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "' AND  U_Status = N'C' "
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length > 0 Then
                                    Call SboApplication.SetStatusBarMessage("该单据已已取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                searchSql = "select DocNum from  [@SJ_INVC] where   DocNum = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "' AND  U_Status = N'Y' "
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length > 0 Then
                                    Call SboApplication.SetStatusBarMessage("该单据已创建交货单,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                ' For a line whose warehouse has bins active (BinActivat Y) but no
                                ' U_Location, posting is blocked and the first such warehouse code
                                ' is named in the message.
                                searchSql = "select TOP 1 U_Warehouse VisOrder " & vbLf & _
                                            "from  [@SJ_INVC1] t0 " & vbLf & _
                                            "	inner join OWHS t1 on t0.U_Warehouse = t1.WhsCode  " & vbLf & _
                                            "where  t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and  ISNULL(t0.U_Location,'') = '' and t1.BinActivat = 'Y'"
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length > 0 Then
                                    Call SboApplication.SetStatusBarMessage("请确认收货仓库[" & Trim(Matrix_Rec(0)(0)) & "]对应的数据行， 已录入了收货库位！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                ' For a line whose U_Location is set but has no matching OBIN bin
                                ' in that warehouse (left join finds no row), posting is blocked
                                ' as well.
                                searchSql = "select TOP 1 U_Warehouse VisOrder " & vbLf & _
                                            "from  [@SJ_INVC1] t0 " & vbLf & _
                                            "	inner join OWHS t1 on t0.U_Warehouse = t1.WhsCode  " & vbLf & _
                                            "	left outer join OBIN t2 on t2.WhsCode = t1.WhsCode and t2.BinCode = t0.U_Location  " & vbLf & _
                                            "where  t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and  ISNULL(t0.U_Location,'') <> ''  and t1.BinActivat = 'Y' and t2.WhsCode is null"
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length > 0 Then
                                    Call SboApplication.SetStatusBarMessage("请确认收货仓库[" & Trim(Matrix_Rec(0)(0)) & "]对应的数据行， 已录入了正确的收货库位！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                ' Requires at least one saved line that is chosen, not yet
                                ' created, and passed. This mirrors the per-line test in the loop
                                ' below, so a document with nothing to post stops here before any
                                ' DI connection is made.
                                searchSql = "select top 1 1 from [@SJ_INVC1] t0  " & vbLf & _
                                            "where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'   " & vbLf & _
                                            "	and isnull(t0.U_Choose,N'N') = N'Y'  " & vbLf & _
                                            "	and isnull(t0.U_IsCreate,N'N') = N'N'  " & vbLf & _
                                            "	and ((isnull(t0.U_IsCheck,N'N') = N'Y' AND isnull(t0.U_Check,N'N') = N'Y' and isnull(t0.U_CheckO,N'N') = N'N' )  " & vbLf & _
                                            "		or  (isnull(t0.U_IsCheck,N'N') = N'Y' AND isnull(t0.U_Check,N'N') = 'Y' and isnull(t0.U_CheckO,N'N') = N'Y' AND isnull(T0.U_IsCheckO,N'N') = N'Y')) "
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length = 0 Then
                                    Call SboApplication.SetStatusBarMessage("没有可以入库的行，请确认选中行是否检验完成！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                ' Lines with a zero or null U_InQty get a different confirmation
                                ' text. Either way, answering No cancels the event and posts
                                ' nothing.
                                searchSql = "select DocEntry from  [@SJ_INVC1] where   DocEntry = N'" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' AND  ISNULL(U_InQty,0) = 0 "
                                Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                If Matrix_Rec.Length > 0 Then
                                    If Set_MsgBox(SboApplication, SBOLanguage, "有收货数量为0的生产订单，您确定要继续进行收货吗?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                    Else
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Else
                                    If Set_MsgBox(SboApplication, SBOLanguage, "确认要进行生产收货?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                    Else
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If

                                Dim oRt As SAPbobsCOM.Documents

                                Dim DOGuid As String = ""
                                Dim HasLine As Boolean = False

                                DBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_INVC")
                                DBS_Line = oForm.DataSources.DBDataSources.Item("@SJ_INVC1")

                                ' SetCompany is called with True to prepare SboCompany for DI API
                                ' work. The Finally block below always disconnects it and releases
                                ' it again.
                                Call SetCompany(True, SboApplication, SboCompany)
                                Try
                                ' Creates a receipt from production (oInventoryGenEntry). Its
                                ' lines are added one after another and the whole document is
                                ' posted once, by oRt.Add after the loop.
                                oRt = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)

                                oRt.DocDate = oForm.Items.Item("PrtDate").Specific.String

                                Dim FWhs, TWhs As String
                                Dim HasItem As Boolean

                                Dim Matrix As SAPbouiCOM.Matrix
                                Matrix = oForm.Items.Item("Mat1").Specific

                                ' Walks the saved line data source. Lines whose production order
                                ' number cannot be resolved to an OWOR DocEntry are skipped
                                ' silently.
                                For i As Integer = 0 To DBS_Line.Size - 1
                                    '生产收货部分
                                    searchSql = " select DocEntry from OWOR where DocNum = '" & _
                                                Replace(Trim(DBS_Line.GetValue("U_OWORNO", i)), "'", "''") & "' "
                                    RecordSet = Get_DataRow(searchSql, Connection, "")
                                    If RecordSet.Length > 0 AndAlso Trim(RecordSet(0)("DocEntry")) <> "" Then
                                        ' Only lines that are selected, marked for inspection,
                                        ' passed (U_Check Y) and not yet received are posted. When
                                        ' U_CheckO is N that is enough; otherwise U_IsCheckO must
                                        ' also be Y.
                                        If Trim(DBS_Line.GetValue("U_Choose", i)) = "Y" _
                                            AndAlso Trim(DBS_Line.GetValue("U_IsCheck", i)) = "Y" _
                                            AndAlso Trim(DBS_Line.GetValue("U_Check", i)) = "Y" _
                                                AndAlso Trim(DBS_Line.GetValue("U_IsCreate", i)) <> "Y" _
                                                AndAlso ((Trim(DBS_Line.GetValue("U_CheckO", i)) <> "N" _
                                                            And Trim(DBS_Line.GetValue("U_IsCheckO", i)) = "Y") _
                                                            Or (Trim(DBS_Line.GetValue("U_CheckO", i)) = "N")) Then
                                            ' The status bar shows the 1-based line number being
                                            ' posted, for example "2" for index 1.
                                            SboApplication.SetStatusBarMessage("正在收货 " & i + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                            ' A line can produce up to two receipt lines. The
                                            ' first receipts U_InQty into U_Warehouse (at
                                            ' U_Location). The second, below, receipts the
                                            ' remainder U_ChkQty minus U_InQty into U_MWhsCode (at
                                            ' U_MLocation). For example, ChkQty 100 and InQty 90
                                            ' give a line of 90 and a line of 10.
                                            If CDbl(DBS_Line.GetValue("U_InQty", i)) > 0 Then
                                                oRt.Lines.BaseEntry = RecordSet(0)("DocEntry")
                                                oRt.Lines.Quantity = CDbl(DBS_Line.GetValue("U_InQty", i))
                                                oRt.Lines.WarehouseCode = Trim(DBS_Line.GetValue("U_Warehouse", i))

                                                ' These user fields tie each receipt line back to
                                                ' this document's DocEntry, LineId and DocNum, with
                                                ' type SJ_INVC.
                                                oRt.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(DBS_Head.GetValue("DocEntry", 0))
                                                oRt.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(DBS_Line.GetValue("LineId", i))
                                                oRt.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(DBS_Head.GetValue("DocNum", 0))
                                                oRt.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_INVC"
                                                ' By-product lines refer to a specific component
                                                ' line of the production order. U_OWORLine is
                                                ' 1-based, so a value of 3 becomes BaseLine 2. Other
                                                ' lines are posted as a completion of the order.
                                                If Trim(DBS_Line.GetValue("U_IsByPro", i)) = "Y" _
                                                    AndAlso Trim(DBS_Line.GetValue("U_OWORLine", i)) <> "" Then
                                                    oRt.Lines.BaseLine = CInt(DBS_Line.GetValue("U_OWORLine", i)) - 1

                                                Else
                                                    oRt.Lines.TransactionType = SAPbobsCOM.BoTransactionTypeEnum.botrntComplete
                                                End If

                                                ' Batch-managed items receive one batch entry per
                                                ' SJ_BatchSelect row of this line. A null item code
                                                ' is replaced by 0 before the check.
                                                If Item_IsManBtchNum(Trim(IIf(IsDBNull(DBS_Line.GetValue("U_ItemCode", i)), 0, DBS_Line.GetValue("U_ItemCode", i)))) Then
                                                    Dim Rs1, RsSub1 As SAPbobsCOM.Recordset
                                                    Dim Batch As String
                                                    Dim BatchQty As Double
                                                    '-------------------------------
                                                    searchSql = " select DistNumber,t1.Quantity-isnull(t1.ChkQty,0) ChkQty from SJ_BatchSelect t1 where DocType='SJ_INVC' and  DocEntry = '" & _
                                                        Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'  and LineId = '" & Replace(Trim(DBS_Line.GetValue("LineId", i)), "'", "''") & "' "
                                                    ' The first receipt line uses Quantity minus ChkQty
                                                    ' for each batch. For example, a batch with Quantity
                                                    ' 60 and ChkQty 5 contributes 55.
                                                    Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                                    If Matrix_Rec.Length > 0 Then
                                                        For PO_J = 0 To Matrix_Rec.Length - 1
                                                            oRt.Lines.BatchNumbers.AddmisionDate = Now
                                                            oRt.Lines.BatchNumbers.BatchNumber = Matrix_Rec(PO_J)("DistNumber")
                                                            oRt.Lines.BatchNumbers.Quantity = Matrix_Rec(PO_J)("ChkQty")
                                                            oRt.Lines.BatchNumbers.Add()
                                                        Next
                                                    End If
                                                Else
                                                    '判断是否启用仓库库位，即BinActivat是否为Y
                                                    If If_WarehouseBinActivat(Trim(DBS_Line.GetValue("U_Warehouse", i)), "") Then
                                                        ' Only items that are not batch-managed get a bin
                                                        ' allocation, and only when the warehouse has bins
                                                        ' active. A single allocation for the full quantity
                                                        ' is written to the bin that
                                                        ' Get_BinAbsEntryByLocation resolves from
                                                        ' U_Location.
                                                        oRt.Lines.BinAllocations.SetCurrentLine(0)
                                                        oRt.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                        oRt.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                        oRt.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(DBS_Line.GetValue("U_Location", i)), "")
                                                        oRt.Lines.BinAllocations.Quantity = IIf(IsDBNull(DBS_Line.GetValue("U_InQty", i)), 0, DBS_Line.GetValue("U_InQty", i))
                                                        oRt.Lines.BinAllocations.Add()
                                                    End If
                                                End If

                                                oRt.Lines.Add()

                                            End If
                                            ' The remainder line exists only when the submitted
                                            ' quantity exceeds the received quantity. Zero or
                                            ' negative differences add nothing.
                                            If CDbl(DBS_Line.GetValue("U_ChkQty", i)) - CDbl(DBS_Line.GetValue("U_InQty", i)) > 0 Then


                                                oRt.Lines.BaseEntry = RecordSet(0)("DocEntry")
                                                oRt.Lines.Quantity = CDbl(DBS_Line.GetValue("U_ChkQty", i)) - CDbl(DBS_Line.GetValue("U_InQty", i))
                                                ' The remainder goes to the warehouse in U_MWhsCode
                                                ' and, for bin-activated warehouses, to the bin
                                                ' resolved from U_MLocation, instead of the main
                                                ' warehouse and location.
                                                oRt.Lines.WarehouseCode = Trim(DBS_Line.GetValue("U_MWhsCode", i))

                                                oRt.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(DBS_Head.GetValue("DocEntry", 0))
                                                oRt.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(DBS_Line.GetValue("LineId", i))
                                                oRt.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(DBS_Head.GetValue("DocNum", 0))
                                                oRt.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_INVC"
                                                If Trim(DBS_Line.GetValue("U_IsByPro", i)) = "Y" _
                                                    AndAlso Trim(DBS_Line.GetValue("U_OWORLine", i)) <> "" Then
                                                    oRt.Lines.BaseLine = CInt(DBS_Line.GetValue("U_OWORLine", i)) - 1

                                                Else
                                                    oRt.Lines.TransactionType = SAPbobsCOM.BoTransactionTypeEnum.botrntComplete
                                                End If

                                                If Item_IsManBtchNum(Trim(IIf(IsDBNull(DBS_Line.GetValue("U_ItemCode", i)), 0, DBS_Line.GetValue("U_ItemCode", i)))) Then
                                                    Dim Rs1, RsSub1 As SAPbobsCOM.Recordset
                                                    Dim Batch As String
                                                    Dim BatchQty As Double
                                                    '-------------------------------
                                                    searchSql = " select DistNumber,ChkQty from SJ_BatchSelect where DocType='SJ_INVC' and  DocEntry = '" & _
                                                        Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'  and LineId = '" & Replace(Trim(DBS_Line.GetValue("LineId", i)), "'", "''") & "' "
                                                    ' For the remainder line each batch contributes its
                                                    ' ChkQty, the counterpart of the Quantity minus
                                                    ' ChkQty used on the first receipt line.
                                                    Matrix_Rec = Get_DataRow(searchSql, Connection, "")
                                                    If Matrix_Rec.Length > 0 Then
                                                        For PO_J = 0 To Matrix_Rec.Length - 1
                                                            oRt.Lines.BatchNumbers.AddmisionDate = Now
                                                            oRt.Lines.BatchNumbers.BatchNumber = Matrix_Rec(PO_J)("DistNumber")
                                                            oRt.Lines.BatchNumbers.Quantity = Matrix_Rec(PO_J)("ChkQty")
                                                            oRt.Lines.BatchNumbers.Add()
                                                        Next
                                                    End If
                                                Else
                                                    '判断是否启用仓库库位，即BinActivat是否为Y
                                                    If If_WarehouseBinActivat(Trim(DBS_Line.GetValue("U_MWhsCode", i)), "") Then
                                                        oRt.Lines.BinAllocations.SetCurrentLine(0)
                                                        oRt.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                        oRt.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                        oRt.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(DBS_Line.GetValue("U_MLocation", i)), "")
                                                        oRt.Lines.BinAllocations.Quantity = DBS_Line.GetValue("U_ChkQty", i) - DBS_Line.GetValue("U_InQty", i)
                                                        oRt.Lines.BinAllocations.Add()
                                                    End If
                                                End If
                                                oRt.Lines.Add()
                                            End If
                                            ' The line's LineId is added to a comma-separated list
                                            ' of posted lines, which is used later to flag them in
                                            ' @SJ_INVC1.
                                            DOGuid = DOGuid & Trim(DBS_Line.GetValue("LineId", i)) & ","
                                            HasLine = True
                                        End If
                                    End If
                                Next
                                DOGuid = "(" & DOGuid & "'')"
                                If HasLine = True Then

                                    ' A non-zero return from Add means the DI API rejected the
                                    ' document. Its last error text is shown, and no line is
                                    ' flagged.
                                    If oRt.Add() <> 0 Then
                                        Dim errCom As Integer
                                        Dim errMsg As String = ""

                                        SboCompany.GetLastError(errCom, errMsg)
                                        Dim mgs As String = ""
                                        SboApplication.SetStatusBarMessage(errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Else
                                        Dim DocNum1 As Integer = 0
                                        ' GetNewObjectCode returns the key of the document just
                                        ' added. Each posted line is flagged U_IsCreate = Y and
                                        ' records that key in U_STDoc.
                                        SboCompany.GetNewObjectCode(DocNum1)
                                        searchSql = " update [@SJ_INVC1] set U_IsCreate = N'Y',U_STDoc = N'" & DocNum1 & "' where   docentry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId in " & DOGuid & " "
                                        PublicClass.PublicFun.RecordSet(searchSql, Connection, "")

                                        searchSql = "IF EXISTS(SELECT TOP 1 1  FROM [@SJ_INVC1] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' AND ISNULL(U_IsCreate,'N') <> N'N')  " & vbLf & _
                                                     "SELECT 'TRUE'  " & vbLf & _
                                                     "ELSE  " & vbLf & _
                                                     "SELECT 'FALSE' "
                                        ' The header is marked Y (fully received) once no line
                                        ' with U_IsCreate N remains, where a null counts as N.
                                        searchSql = "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_INVC1] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' AND ISNULL(U_IsCreate,'N') = N'N') " & vbLf & _
                                                     "UPDATE [@SJ_INVC] SET U_Status = 'Y' WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                        PublicClass.PublicFun.RecordSet(searchSql, Connection, "")

                                        Call SboApplication.MessageBox("生产收货完成！", 1, "Ok", "", "")

                                    End If
                                Else
                                    ' When no line qualified, no document is posted. The same flag
                                    ' and header-status updates still run with the list "('')".
                                    searchSql = " update [@SJ_INVC1] set U_IsCreate = N'Y' where   docentry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId in " & DOGuid & " "
                                    PublicClass.PublicFun.RecordSet(searchSql, Connection, "")

                                    searchSql = "IF EXISTS(SELECT TOP 1 1  FROM [@SJ_INVC1] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' AND ISNULL(U_IsCreate,'N') <> N'N')  " & vbLf & _
                                                 "SELECT 'TRUE'  " & vbLf & _
                                                 "ELSE  " & vbLf & _
                                                 "SELECT 'FALSE' "
                                    searchSql = "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_INVC1] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' AND ISNULL(U_IsCreate,'N') = N'N') " & vbLf & _
                                                    "UPDATE [@SJ_INVC] SET U_Status = 'Y' WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                    PublicClass.PublicFun.RecordSet(searchSql, Connection, "")
                                    Call SboApplication.MessageBox("生产收货完成！", 1, "Ok", "", "")
                                End If
                                Finally
                                ' Always releases the DI connection, even after a rejected posting
                                ' or an exception, and requests garbage collection so the COM
                                ' objects are freed.
                                If SboCompany.Connected Then SboCompany.Disconnect()
                                SboCompany = Nothing

                                System.GC.Collect()
                                End Try
                                ' Reloads the document to show the new flags: the form switches to
                                ' Find mode, the DocNum is typed in, and button 1 is clicked to
                                ' run the search. WL_XL takes focus so that DocNum can be disabled
                                ' again.
                                Dim FORMDOCNUM As String = oForm.Items.Item("DocNum").Specific.string
                                oForm.Freeze(True)
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oForm.Items.Item("DocNum").Enabled = True
                                oForm.Items.Item("DocNum").Specific.string = FORMDOCNUM
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Items.Item("DocNum").Enabled = False
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Freeze(False)
                            End If

                        ElseIf pVal.ItemUID = "Mat1" Then
                            Dim oMatrix As SAPbouiCOM.Matrix
                            Dim searchSql As String
                            Dim buttonPressed As Integer
                            Dim val1 As String

                            oMatrix = oForm.Items.Item("Mat1").Specific

                            ' Only clicks on a real visible row (1 to VisualRowCount) are passed
                            ' to Item_Click_MatrixRow. Header clicks arrive with row 0.
                            If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                                Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                            End If
                        End If
                    End If
                    If pVal.BeforeAction = True Then
                        ' Before an add or update is executed, Menu_Del_MatErrRow is applied to
                        ' Mat1 against @SJ_INVC1 and U_ItemCode. Then, if a single visible row
                        ' remains and it has no item code, the save is cancelled.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Menu_Del_MatErrRow("Mat1", "@SJ_INVC1", oForm, "U_ItemCode", "", "", "")
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            If oMatrix.VisualRowCount = 1 Then
                                If oMatrix.Columns.Item("ItemCode").Cells.Item(1).Specific.String = "" Then
                                    Call SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                        End If

                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add the form stays in Add mode, and Set_FormData puts
                    ' back the default date, user and field states for the next document.
                    If pVal.BeforeAction = False And pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Call Set_FormData(oForm)
                    End If
            End Select

        Catch ex As Exception
            ' Any uncaught exception from the cases above is shown as a status-bar error with its
            ' full text, so the event returns normally to SAP.
            Call SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles standard menu commands for the active form, which is assumed to contain Mat1. The
    ''' code acts on navigation, Add and Find after the action, and on delete-row and cancel before
    ''' it.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oKey As String
        '----------------------------------------------------------------
        '--- Menu Event ---
        '----------------------------------------------------------------
        oForm = SboApplication.Forms.ActiveForm
        oMatrix = oForm.Items.Item("Mat1").Specific

        ' Menus 1288 to 1291 move between records. After a move, both Add (1282) and Find (1281)
        ' are re-enabled.
        If ((pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False) Then
            Try
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            Catch ex As Exception

            End Try
        ElseIf (pVal.MenuUID = "1282" And pVal.BeforeAction = False) Then
            ' After switching to Add, the Add menu is disabled. Unless the form is in Find mode,
            ' DocNum and Status are locked and Set_FormData fills in the defaults for a new
            ' document.
            Try
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Select Case oForm.Mode
                    Case SAPbouiCOM.BoFormMode.fm_FIND_MODE

                    Case Else
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("Status").Enabled = False
                        Call Set_FormData(oForm)
                End Select
            Catch ex As Exception

            End Try


        ElseIf (pVal.MenuUID = "1281" And pVal.BeforeAction = False) Then
            ' After switching to Find, DocNum, Status and PrtDate become editable so they can be
            ' used as search criteria. WL_XL is given focus first.
            Try
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)

                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = True
                    oForm.Items.Item("Status").Enabled = True
                    oForm.Items.Item("PrtDate").Enabled = True
                End If
            Catch ex As Exception

            End Try

        ElseIf (pVal.MenuUID = "1292" And pVal.BeforeAction = False) Then
            '添加明细行
            oForm = SboApplication.Forms.ActiveForm
            ' Menu 1292 adds a matrix row through Menu_Add_MatrixRow, keyed on DetePro, with no
            ' data-source table name passed.
            Call Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro", "")
        ElseIf pVal.MenuUID = "1293" Then
            ' Deleting a row is allowed only in Add mode and only after the user confirms.
            ' Refusing or answering No cancels the standard delete.
            If pVal.BeforeAction = True Then
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Call SboApplication.SetStatusBarMessage("仅允许在添加模式执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                Else
                    If Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    Else
                        BubbleEvent = False
                    End If
                End If

            End If
        ElseIf pVal.MenuUID = "1284" Then

            Dim sqlStr As String = ""
            ' Menu 1284 is taken over by this code. A user-triggered event (InnerEvent False) has
            ' BubbleEvent cleared, so SAP's own cancel never runs; the document is cancelled only
            ' by the updates below.
            If pVal.InnerEvent = False Then
                BubbleEvent = False
            End If
            If pVal.BeforeAction = True Then
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    Call SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If

                ' A document that already has U_Status C cannot be cancelled again.
                sqlStr = "SELECT TOP 1 DocEntry FROM [@SJ_INVC] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' AND U_Status = 'C'"
                RecordSet = Get_DataRow(sqlStr, Connection, "")
                If RecordSet.Length > 0 Then
                    Call SboApplication.SetStatusBarMessage("当单据已经取消，不能重复操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If

                If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消改单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    Try

                        oForm.Freeze(True)
                        Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                        Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                        ' Recomputes OWOR.U_FQty for every production order referenced by this
                        ' document. It sums U_CheckQty over all @SJ_INVC lines for that order.
                        ' Lines of this document and of cancelled documents count 0. A created
                        ' line that was returned counts U_InQty, and any other line counts
                        ' U_ChkQty. Example: 50 on this document and an open 30 elsewhere give 30.
                        sqlStr = "update OWOR set U_FQty = t2.U_ChkQty " & vbLf & _
                                    "	from OWOR t1 Right  join 	 " & vbLf & _
                                    "		(	select CasT(t1.U_OWORNO as nvarchar(10)) Doc, Sum(U_CheckQty) U_ChkQty from " & vbLf & _
                                    "			(select	t0.DocEntry,t1.LineId,t1.U_OWORNO, " & vbLf & _
                                    "								case when t0.DocEntry = '" & Replace(DocEntry, "'", "''") & "'  then 0 else case when t0.U_Status = 'C' then 0  " & vbLf & _
                                    "										else  " & vbLf & _
                                    "										case when isnull(U_IsCreate,'Y') = 'Y'  " & vbLf & _
                                    "												and ((isnull(t1.U_FResult,'Y') = 'Y' and t1.U_LQty >0 and isnull(t1.U_IsReturn,'N')='Y')  " & vbLf & _
                                    "													or (isnull(t1.U_FResult,'Y') = 'N' and isnull(t1.U_IsReturn,'N')='Y')) " & vbLf & _
                                    "												then t1.U_InQty " & vbLf & _
                                    "												else t1.U_ChkQty " & vbLf & _
                                    "												end  " & vbLf & _
                                    "										end end as U_CheckQty " & vbLf & _
                                    "						from [@SJ_INVC] T0 inner join [@SJ_INVC1] t1 on t0.DocEntry = t1.DocEntry " & vbLf & _
                                    "						where CasT(U_OWORNO as nvarchar(10)) " & vbLf & _
                                    "							in (	select CasT(U_OWORNO as nvarchar(10)) " & vbLf & _
                                    "									from [@SJ_INVC1] " & vbLf & _
                                    "									where DocEntry = '" & Replace(DocEntry, "'", "''") & "'  AND U_OWORNO IS NOT NULL AND U_OWORNO <> '' " & vbLf & _
                                    "									) " & vbLf & _
                                    "			) t1  " & vbLf & _
                                    "			group by CasT(t1.U_OWORNO as nvarchar(10)) " & vbLf & _
                                    "		) T2  " & vbLf & _
                                    "		on CasT(t1.DocEntry  as nvarchar(10)) = t2.Doc "

                        ' The header is marked C in the same batch, after the production-order
                        ' update.
                        sqlStr = sqlStr & " UPDATE [@SJ_INVC]  SET U_Status = 'C' WHERE DocNum = '" & Replace(DocNum, "'", "''") & "'"

                        PublicClass.PublicFun.RecordSet(sqlStr, Connection, "")
                        ' The cancelled document is reloaded by finding it by DocNum, and a status
                        ' message confirms. If an error occurs, the user is asked to check the
                        ' outcome, because part of the SQL may already have run.
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Specific.string = DocNum
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Call SboApplication.SetStatusBarMessage("取消单据成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                    Catch ex As Exception
                        Call SboApplication.SetStatusBarMessage("取消单据出现错误，请核对取消结果!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Finally

                        oForm.Freeze(False)
                    End Try
                Else
                    BubbleEvent = False

                End If
            Else

            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives the print layout the current document's DocEntry as its key, read from the active
    ''' form.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim val1, val2, val3 As String
        oForm = SboApplication.Forms.ActiveForm
        val1 = Trim(oForm.Items.Item("DocEntry").Specific.String)
        BOInfo.LayoutKey = val1
    End Sub

    ''' <summary>
    ''' Creates and shows a new form from the named XML resource before the menu action runs. Users
    ''' who are neither super users nor holders of the F right for MMS_PRDC get a form restricted to
    ''' OK mode with only view and find allowed.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        If pVal.BeforeAction = True Then

            Dim oForm As SAPbouiCOM.Form


            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")

            ' Super users keep the form's default supported modes. Only other users are checked
            ' against Get_FormRight.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("MMS_PRDC", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else

            End If
            ' Defaults are applied before the form becomes visible, and the form is given report
            ' type A010 for printing.
            Call Set_FormData(oForm)
            oForm.ReportType = "A010"
            oForm.Visible = True
        End If
    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim Nowdate, NowUser As String
        Dim sqlstr As String = ""
        Nowdate = Get_NowDate(Connection)
        NowUser = SboApplication.Company.UserName
        Try
            oForm.Freeze(True)
            'DefaultSet
            Call Set_ItemValue_DBS("U_DocDate", oForm, Nowdate, "@SJ_INVC", "WL_XL")
            Call Set_ItemValue_DBS("U_DocUser", oForm, NowUser, "@SJ_INVC", "WL_XL")
            ' PrtDate is written with the numeric value 0, which the edit text receives as text.
            oForm.Items.Item("PrtDate").Specific.String = 0
            ' Clicking F1 selects the first folder tab, and PaneLevel 1 makes its items visible,
            ' so a new document always opens on pane 1.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.PaneLevel = 1
            oForm.Items.Item("Mat1").Enabled = True

            oForm.Items.Item("ClaimDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            Call Set_ItemStatus(oForm)

        Catch ex As Exception
        Finally
            oForm.Freeze(False)

        End Try
    End Sub

    ''' <summary>
    ''' Applies field access for the current mode. The Create button follows the user's permission
    ''' flag, and the other header fields are locked or unlocked depending on whether the form is in
    ''' Add mode. Errors are swallowed, so a missing item leaves the remaining fields unchanged.
    ''' </summary>
    Private Sub Set_ItemStatus(ByVal oForm As SAPbouiCOM.Form, Optional ByVal i As Integer = -1)
        Dim Nowdate, NowUser As String
        Dim sqlstr As String = ""
        Nowdate = Get_NowDate(Connection)
        NowUser = SboApplication.Company.UserName
        Try
            ' The flag is read from the OUSR user field U_ProStor for sSysUserName, with null
            ' treated as N. Create is enabled only for Y. When no user row is found, the button
            ' keeps its current state.
            sqlstr = "SELECT ISNULL(U_ProStor,'N') FROM OUSR WHERE USER_CODE = N'" & Replace(Trim(sSysUserName), "'", "''") & "' "
            RecordSet = Get_DataRow(sqlstr, Connection, "")
            If RecordSet.Length > 0 Then
                If Trim(RecordSet(0)(0)) = "Y" Then
                    oForm.Items.Item("Create").Enabled = True
                Else
                    oForm.Items.Item("Create").Enabled = False
                End If
            End If

            ' In Add mode the claim date and time and the document date can be edited. In every
            ' other mode they are locked, and PrtDate stays editable in both.
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                oForm.Items.Item("Type").Enabled = False
                oForm.Items.Item("ClaimDate").Enabled = True
                oForm.Items.Item("ClaimTime").Enabled = True
                oForm.Items.Item("DocNum").Enabled = False
                oForm.Items.Item("Status").Enabled = False
                oForm.Items.Item("PrtDate").Enabled = True
                oForm.Items.Item("DocDate").Enabled = True
                oForm.Items.Item("DocUser").Enabled = False
            Else

                oForm.Items.Item("Type").Enabled = False
                oForm.Items.Item("ClaimDate").Enabled = False
                oForm.Items.Item("ClaimTime").Enabled = False
                oForm.Items.Item("DocNum").Enabled = False
                oForm.Items.Item("Status").Enabled = False
                oForm.Items.Item("DocDate").Enabled = False
                oForm.Items.Item("DocUser").Enabled = False
                oForm.Items.Item("PrtDate").Enabled = True
            End If


        Catch ex As Exception
        Finally


        End Try
    End Sub
End Class
End Namespace
