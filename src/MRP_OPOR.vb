' Handles item events on an order form whose line matrix is item 38. Double-clicking a line's item
' code or description opens a delivery-date form, built from an embedded XML resource, for that
' order line. If a [@SJ_ORDR] record already exists for the header number and line number, that
' record is opened. Otherwise a new form is pre-filled from the header, the line and a POR1/OPOR
' date lookup. Form_ModuleHas and Module_FormModuleHas link the two forms, and while the link
' exists the parent form cancels its own events and brings the child forward.
Imports PublicClass

Namespace MMS
Public Class MRP_OPOR
    Inherits BaseForm

    Public sUpdateStr As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        ' Form_ModuleHas maps a parent form UID to the child form opened from it. While an entry
        ' exists, every item event on the parent is cancelled and the child is selected instead.
        ' This also keeps the code below from adding a second entry, which Dictionary.Add would
        ' reject as a duplicate key.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
            Exit Sub
        End If

        Dim FormUID1, Query, Message, sql1, ItemCode, ItemType As String
        Dim Rate As Decimal
        Dim RecordSet As System.Data.DataRow()
        Dim RecordSet1 As System.Data.DataRow()
        Dim FormType, FromSource As String
        Dim MTX_Str As String
        Dim oSubForm As SAPbouiCOM.Form
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Reacts only in the after-action pass of a double-click on the line matrix.
                    If pVal.ItemUID = "38" And pVal.BeforeAction = False Then
                        Dim ShipCode, sDocEntry, sLineNum, ItemCode1, ItemName1, sQty, sCardCode, sCardName, sDocDate, sShipDate As String
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("38").Specific

                        If oMatrix.VisualRowCount > 0 Then
                            ' Only the item code column 1 and the description column 3 open the
                            ' child form. The row must lie between 1 and VisualRowCount and must
                            ' have a non-empty item code, so blank rows do nothing.
                            If pVal.ColUID = "1" OrElse pVal.ColUID = "3" Then
                                If pVal.Row > 0 AndAlso pVal.Row <= oMatrix.VisualRowCount Then
                                    If Trim(oMatrix.Columns.Item("1").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                        ' OK mode means the document is saved and unchanged, which
                                        ' matters because the child form is keyed to stored header
                                        ' and line values.
                                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            Exit Sub
                                        End If
                                        ' Header item 8 is stored as U_DocEntry and is also
                                        ' compared with OPOR.DocNum in the date query, so both
                                        ' uses take the same displayed number.
                                        sDocEntry = Trim(oForm.Items.Item("8").Specific.string)
                                        sLineNum = Trim(oMatrix.Columns.Item("U_LineNum").Cells.Item(pVal.Row).Specific.string)
                                        ItemCode1 = Trim(oMatrix.Columns.Item("1").Cells.Item(pVal.Row).Specific.string)
                                        ItemName1 = Trim(oMatrix.Columns.Item("3").Cells.Item(pVal.Row).Specific.string)
                                        sQty = Trim(oMatrix.Columns.Item("11").Cells.Item(pVal.Row).Specific.string)
                                        sCardCode = Trim(oForm.Items.Item("4").Specific.string)
                                        sCardName = Trim(oForm.Items.Item("54").Specific.string)

                                        ' Dates come back as yyyymmdd text (CONVERT style 112),
                                        ' which is the date format DBDataSource.SetValue takes.
                                        ' Column 0 is treated as the 1-based row position, so row
                                        ' 3 matches VisOrder 2. Quotes are doubled so each value
                                        ' stays inside its SQL literal.
                                        sql1 = " select convert(nvarchar(10),t0.ShipDate,112) ShipDate,convert(nvarchar(10),t1.DocDate,112) DocDate " & vbLf &
                                               " from POR1 t0 left join OPOR t1 on t0.DocEntry=t1.DocEntry  " & vbLf &
                                               " where t1.DocNum='" & Replace(Trim(oForm.Items.Item("8").Specific.string), "'", "''") & "' and t0.VisOrder+1='" & Replace(Trim(oMatrix.Columns.Item("0").Cells.Item(pVal.Row).Specific.string), "'", "''") & "' "

                                        RecordSet1 = PublicFun.Get_DataRow(sql1, Connection, "")
                                        If RecordSet1.Length > 0 Then
                                            sShipDate = RecordSet1(0)("ShipDate")
                                            sDocDate = RecordSet1(0)("DocDate")
                                        End If

                                        ' An [@SJ_ORDR] row keyed by this header value and line
                                        ' number means the line already has a record, so it is
                                        ' reopened rather than created again.
                                        sql1 = " select DocNum from [@SJ_ORDR] where U_DocEntry = '" & Replace(sDocEntry, "'", "''") & "' and U_LineID = '" & Replace(sLineNum, "'", "''") & "' "
                                        RecordSet1 = PublicFun.Get_DataRow(sql1, Connection, "") '这个窗体已经被打开
                                        If RecordSet1.Length > 0 Then
                                            ' From here on, oForm refers to the child form, not to
                                            ' the order form that raised the event.
                                            oForm = PublicFun.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购交期设定.xml"), RecordSet1(0)(0), FormCount, "", "DocNum")


                                            ' Registers the link in both directions: parent to
                                            ' child for the block above, and child back to parent.
                                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                                            oForm.ReportType = "A001"
                                            oForm.Visible = True
                                        Else
                                            ' Freeze stops the new form from repainting while its
                                            ' data sources and matrix are filled.
                                            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购交期设定.xml"), FormCount, "")

                                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                            oForm.Freeze(True)
                                            oForm.ReportType = "A001"

                                            Dim dtb As SAPbouiCOM.DBDataSource
                                            Dim dtl As SAPbouiCOM.DBDataSource
                                            dtb = oForm.DataSources.DBDataSources.Item("@SJ_ORDR")
                                            dtl = oForm.DataSources.DBDataSources.Item("@SJ_ORDR1")
                                            ' Header row 0 receives the order's item, line key,
                                            ' business partner, dates and quantity. The dates are
                                            ' the ones read by the query above.
                                            dtb.SetValue("U_ItemCode", 0, ItemCode1)
                                            dtb.SetValue("U_ItemName", 0, ItemName1)
                                            dtb.SetValue("U_DocEntry", 0, sDocEntry)
                                            dtb.SetValue("U_LineID", 0, sLineNum)
                                            dtb.SetValue("U_CardCode", 0, sCardCode)
                                            dtb.SetValue("U_CardName", 0, sCardName)
                                            dtb.SetValue("U_DocDate", 0, sDocDate)
                                            dtb.SetValue("U_ShipDate", 0, sShipDate)
                                            dtb.SetValue("U_Qty", 0, sQty)

                                            Dim Now1 As String = PublicFun.Get_NowDate(Connection)
                                            Dim UName As String = SboApplication.Company.UserName
                                            PublicFun.Set_ItemValue_DBS("U_Date", oForm, Now1, "@SJ_ORDR", "WL_XL") '当前日期
                                            PublicFun.Set_ItemValue_DBS("U_User", oForm, UName, "@SJ_ORDR", "WL_XL") '制单人

                                            oMatrix = oForm.Items.Item("Mat1").Specific
                                            oMatrix.Clear()
                                            dtl.Clear()
                                            Dim i As Integer
                                            ' Builds one detail line carrying the ordered quantity
                                            ' and ship date. It then appends an empty record at
                                            ' dtl.Size, which is 1 at that point, so the matrix
                                            ' shows a blank second row after LoadFromDataSource.
                                            For i = 0 To 0
                                                dtl.InsertRecord(i)
                                                dtl.SetValue("U_Qty", i, sQty)
                                                dtl.SetValue("U_ShipDate", i, sShipDate)
                                            Next
                                            dtl.InsertRecord(dtl.Size)
                                            oMatrix.LoadFromDataSource()
                                            oForm.Freeze(False)
                                            oForm.Visible = True

                                        End If

                                    End If
                                End If
                            End If
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK

            End Select
        Catch ex As Exception
            ' Any failure, including a duplicate key in the link dictionaries, ends here as a
            ' status-bar error showing the full exception text.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
