' Drives an SAP Business One add-on form for the @SJ_ONQC document, with header @SJ_ONQC and lines
' @SJ_ONQC1, through its item, menu, data and layout events. Double-clicking a saved line opens a
' second form bound to @SJ_ONIR and @SJ_ONIR1. That form is prefilled with the line's item,
' quantity and batch, a sample size computed by SQL from @SJ_PUCJ rules, and check items taken
' from @SJ_QC0 and @SJ_QC01 templates. Parent and child forms are paired in Form_ModuleHas and
' Module_FormModuleHas, and while a parent is paired its events are cancelled and the child is
' brought forward. Other paths copy header dates into the lines, list linked records and batches
' in grids, write recheck or expiry dates to OBTN, validate before saving, and cancel a document
' by setting U_Status to 'C' in SQL.
Namespace MMS
''' <summary>
''' Each event method looks up its form again on every call (by FormUID, by the business object's
''' FormUID or as the active form), so no form reference is kept between events.
''' </summary>
Public Class SJ_ONQC
    Inherits BaseForm
    Public Shared sProCode As String
    ''' <summary>
    ''' Locks CopyFrom, DocDate, DocTime, CheckUser and the line matrix when a document shown in OK
    ''' or update mode has Status 'Y' or 'C'; for any other status or mode the items keep whatever
    ''' state they already had, because this method never enables anything.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat1").Specific
        Dim oDataSource1 As SAPbouiCOM.DBDataSource
        oDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_ONQC1")
        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
            If oForm.Items.Item("Status").Specific.selected.value = "Y" Or oForm.Items.Item("Status").Specific.selected.value = "C" Then
                oForm.Items.Item("CopyFrom").Enabled = False
                oForm.Items.Item("DocDate").Enabled = False
                oForm.Items.Item("DocTime").Enabled = False
                oForm.Items.Item("CheckUser").Enabled = False
                oForm.Items.Item("Mat1").Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Single dispatcher for every item event of the form; each branch tests BeforeAction itself,
    ''' and an exception from any branch ends in the catch at the bottom instead of propagating.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent FormUID to the UniqueID of the child form it opened
        ' (entries are added in the double-click and CopyFrom branches below); while such an entry
        ' exists, every event on the parent is cancelled and the child is selected instead, so the
        ' child behaves like a modal window.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If
        Try
            Dim oMatrix As SAPbouiCOM.Matrix
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Acts after the double-click only, and only on an ItemCode or ItemName cell
                    ' in a row within 1..VisualRowCount; rows whose ItemCode is blank are ignored.
                    If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If oMatrix.VisualRowCount > 0 And (pVal.ColUID = "ItemCode" Or pVal.ColUID = "ItemName") Then
                            If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                                If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) = "" Then Exit Sub
                                ' The document must be in OK mode, so the DocEntry and LineId
                                ' copied below belong to a saved, unmodified document; otherwise a
                                ' status bar message is shown and nothing opens.
                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False) : Exit Sub


                                Dim sSourceDoc, sSourceDocEntry, sItemCode, sItemName As String
                                Dim PoQty As Double
                                sSourceDoc = ""
                                sSourceDocEntry = ""
                                sItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                                sItemName = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                                ' ChkQty is converted straight from the cell text, so text that is
                                ' not a number makes CType throw, and the outer catch reports it.
                                PoQty = CType(oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.string, Double)
                                Dim sChkPDoc, sChkPLine, sChkPbatch As String
                                ' These three values become U_ChkPDoc, U_ChkPLine and U_BatchNo on
                                ' the new record; U_ChkPDoc is the key the F2 pane later uses to
                                ' list the records of this document.
                                sChkPDoc = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                sChkPLine = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)
                                sChkPbatch = Trim(oMatrix.Columns.Item("BatchNo").Cells.Item(pVal.Row).Specific.string)

                                ' From here on oForm is the new record form, not the document
                                ' form, and every following write goes to its @SJ_ONIR and
                                ' @SJ_ONIR1 data sources.
                                oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.库存检验记录.xml"), FormCount, "")
                                ' Registers the pair both ways: parent to child for the check at
                                ' the top of this method, and child to parent in
                                ' Module_FormModuleHas.
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                Dim oDataSource, oDataSource1 As SAPbouiCOM.DBDataSource
                                ' The form stays frozen until the matrix is loaded at the end of
                                ' this branch.
                                oForm.Freeze(True)
                                oForm.ReportType = "A001"
                                oDataSource = oForm.DataSources.DBDataSources().Item("@SJ_ONIR")
                                oDataSource1 = oForm.DataSources.DBDataSources().Item("@SJ_ONIR1")
                                oDataSource.SetValue("U_ItemCode", 0, sItemCode)
                                oDataSource.SetValue("U_ItemName", 0, sItemName)
                                oDataSource.SetValue("U_ChkQty", 0, PoQty)
                                Dim sSQL3 As String
                                ' Computes the sample size for the quantity sent (@cjQty).
                                ' @planQty comes from the @SJ_PUCJ rule with U_From < qty <= U_To,
                                ' and @lower comes from the rule flagged U_IsLower = 'Y'. Each is
                                ' U_Lower when positive, else U_PRT percent of the quantity. The
                                ' larger of the two is returned, with NULL read as 0. Example: qty
                                ' 500, a range rule with U_Lower 0 and U_PRT 2 gives 10, and a
                                ' lower rule with U_Lower 20 gives 20, so 20 is returned.
                                sSQL3 = "declare @cjQty as numeric(18,6),  " & Chr(10) &
                        vbTab & vbTab & "@lower as numeric(18,6),   " & Chr(10) &
                        vbTab & vbTab & "@planQty as numeric(18,6)   " & Chr(10) &
                        "  " & Chr(10) &
                        "set @cjQty = " & PoQty & "   " & Chr(10) &
                        "   " & Chr(10) &
                        "select top 1 @planQty = case when isnull(U_Lower,0) >0 then  isnull(U_Lower,0) else isnull(U_PRT,0)*@cjQty/100.00 end  " & Chr(10) &
                        "from [@SJ_PUCJ] t0    " & Chr(10) &
                        "where t0.U_From < @cjQty and t0.U_To >= @cjQty   " & Chr(10) &
                        "   " & Chr(10) &
                        "select top 1 @lower = case when isnull(U_Lower,0) >0 then  isnull(U_Lower,0) else isnull(U_PRT,0)*@cjQty/100.00 end  " & Chr(10) &
                        "from [@SJ_PUCJ] t0   " & Chr(10) &
                        "where U_IsLower = 'Y'   " & Chr(10) &
                        "   " & Chr(10) &
                        "if isnull(@planQty,0) >= isnull(@lower,0)   " & Chr(10) &
                        "select isnull(@planQty,0)   " & Chr(10) &
                        "else   " & Chr(10) &
                        "select isnull(@lower,0)  "
                                Dim oRs() As DataRow
                                oRs = PublicClass.PublicFun.Get_DataRow(sSQL3, Connection, "")
                                ' Sample size and good quantity are always set to the same value.
                                ' A missing or zero rule result falls back to the full quantity
                                ' sent, and a result above that quantity is capped at it. With 500
                                ' sent and a result of 20, both become 20; with 15 sent and a
                                ' result of 20, both become 15.
                                If oRs.Length > 0 Then
                                    If oRs(0).item(0) = 0 Then
                                        SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        oDataSource.SetValue("U_SQty", 0, PoQty)
                                        oDataSource.SetValue("U_GoodQty", 0, PoQty)
                                    Else
                                        If PoQty < CDbl(oRs(0).item(0)) Then
                                            oDataSource.SetValue("U_SQty", 0, PoQty)
                                            oDataSource.SetValue("U_GoodQty", 0, PoQty)
                                        Else
                                            oDataSource.SetValue("U_SQty", 0, CDbl(oRs(0).item(0)))
                                            oDataSource.SetValue("U_GoodQty", 0, CDbl(oRs(0).item(0)))
                                        End If
                                    End If
                                Else
                                    SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oDataSource.SetValue("U_SQty", 0, PoQty)
                                    oDataSource.SetValue("U_GoodQty", 0, PoQty)
                                End If
                                ' A new record starts as fully passed, with pass rate 100 and good
                                ' quantity equal to the sample size, while U_ComQty takes the
                                ' whole quantity sent.
                                oDataSource.SetValue("U_PassRate", 0, 100)
                                oDataSource.SetValue("U_ChkPDoc", 0, sChkPDoc)
                                oDataSource.SetValue("U_ChkPLine", 0, sChkPLine)
                                oDataSource.SetValue("U_BatchNo", 0, sChkPbatch)
                                oDataSource.SetValue("U_ComQty", 0, PoQty)

                                ' If storing the source row number fails, the exception is
                                ' swallowed so the rest of the setup still runs.
                                Try
                                    oDataSource.SetValue("U_PvalRow", 0, CStr(pVal.Row))
                                Catch ex As Exception

                                End Try

                                Dim sNowDate, sUserName As String
                                ' The print date comes from the database through Get_NowDate
                                ' rather than the local clock, and it is written together with the
                                ' user through Set_ItemValue_DBS, the same helper Set_FormData
                                ' uses for the document header.
                                sNowDate = PublicClass.PublicFun.Get_NowDate(Connection)
                                sUserName = SboApplication.Company.UserName
                                PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, sNowDate, "@SJ_ONIR", "WL_XL")
                                PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_ONIR", "WL_XL")
                                Dim hh, mi As String
                                hh = ""
                                mi = ""
                                ' Hour and minute are padded to two digits and joined without a
                                ' separator, so 9:05 becomes "0905" and 14:30 becomes "1430".
                                If Len(CStr(Now.Hour)) = 1 Then
                                    hh = "0" & Now.Hour
                                Else
                                    hh = Now.Hour
                                End If
                                If Len(CStr(Now.Minute)) = 1 Then
                                    mi = "0" & Now.Minute
                                Else
                                    mi = Now.Minute
                                End If
                                oDataSource.SetValue("U_ChkTime", 0, hh & mi)
                                RecordSet = PublicClass.PublicFun.Get_DataRow("SELECT DocDate FROM OPDN  WHERE DocEntry  = '" & sSourceDoc & "'", Connection, "")
                                If RecordSet.Length > 0 Then
                                    oDataSource.SetValue("U_ChkDate", 0, CType(RecordSet(0).item(0), Date).ToString("yyyyMMdd"))
                                    oDataSource.SetValue("U_ItemInDt", 0, CType(RecordSet(0).item(0), Date).ToString("yyyyMMdd"))
                                End If
                                Dim strsql As String
                                oMatrix = oForm.Items.Item("Mat1").Specific

                                ' Single quotes in the item code are doubled before the code is
                                ' embedded several times in the template query below.
                                Dim sItemCodeSql As String = Replace(sItemCode, "'", "''")
                                ' Chooses the check-item template in three tiers and stops at the
                                ' first tier that exists. First is a @SJ_QC0 header for this exact
                                ' item code. Next is one whose U_InspeGrop and U_ItemType match
                                ' the item's group code and U_CateA in OITM. Last is one for the
                                ' item's group with U_ItemType N'全部'. Only the lines of the first
                                ' matching header are returned. The loop below reads the Chinese
                                ' column aliases by name, so the aliases must match it.
                                strsql = "IF EXISTS(SELECT TOP 1 1 FROM [@SJ_QC0] WHERE U_ItemCode = '" & sItemCodeSql & "') " & vbLf &
                        vbTab & "SELECT" & vbTab & "ISNULL(t2.U_DetePro,'') 检验代码," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteType,'') 检验类别," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteName,'') 检验内容," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteDesc,'') 技术要求," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_FieldType,'') 结果确认方式 ,   " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_Default,'') AS 默认值   " & vbLf &
                        vbTab & "FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry " & vbLf &
                        vbTab & "WHERE T2.DocEntry = (SELECT TOP 1 DocEntry FROM [@SJ_QC0] WHERE U_ItemCode  = N'" & sItemCodeSql & "') " & vbLf &
                        "ELSE IF EXISTS(" & vbTab & "SELECT TOP 1 1 " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & "FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = T1.U_CateA " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & "WHERE T1.ItemCode  = '" & sItemCodeSql & "')" & vbLf &
                        vbTab & "SELECT" & vbTab & "ISNULL(t2.U_DetePro,'')   AS 检验代码," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteType,'')  AS 检验类别," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteName,'')  AS 检验内容," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteDesc,'')  AS 技术要求," & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_FieldType,'') AS 结果确认方式,   " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_Default,'') AS 默认值   " & vbLf &
                        vbTab & "FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  " & vbLf &
                        vbTab & "WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "FROM [@SJ_QC0] T1  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE ISNULL(T1.U_ItemType,'') = (SELECT U_CateA FROM OITM WHERE ItemCode = '" & sItemCodeSql & "')  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & sItemCodeSql & "' )  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND  ISNULL(T1.U_ItemType,'') <> ''  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND  ISNULL(T1.U_InspeGrop,'') <> '' )  " & vbLf &
                        "ELSE IF EXISTS(" & vbTab & "SELECT TOP 1 1   " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & "FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = N'全部'   " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & "WHERE T1.ItemCode  = '" & sItemCodeSql & "')  " & vbLf &
                        vbTab & "SELECT " & vbTab & "ISNULL(t2.U_DetePro,'')   AS 检验代码,  " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteType,'')  AS 检验类别,  " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteName,'')  AS 检验内容,  " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_DeteDesc,'')  AS 技术要求,  " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_FieldType,'') AS 结果确认方式,   " & vbLf &
                        vbTab & vbTab & vbTab & "ISNULL(t2.U_Default,'') AS 默认值   " & vbLf &
                        vbTab & "FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  " & vbLf &
                        vbTab & "WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "FROM [@SJ_QC0] T1  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE ISNULL(T1.U_ItemType,'') = N'全部'  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & sItemCodeSql & "' )  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND  ISNULL(T1.U_ItemType,'') <> ''  " & vbLf &
                        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "AND  ISNULL(T1.U_InspeGrop,'') <> '' ) "
                                Dim rsQC() As DataRow
                                rsQC = PublicClass.PublicFun.Get_DataRow(strsql, Connection, "")
                                ' When no template is found, the record's matrix is left as the
                                ' form created it, and only the header values above are set.
                                If rsQC.Length > 0 Then
                                    oMatrix = oForm.Items.Item("Mat1").Specific
                                    ' The matrix and the line data source are emptied first, so
                                    ' only template lines remain. Data source record i takes
                                    ' result row i, and U_Data is prefilled from the template's
                                    ' default value.
                                    oMatrix.Clear()
                                    oDataSource1.Clear()
                                    For i As Integer = 0 To rsQC.Length - 1
                                        oDataSource1.InsertRecord(i)
                                        oDataSource1.SetValue("U_DetePro", i, Trim(rsQC(i)("检验代码")))
                                        oDataSource1.SetValue("U_DeteName", i, Trim(rsQC(i)("检验内容")))
                                        oDataSource1.SetValue("U_DeteType", i, Trim(rsQC(i)("检验类别")))
                                        oDataSource1.SetValue("U_DeteDesc", i, Trim(rsQC(i)("技术要求")))
                                        oDataSource1.SetValue("U_FieldType", i, Trim(rsQC(i)("结果确认方式")))
                                        oDataSource1.SetValue("U_Data", i, Trim(rsQC(i)("默认值")))
                                    Next
                                    ' One empty record is appended after the template rows to give
                                    ' the user a blank line for entry; for example, 4 template
                                    ' lines yield 5 records.
                                    oDataSource1.InsertRecord(oDataSource1.Size)
                                End If
                                ' The matrix shows the data source contents only after this load.
                                oMatrix.LoadFromDataSource()
                                oForm.Freeze(False)
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' After a changed DocDate or DocTime is validated, the new header values are
                    ' written into ClaimDate and ClaimTime of every matrix row (rows count from
                    ' 1). This runs under a freeze, with start and end messages in the status bar.
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Freeze(True)
                        For i As Integer = 1 To oMatrix.RowCount
                            oMatrix.Columns.Item("ClaimDate").Cells.Item(i).Specific.string = oForm.Items.Item("DocDate").Specific.string
                            oMatrix.Columns.Item("ClaimTime").Cells.Item(i).Specific.string = oForm.Items.Item("DocTime").Specific.string
                        Next
                        oForm.Freeze(False)
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.BeforeAction = False Then
                        Dim sGrid As SAPbouiCOM.Grid
                        sGrid = oForm.Items.Item("SGrid").Specific
                        ' SGrid columns are made sortable in the F2 pane, so the clicked row is
                        ' mapped through GetDataTableRowIndex before the record number is read; a
                        ' value of 0 opens nothing.
                        If pVal.ColUID = "检验记录单号" And pVal.ItemUID = "SGrid" Then
                            If sGrid.DataTable.GetValue("检验记录单号", sGrid.GetDataTableRowIndex(pVal.Row)) <> 0 Then
                                ' Opens the record form loaded by DocNum; unlike the double-click
                                ' path, this form is not added to Form_ModuleHas, so the document
                                ' form remains usable.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.库存检验记录.xml"), sGrid.DataTable.GetValue("检验记录单号", sGrid.GetDataTableRowIndex(pVal.Row)), FormCount, "", "DocNum")
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                ' Makes sure the opened record's matrix offers an entry row: an
                                ' empty matrix gets a new row, and otherwise Menu_Add_MatrixRow is
                                ' called with @SJ_ONIR1 and the DetePro column.
                                If oMatrix.RowCount = 0 Then
                                    PublicClass.PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
                                Else
                                    PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_ONIR1", "Mat1", oForm, "DetePro", "")
                                End If
                                oForm.Visible = True
                                oMatrix.AutoResizeColumns()
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If (pVal.BeforeAction = False) Then
                        If pVal.ItemUID = "CopyFrom" Then
                            ' CopyFrom works only in add mode; in any other mode an error is shown
                            ' in the status bar and the event is stopped.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim ChkType As String
                            ' The ChkType chosen on this form is applied by value to the new list
                            ' form. The two forms are then paired like the record form above, so
                            ' events on this form are redirected to the list.
                            ChkType = Trim(oForm.Items.Item("ChkType").Specific.selected.value)
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.库存临期列表.xml"), FormCount, "")
                            oForm.Items.Item("ChkType").Specific.Select(ChkType, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ElseIf pVal.ItemUID = "Update" Then
                            Dim oGrid As SAPbouiCOM.Grid
                            Dim ssql As String = ""
                            ' Update writes the 重检日期 value of every grid row whose 选择 flag is "Y"
                            ' into OBTN for that item and batch (DistNumber). ChkType B sets
                            ' U_CheckDate, ChkType A sets ExpDate, and any other ChkType updates
                            ' nothing and shows no message.
                            If Trim(oForm.Items.Item("ChkType").Specific.selected.value) = "B" Then
                                oGrid = oForm.Items.Item("Grid").Specific

                                For i As Integer = 0 To oGrid.Rows.Count - 1
                                    If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then


                                        ' Each selected row becomes its own UPDATE, with single
                                        ' quotes doubled in the grid values; the completion
                                        ' message appears after the loop whether or not any row
                                        ' was selected.
                                        ssql = " update OBTN set U_CheckDate = '" & Replace(Trim(oGrid.DataTable.GetValue("重检日期", i)), "'", "''") & "' 
                                             where ItemCode = '" & Replace(Trim(oGrid.DataTable.GetValue("物料编码", i)), "'", "''") & "'
                                                    and DistNumber = '" & Replace(Trim(oGrid.DataTable.GetValue("批次", i)), "'", "''") & "' "
                                        PublicClass.PublicFun.Get_DataRow(ssql, Connection, "")
                                    End If
                                Next
                                SboApplication.MessageBox("更新完毕!", 1, "Ok", "", "")

                            ElseIf Trim(oForm.Items.Item("ChkType").Specific.selected.value) = "A" Then
                                oGrid = oForm.Items.Item("Grid").Specific

                                For i As Integer = 0 To oGrid.Rows.Count - 1
                                    If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then

                                        ' Same loop as the B branch, except the date goes into the
                                        ' batch's ExpDate.
                                        ssql = " update OBTN set ExpDate = '" & Replace(Trim(oGrid.DataTable.GetValue("重检日期", i)), "'", "''") & "' 
                                             where ItemCode = '" & Replace(Trim(oGrid.DataTable.GetValue("物料编码", i)), "'", "''") & "'
                                                    and DistNumber = '" & Replace(Trim(oGrid.DataTable.GetValue("批次", i)), "'", "''") & "' "
                                        PublicClass.PublicFun.Get_DataRow(ssql, Connection, "")
                                    End If
                                Next
                                SboApplication.MessageBox("更新完毕!", 1, "Ok", "", "")
                            End If

                        ElseIf pVal.ItemUID = "F1" Then
                            ' F1, F2 and F3 switch the pane level; F2 and F3 also rebuild their
                            ' grid from the database on every click.
                            oForm.PaneLevel = 1

                        ElseIf pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                            ' Lists the inspection records whose U_ChkPDoc matches this document's
                            ' entry, ordered by line, item and record number.
                            Dim ssql As String = "select t0.U_ChkPLine 送检单行号,t0.DocNum 检验记录单号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料描述,t0.U_BatchNo 批次号,t0.U_ChkQty 送检数量,
	                                t0.U_SQty 抽检数量,t0.U_GoodQty 合格数,t0.U_GoodQty2 让步合格,t0.U_LQty 不合格数,t0.U_ComQty 收货数量,t0.U_PassRate 合格率,t0.U_ChkDate 检验日期,
	                                t0.U_ChkTime 检验时间,t0.U_FResult 检验结论,t0.U_BResult 备注
                                from [@SJ_ONIR] t0 
                                where t0.U_ChkPDoc='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'
                                order by t0.U_ChkPLine,t0.U_ItemCode,t0.DocNum" & Chr(10)
                            ' The query runs twice: once through Get_DataRow only to check whether
                            ' any rows exist, and again through the form data table that feeds
                            ' SGrid.
                            Dim ors() As DataRow
                            ors = PublicClass.PublicFun.Get_DataRow(ssql, Connection, "")
                            If ors.Length > 0 Then
                                oForm.Freeze(True)
                                Dim sGrid As SAPbouiCOM.Grid
                                sGrid = oForm.Items.Item("SGrid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(ssql)
                                sGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Both link columns get linked object types so their cells open
                                ' the linked object; every column is then made sortable and
                                ' read-only.
                                CType(sGrid.Columns.Item("检验记录单号"), Object).LinkedObjectType = "SJ_ONIR"
                                CType(sGrid.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                                For i As Integer = 0 To sGrid.Columns.Count - 1
                                    sGrid.Columns.Item(i).TitleObject.Sortable = True
                                    sGrid.Columns.Item(i).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                ' With no rows, the grid is still bound and then cleared, so rows
                                ' from an earlier query do not stay on screen.
                                SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim sGrid As SAPbouiCOM.Grid
                                sGrid = oForm.Items.Item("SGrid").Specific
                                sGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                sGrid.DataTable.Clear()
                            End If

                        ElseIf pVal.ItemUID = "F3" Then
                            oForm.PaneLevel = 3
                            ' Lists the batches recorded in SJ_BatchSelect for this document's
                            ' lines (DocType 'SJ_ONQC'), together with each line's target
                            ' warehouse and its name. The fourth column is Quantity minus ChkQty
                            ' with NULL read as 0; for example, 100 and 5 give 95.
                            Dim ssql As String = "select  t1.ItemCode 物料编号,t1.DistNumber 批次 ,t1.Quantity 数量,t1.Quantity-isnull(t1.ChkQty,0) 检验合格数量 ,t2.U_TWarehouse 仓库代码,t3.WhsName 仓库名称
                                from SJ_BatchSelect t1 left join [@SJ_ONQC1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                                left join OWHS t3 on t3.WhsCode =t2.U_TWarehouse 
                                where t1.DocType='SJ_ONQC' and t2.DocEntry='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'
                                order by t2.LineId,t2.U_ItemCode,t1.DistNumber " & Chr(10)
                            Dim ors() As DataRow
                            ors = PublicClass.PublicFun.Get_DataRow(ssql, Connection, "")
                            If ors.Length > 0 Then
                                oForm.Freeze(True)
                                Dim sGrid As SAPbouiCOM.Grid
                                ' Same binding as the F2 pane but into SGrid3, using the same form
                                ' data table "DataTable", so each pane click refills that table.
                                sGrid = oForm.Items.Item("SGrid3").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(ssql)
                                sGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                CType(sGrid.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                                For i As Integer = 0 To sGrid.Columns.Count - 1
                                    sGrid.Columns.Item(i).TitleObject.Sortable = True
                                    sGrid.Columns.Item(i).Editable = False
                                Next
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim sGrid As SAPbouiCOM.Grid
                                sGrid = oForm.Items.Item("SGrid3").Specific
                                sGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                sGrid.DataTable.Clear()
                            End If

                        ElseIf pVal.BeforeAction = False Then
                            If pVal.ItemUID = "Mat1" Then
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                                    ' A click on a visible matrix row is passed to
                                    ' Item_Click_MatrixRow with that row number.
                                    PublicClass.PublicFun.Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                                End If
                            End If
                        End If
                    End If
                    ' Before button 1 runs in add or update mode, a document with U_Status 'Y' is
                    ' refused outright. Rows are then pruned by Menu_Del_MatErrRow on U_ItemCode.
                    ' Finally, saving is refused if no rows remain or if any remaining row has an
                    ' empty ItemCode.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim oDataSource As SAPbouiCOM.DBDataSource
                            oDataSource = oForm.DataSources.DBDataSources.Item("@SJ_ONQC")
                            If Trim(oDataSource.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'MAT 矩阵行删除
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_ONQC1", oForm, "U_ItemCode", "", "", "")
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            If oMatrix.VisualRowCount > 0 Then
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next
                            Else
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
            End Select

        Catch ex As Exception
            ' Any failure in the handler shows the full exception text in the status bar as an
            ' error; BubbleEvent keeps whatever value it had when the exception occurred.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Acts on whichever form is active, not on one chosen by UID, and each menu ID is handled in
    ''' its own before- or after-action branch.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "6913" Then
            If pVal.BeforeAction = True Then
                PublicClass.PublicFun.Hide_UFormItem(SboApplication, oForm)
            End If
        End If
        ' After menus 1288 to 1291, both 1281 and 1282 are re-enabled, and in OK mode DocNum,
        ' Status and PrtDate are locked. Focus moves to WL_XL first because the SDK will not
        ' disable the item that holds focus. The pane returns to 1, errors are ignored, and
        ' Finally always unfreezes.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
                oForm.PaneLevel = 1
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' After menu 1282, that menu is disabled and 1281 enabled, Set_FormData refills the
            ' default print date and user, and in add mode the same three fields are locked.
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", False)


                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            ' After menu 1281, the two menus swap back, and in find mode DocNum, Status and
            ' PrtDate are enabled so they can be filled in as criteria.
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = True
                    oForm.Items.Item("Status").Enabled = True
                    oForm.Items.Item("PrtDate").Enabled = True
                End If

            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = SboApplication.Forms.ActiveForm
            ' Adds a matrix row through Menu_Add_MatrixRow, passing no table name and DetePro as
            ' the column.
            PublicClass.PublicFun.Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro", "")
        ElseIf pVal.MenuUID = "1293" Then 'MAT
            If pVal.BeforeAction = False Then
                ' Outside add mode, after the row is deleted, button 1 is pressed so the change
                ' is committed at once.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction = True Then
                ' The row delete needs confirmation, and declining cancels the menu. Outside add
                ' mode the form is switched to update mode, so the deletion counts as a pending
                ' change for the click that follows it.
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
            ' Cancelling the document needs confirmation; on yes, Menu_Cancel does the work and
            ' may still stop the menu itself.
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
                Exit Sub
            End If
        ElseIf pVal.MenuUID = "1299" And pVal.BeforeAction = True Then
            ' Only asks for confirmation; on yes, nothing more runs here and the menu continues.
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要关闭选中的单据行?", "Do you want to Close document line?", "是", "否", "Yes", "No") Then

            Else
                BubbleEvent = False
                Exit Sub
            End If
        End If

    End Sub
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDataSource, oDataSource1 As SAPbouiCOM.DBDataSource
        Dim sChk, sql, usql As String
        Dim RcSet4() As DataRow
        sChk = ""
        sql = ""
        usql = ""
        Dim mSet As Boolean = False
        oForm = SboApplication.Forms.ActiveForm
        oDataSource = oForm.DataSources.DBDataSources.Item("@SJ_ONQC")
        oDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_ONQC1")
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' Clearing BubbleEvent for any event that is not inner means the menu's own cancel never
        ' runs for a user action, so the SQL below is the only change made.
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If

        If pVal.BeforeAction Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True) : BubbleEvent = False : Exit Sub

            If Trim(oDataSource.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDataSource.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已清不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            Try
                oForm.Freeze(True)

                ' The status change goes straight to the table, not through the form's data
                ' source, so the form's copy is out of date until it is reloaded; menu 1304 is
                ' activated right after.
                usql = usql & " UPDATE [@SJ_ONQC] SET U_Status = 'C' WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                PublicClass.PublicFun.RecordSet(usql, Connection, "")
                SboApplication.ActivateMenuItem(1304)

                SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Catch ex As Exception
                ' If the SQL or the menu call throws, a failure message with the exception text
                ' replaces the success message, and Finally unfreezes the form in both cases.
                SboApplication.SetStatusBarMessage("单据取消失败!" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)

            Finally
                oForm.Freeze(False)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Uses the active form's DocEntry text as the layout key, so the print layout is resolved for
    ''' the document on screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
    ''' <summary>
    ''' Before the menu action runs, builds the form from the embedded resource named by docFormXml,
    ''' applies user rights, fills defaults and shows the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        If pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Super users keep the form's default modes. Other users get all modes only when
            ' Get_FormRight returns "F" for SJ_ONQC; otherwise the form is put in OK mode and
            ' limited to view plus find.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("SJ_ONQC", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' SupportedModes holds flags, so adding afm_Find to afm_View allows both
                    ' modes.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                '如果是超级用户则不控制权限
            End If
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDate, sUser, sBeginTime, sEndTime As String
        sDate = PublicClass.PublicFun.Get_NowDate(Connection)
        sUser = SboApplication.Company.UserName
        sEndTime = ""
        sBeginTime = ""
        Try
            oForm.Freeze(True)
            oForm.ReportType = "A009"
            PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, sDate, "@SJ_ONQC", "WL_XL")
            PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_ONQC", "WL_XL")
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub
End Class
End Namespace
