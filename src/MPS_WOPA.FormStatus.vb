' Sets the state of a SAP Business One form that holds two matrices, "Mat1" and "Mat2", with Mat2
' tied to the @SJ_MMSWOPAT data source. It locks and colours Mat2 rows by approval and cancel
' flags, switches two row menu entries on or off, and keeps chosen columns read-only. It also
' opens another form from XML and searches it for a document, and it removes matrix rows that
' match key values. SetMatrixStatus and SetItemStatus freeze the form and unfreeze it in Finally,
' so an error does not leave it frozen.
Namespace MMS
Partial Public Class MPS_WOPA
    Inherits BaseForm

#Region "Method"
    ''' <summary>
    ''' Runs one query to see whether the document is approved or cancelled. If so, Mat1 is disabled
    ''' and each Mat2 row is locked or unlocked by its own flags; if not, both matrices and every
    ''' row are made editable with the default font colour.
    ''' </summary>
    Private Sub SetMatrixStatus(oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        Dim sSql As String
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        Dim oDBDataSource_ As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")

        Try
            ' Moves focus to WL_XL first, because an item that has focus cannot be disabled, and
            ' Mat1 may be disabled below.
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' Single quotes in the DocNum text are doubled so the value stays one SQL string
            ' literal; the text is compared against DocEntry.
            sSql = "Select 1 From [@SJ_MMSWOPAT] t1 Where t1.DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") _
                    & "' and (t1.U_IsApp = N'Y' or t1.U_IsCancel = N'Y')"

            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
            ' Any returned row means the header is approved or cancelled.
            If ((GlobalObject.RecordSet.Length > 0)) Then
                oForm.Items.Item("Mat1").Enabled = False
                If (oMat2.VisualRowCount > 0) Then
                    For index As Integer = 1 To (oMat2.RowCount)
                        ' Matrix rows start at 1 and data source records at 0, hence index - 1;
                        ' this needs the record order to match the matrix rows.
                        If (Trim$(oDBDataSource_.GetValue("U_IsApp", index - 1)) = "Y") Then
                            oMat2.CommonSetting.SetRowEditable(index, False)
                        Else
                            oMat2.CommonSetting.SetRowEditable(index, True)
                        End If
                        If (Trim$(oDBDataSource_.GetValue("U_IsCancel", index - 1)) = "Y") Then
                            ' 红色
                            oMat2.CommonSetting.SetRowFontColor(index, 8421631)
                        Else
                            ' -1 sets the row back to the default font colour.
                            oMat2.CommonSetting.SetRowFontColor(index, -1)
                        End If
                    Next
                End If
            Else
                oForm.Items.Item("Mat1").Enabled = True
                oForm.Items.Item("Mat2").Enabled = True
                If (oMat2.VisualRowCount > 0) Then
                    For index As Integer = 1 To (oMat2.RowCount)
                        oMat2.CommonSetting.SetRowEditable(index, True)
                        oMat2.CommonSetting.SetRowFontColor(index, -1)
                    Next
                Else
                    oMat2.CommonSetting.SetRowEditable(0, True)
                End If
            End If

        Catch ex As Exception
        Finally
            ' Column 0 stays read-only on every path, even after a swallowed exception.
            oMat2.Columns.Item(0).Editable = False
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the InsertRow and CancelRow entries under menu "1280" on or off. An entry that does
    ''' not exist is skipped, and errors are ignored.
    ''' </summary>
    Private Sub SetMenuStatus(bBoolean As Boolean)

        Try
            Dim oSubMenus As SAPbouiCOM.Menus
            Dim oMenuItem As SAPbouiCOM.MenuItem
            oMenuItem = GlobalObject.SboApplication.Menus.Item("1280") 'Menus
            oSubMenus = oMenuItem.SubMenus

            If oSubMenus.Exists("InsertRow") Then
                oSubMenus.Item("InsertRow").Enabled = bBoolean
            End If
            If oSubMenus.Exists("CancelRow") Then
                oSubMenus.Item("CancelRow").Enabled = bBoolean
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Enables or disables both matrices. When enabling, the listed Mat2 columns are set read-only,
    ''' so only the other columns can be edited; when disabling, column settings are left as they
    ''' are.
    ''' </summary>
    Private Sub SetItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            Dim oMat2 As SAPbouiCOM.Matrix
            oMat2 = oForm.Items.Item("Mat2").Specific
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Mat1").Enabled = bBoolean
            oForm.Items.Item("Mat2").Enabled = bBoolean

            If bBoolean Then
                oMat2.Columns.Item("SalesDoc").Editable = False
                oMat2.Columns.Item("SalesLine").Editable = False
                oMat2.Columns.Item("OWORNO").Editable = False
                oMat2.Columns.Item("DEPTNO").Editable = False
                oMat2.Columns.Item("ItemCode").Editable = False
                oMat2.Columns.Item("ItemName").Editable = False
                oMat2.Columns.Item("BOM").Editable = False
                oMat2.Columns.Item("PerDoc").Editable = False
                oMat2.Columns.Item("Rout").Editable = False
                oMat2.Columns.Item("RTName").Editable = False
                oMat2.Columns.Item("DTL010").Editable = False
                oMat2.Columns.Item("PO").Editable = False
                oMat2.Columns.Item("QTY").Editable = False
                oMat2.Columns.Item("DocDate").Editable = False
                oMat2.Columns.Item("FinDate").Editable = False
                oMat2.Columns.Item("IsCancel").Editable = False
            End If
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads form XML from the stream and gives it a unique id by adding a FormCount suffix, then
    ''' increments FormCount. For example, uid "X" with FormCount 3 opens as "X_3", and FormCount
    ''' becomes 4, so the next copy does not clash.
    ''' </summary>
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As System.IO.Stream, ByVal sDoc As String,
                           ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional sItemUID As String = "DocEntry")

        Dim oForm As SAPbouiCOM.Form
        Dim sFormUniqueID As String

        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlStr As String

        Dim objStreamReader As New IO.StreamReader(FileStream)
        xmlStr = objStreamReader.ReadToEnd()

        xmlDoc.LoadXml(xmlStr)

        sFormUniqueID = xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sFormUniqueID
        FormCount = FormCount + 1

        SBO_Application.LoadBatchActions(xmlDoc.InnerXml)

        oForm = SBO_Application.Forms.Item(sFormUniqueID)
        oForm.Freeze(True)
        '2007
        If SBO_Application.Forms.ActiveForm IsNot Nothing Then

            If SBO_Application.Forms.ActiveForm.UniqueID = sFormUniqueID Then

            Else

            End If
        End If
        '2007

        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        ' In find mode the key field is enabled so sDoc can be entered, item "1" runs the search,
        ' and the field is then disabled so the key cannot be edited.
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        oForm.Freeze(False)
        oForm.Visible = True

    End Sub

    ''' <summary>
    ''' Removes the records of sTableID whose sKeyCode equals sKeyValue, also requiring sKeyCode2 to
    ''' equal sKeyValue2 when sKeyCode2 is not empty.
    ''' </summary>
    Private Sub Menu_Del_MatErrRow(sMatridID As String, sTableID As String, oForm As SAPbouiCOM.Form, sKeyCode As String, Optional sKeyValue As Object = "", Optional sKeyCode2 As Object = "", Optional sKeyValue2 As Object = "")
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBDataSource_ As SAPbouiCOM.DBDataSource
        oMatrix = oForm.Items.Item(sMatridID).Specific
        oDBDataSource_ = oForm.DataSources.DBDataSources.Item(sTableID)

        ' Flushes first so unsaved matrix edits are in the data source before records are removed;
        ' otherwise LoadFromDataSource would drop them.
        oMatrix.FlushToDataSource()
        If Not oDBDataSource_.Size < 0 Then
            ' Walks backward because RemoveRecord shifts later records down. With 3 records,
            ' removing record 1 moves record 2 into slot 1, which has already been checked.
            For iRowIndex_ As Integer = oDBDataSource_.Size - 1 To 0 Step -1
                If oDBDataSource_.GetValue(sKeyCode, iRowIndex_) = sKeyValue Then
                    If sKeyCode2 <> "" Then
                        If oDBDataSource_.GetValue(sKeyCode2, iRowIndex_) = sKeyValue2 Then
                            oDBDataSource_.RemoveRecord(iRowIndex_)
                        End If
                    ElseIf sKeyCode2 = "" Then
                        oDBDataSource_.RemoveRecord(iRowIndex_)
                    End If
                End If
            Next
        End If

        ' Reloads the matrix so it shows the remaining records.
        oMatrix.LoadFromDataSource()
        Return
    End Sub
#End Region
End Class
End Namespace
