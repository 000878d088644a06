' A lookup popup loads open plan lines from two header/line table pairs into a grid and copies the
' rows the user selects into the "Mat1" matrix of the form that opened it. Rows from @SJ_MMS200
' are tagged 'M' and rows from @SJ_MMS300 are tagged 'S', so the tag plus DocEntry and LineId
' identifies each row across both sources. The parent form is found through Module_FormModuleHas,
' keyed by this popup's UID, and both lookup entries are removed when the popup closes. ItemEvent
' routes link presses, clicks and close events to the handlers below.
Imports PublicClass.PublicFun

Namespace MMS
Public Class MRP_LPRDA
    Inherits BaseForm
    Dim sTable As String = "@SJ_MMS100L"

#Region "ItemEvent"

    ''' <summary>
    ''' Any exception raised by a handler is caught here, the screen is unfrozen and the error is shown.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sPath As String
        Dim oForm As SAPbouiCOM.Form
        ' The form is resolved before the Try so the Catch block can unfreeze it if a handler
        ' fails while the screen is frozen.
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific
                    If pVal.BeforeAction = False Then
                        ' The grid may be sorted, so the visual row is mapped to its DataTable row
                        ' before the cell's key is read. FormCount is then increased so the next
                        ' linked form gets a new number.
                        SysInit.LinkForm_Create.LinkForm_Create(oGrid.Columns.Item(pVal.ColUID).LinkedObjectType, oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, SboApplication, Connection)
                        FormCount += 1
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Item_Click(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    Item_FORM_CLOSE(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            oForm.Freeze(False)
            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Handles two buttons, both after the action. "Select" copies the selected grid rows into the
    ''' parent matrix, and "DataLoad" fills the grid from the filter fields.
    ''' </summary>
    Private Sub Item_Click(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sHan As String
        Dim sSql As String
        Dim sSelectedSql As String
        Dim dt_Temp As System.Data.DataSet
        Dim dt_Output As DataRow()
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)

        If (pVal.ItemUID = "Select") And pVal.BeforeAction = False Then
            Dim oGrid As SAPbouiCOM.Grid
            Dim dt_Data As SAPbouiCOM.DataTable
            Dim oMatrix As SAPbouiCOM.Matrix
            Dim dbDataSource As SAPbouiCOM.DBDataSource
            Dim SelRowsIndex As SAPbouiCOM.SelectedRows
            Dim dh_Help As PublicClass.clsHelp
            Dim dt_ZDC As SAPbouiCOM.DataTable
            Dim i As Integer
            Dim sTemp As String

            ' Builds a SQL IN list of composite keys of the form tag*DocEntry*LineId. For example,
            ' selecting M/12/3 and S/7/1 gives ('M*12*3','S*7*1',''), where the closing '' absorbs
            ' the trailing comma.
            sTemp = "("
            oGrid = oForm.Items.Item("Grid").Specific
            SelRowsIndex = oGrid.Rows.SelectedRows
            If SelRowsIndex.Count > 0 Then
                For i = 0 To SelRowsIndex.Count - 1
                    ' Rows are read in selection order. Each grid row is mapped to its DataTable
                    ' row so that sorting does not pick the wrong record.
                    sTemp += "'" & oGrid.DataTable.GetValue("主编号", oGrid.GetDataTableRowIndex(SelRowsIndex.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("单据编号", oGrid.GetDataTableRowIndex(SelRowsIndex.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(SelRowsIndex.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                Next
                sTemp = sTemp + "'')"

                ' The 'M' half rebuilds the same tag*DocEntry*LineId key in SQL to match the list.
                ' Column order matters, because the copy loop below reads these columns by
                ' position.
                sSelectedSql = "select t1.DocEntry 单据编号,t1.LineId 行号,t1.U_ORNO 销售订单号,t1.U_ORLN 行号," & vbLf &
                                        "t1.U_ItemCode 物料号,isnull(t1.U_ItemName,'') 物料描述,isnull(t1.U_DTL010,'') MODEL ," & vbLf &
                                        "isnull(t1.U_PO,'') as '客户P.O.',t1.U_QTY + isnull(t1.u_ypqty,0) 数量,t1.U_Version BOM版本号,CONVERT(varchar(12),t1.U_PFDate,112)" & vbLf &
                                        "计划完工日期,CONVERT(varchar(12),t1.U_DocDate,112) 订单过帐日期," & vbLf &
                                        "isnull(CONVERT(varchar(12),t1.U_PlanShipDate,112),'') 订单行交货日期,isnull(t1.U_CardCode,'') 客户代码," & vbLf &
                                        "t1.U_CardName 客户名称,'M' 主编号,t0.U_User,CONVERT(varchar(12),t0.U_Date,112),CONVERT(varchar(12),t1.U_PFDate,112),t1.U_DocType,t4.U_ItemGG 规格型号 from [@SJ_MMS200H] t0 left join [@SJ_MMS200L] t1" & vbLf &
                                        "on t0.DocEntry=t1.DocEntry left join OITM t4 on t1.U_ItemCode  = t4.ItemCode  where " & vbLf &
                                        "'M*'+cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in" + sTemp


                ' The 'S' half also requires header status 'Y'. When u_po is empty, the sales
                ' order column falls back to 'P' followed by the DocEntry. UNION ALL needs both
                ' halves to have the same column count, so position 18 is a literal 0 here.
                sSelectedSql = sSelectedSql + " union all " & vbLf &
                                    "select t3.DocEntry 单据编号,t3.LineId 行号, case when isnull(u_po,'') = '' then  'P'+ cast(t3.DocEntry as nvarchar(10)) else u_po end 销售订单号," & vbLf &
                                    " t3.LineId 行号,t3.U_ItemCode 物料号,isnull(t3.U_ItemName,'') 物料描述,isnull(t3.U_DTL010,'') MODEL,isnull(t3.U_ORNO,'') as '客户P.O.'," & vbLf &
                                    "t3.U_QTY 数量,isnull(t3.u_version,'') BOM版本号,CONVERT(varchar(12),t3.U_PFDate,112) 计划完工日期,CONVERT(varchar(12),t2.U_Date,112) 订单过帐日期,'' 订单行交货日期," & vbLf &
                                    "'' 客户代码,'' 客户名称,'S' 主编号,isnull(t2.U_User,'')" & ",CONVERT(varchar(12),t2.U_Date,112),0,Isnull(t3.U_DocType,'B') U_DocType,t4.U_ItemGG 规格型号  from [@SJ_MMS300H] t2 left join [@SJ_MMS300L] t3" & vbLf &
                                    "on t2.DocEntry=t3.DocEntry left join OITM t4 on t3.U_ItemCode  = t4.ItemCode where t2.U_Status='Y' and " & vbLf &
                                    "'S*'+cast(t3.DocEntry as nvarchar(20)) + '*' + cast(t3.LineId as nvarchar(20)) in" + sTemp


                dt_Output = Get_DataRow(sSelectedSql, Connection, "")
                ' The parent form's UID is looked up by this popup's UID, as registered when the
                ' popup was opened.
                Dim FatherForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                FatherForm.Freeze(True)

                oMatrix = FatherForm.Items.Item("Mat1").Specific
                ' The matrix is cleared and then flushed, so the data source reflects the empty
                ' matrix before new records go in. As a result, the selection replaces the
                ' parent's lines rather than adding to them.
                oMatrix.Clear()
                dbDataSource = FatherForm.DataSources.DBDataSources.Item("@SJ_MMS100L")
                oMatrix.FlushToDataSource()


                Try

                    If dt_Output.Length > 0 Then
                        If dt_Output.Length > 0 Then
                            For i = 0 To dt_Output.Length - 1
                                ' Records are inserted at index i, so matrix lines keep the
                                ' query's row order.
                                dbDataSource.InsertRecord(i)
                                ' Columns map by position, with DBNull becoming an empty string
                                ' and values trimmed. Columns 12 (line delivery date) and 18 are
                                ' not copied.
                                dbDataSource.SetValue("U_MPSNO", i, If(IsDBNull(dt_Output(i)(0)), "", Trim(dt_Output(i)(0))))
                                dbDataSource.SetValue("U_MPSLN", i, If(IsDBNull(dt_Output(i)(1)), "", Trim(dt_Output(i)(1))))
                                dbDataSource.SetValue("U_ORNO", i, If(IsDBNull(dt_Output(i)(2)), "", Trim(dt_Output(i)(2))))
                                dbDataSource.SetValue("U_ORLN", i, If(IsDBNull(dt_Output(i)(3)), "", Trim(dt_Output(i)(3))))
                                dbDataSource.SetValue("U_ItemCode", i, If(IsDBNull(dt_Output(i)(4)), "", Trim(dt_Output(i)(4))))
                                dbDataSource.SetValue("U_ItemName", i, If(IsDBNull(dt_Output(i)(5)), "", Trim(dt_Output(i)(5))))
                                dbDataSource.SetValue("U_DTL010", i, If(IsDBNull(dt_Output(i)(6)), "", Trim(dt_Output(i)(6))))
                                dbDataSource.SetValue("U_PO", i, If(IsDBNull(dt_Output(i)(7)), "", Trim(dt_Output(i)(7))))
                                dbDataSource.SetValue("U_QTY", i, If(IsDBNull(dt_Output(i)(8)), "", Trim(dt_Output(i)(8))))
                                dbDataSource.SetValue("U_BOM", i, If(IsDBNull(dt_Output(i)(9)), "", Trim(dt_Output(i)(9))))
                                dbDataSource.SetValue("U_PFDate", i, If(IsDBNull(dt_Output(i)(10)), "", Trim(dt_Output(i)(10))))
                                dbDataSource.SetValue("U_DocDate", i, If(IsDBNull(dt_Output(i)(11)), "", Trim(dt_Output(i)(11))))
                                dbDataSource.SetValue("U_CardCode", i, If(IsDBNull(dt_Output(i)(13)), "", Trim(dt_Output(i)(13))))
                                dbDataSource.SetValue("U_CardName", i, If(IsDBNull(dt_Output(i)(14)), "", Trim(dt_Output(i)(14))))
                                ' Column 15 is the 'M'/'S' source tag.
                                dbDataSource.SetValue("U_MNO", i, If(IsDBNull(dt_Output(i)(15)), "", Trim(dt_Output(i)(15))))
                                dbDataSource.SetValue("U_User", i, If(IsDBNull(dt_Output(i)(16)), "", Trim(dt_Output(i)(16))))
                                ' Column 17 is the header date in CONVERT style 112, giving the
                                ' form yyyymmdd.
                                dbDataSource.SetValue("U_CreDate", i, If(IsDBNull(dt_Output(i)(17)), "", Trim(dt_Output(i)(17))))
                                dbDataSource.SetValue("U_DocType", i, If(IsDBNull(dt_Output(i)(19)), "", Trim(dt_Output(i)(19))))
                                ' The specification column is read by its alias rather than its
                                ' position.
                                dbDataSource.SetValue("U_ItemGG", i, If(IsDBNull(dt_Output(i)("规格型号")), "", Trim(dt_Output(i)("规格型号"))))
                            Next
                            ' The matrix shows the new lines only after it reloads from the data
                            ' source.
                            oMatrix.LoadFromDataSource()

                        End If
                    End If

                Catch ex As Exception
                    ' Errors during the copy are passed on. The parent's matrix is reloaded and
                    ' unfrozen, and this screen stays open.
                    oMatrix.LoadFromDataSource()
                    FatherForm.Freeze(False)
                    Throw
                Finally

                End Try
                ' On success the parent is unfrozen and the popup closes. Closing runs
                ' Item_FORM_CLOSE, which drops the form lookup entries.
                FatherForm.Freeze(False)

                oForm.Close()
            ElseIf SelRowsIndex.Count = 0 Then
                ' With nothing selected, the popup stays open and only a status message is shown.
                Set_StatusBarMessage(SboApplication, SBOLanguage, "请选择数据!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            End If
        ElseIf (pVal.ItemUID = "DataLoad") And pVal.BeforeAction = False Then
            Dim sWhere As String
            Dim sCode As String
            Dim sFrDate As String
            Dim sToDate As String
            Dim oGrid As SAPbouiCOM.Grid
            ' Every condition ends with "and", and the trailing "1=1" completes the last one. For
            ' example, user A01 with only a start date gives " where ISNULL(U_SJ_Lot,'')<>'Y' and
            ' t0.U_User= 'A01' and t0.U_Date >= '...' and 1=1 ".
            sWhere = " where ISNULL(U_SJ_Lot,'')<>'Y' and "
            ' The field named ItemCode filters on t0.U_User, not on an item code.
            sCode = oForm.Items.Item("ItemCode").Specific.string
            sFrDate = oForm.Items.Item("FrDate").Specific.string
            sToDate = oForm.Items.Item("ToDate").Specific.string
            If sCode <> "" Then
                ' Single quotes in the input are doubled so they stay inside the SQL string
                ' literal.
                sWhere += "  t0.U_User= '" & Replace(sCode, "'", "''") & "' and "
            End If
            If sFrDate <> "" Then
                sWhere += " t0.U_Date >= '" & Replace(sFrDate, "'", "''") & "' and "
            End If
            If sToDate <> "" Then
                sWhere += " t0.U_Date <='" & Replace(sToDate, "'", "''") & "' and "
            End If
            sWhere += " 1=1 "

            ' The 'M' half lists only lines whose header has a verifier, whose u_porb is 'P' and
            ' whose status is not 'B'. The caption of the U_PO column comes from sTitleKeyName.
            sSql = "select case when isnull(t1.U_DocType,'') = 'A' then N'紧急订单' else N'' end 单据类型,N'M' 主编号,t1.DocEntry 单据编号,t1.LineId 行号,t1.U_ORNO 销售订单号,t1.U_ORLN as '订单行号'," & vbLf &
                     "t1.U_ItemCode 物料号,t1.U_ItemName 物料描述,t3.U_ItemGG 规格型号,t1.U_DTL010 as '关键字(明细)' ," & vbLf &
                     "t1.U_PO as '" & sTitleKeyName & "',t1.U_QTY + isnull(t1.u_ypqty,0) 数量,t1.U_Version BOM版本号," & vbLf &
                     "t1.U_DocDate 订单过帐日期," & vbLf &
                     "t1.U_PFDate 计划完工日期,t1.U_CardCode 客户代码," & vbLf &
                     "t1.U_CardName 客户名称 from [@SJ_MMS200H] t0 left join [@SJ_MMS200L] t1" & vbLf &
                     "on t0.DocEntry=t1.DocEntry left join OITM t3 on t1.U_ItemCode  = t3.ItemCode  " & sWhere + " and isnull(t0.u_verifier,'') <> ''" &
                             " and isnull(t1.u_porb,'') = 'P' and t1.U_Status <> 'B' "

            ' In a UNION, column names come from the first SELECT. So U_PFDate here shows under
            ' the 'M' half's planned-completion caption, even though its alias in this half reads
            ' as a delivery date.
            sSql += " union all " & vbLf &
             "select  case when isnull(t3.U_DocType,'') = 'A' then N'紧急订单' else N'' end 单据类型, N'S' 主编号,t3.DocEntry 单据编号,t3.LineId as '行号'," & vbLf &
             " case when isnull(u_po,'') = '' then  'P'+ cast(t3.DocEntry as nvarchar(10)) else u_po end 销售订单号,''行号,t3.U_ItemCode 物料号,t3.U_ItemName 物料描述,t4.U_ItemGG 规格型号,t3.U_DTL010  as '关键字(明细)' ,t3.U_ORNO" & vbLf &
             "as '" & sTitleKeyName & "',t3.U_QTY 数量,t3.U_Version BOM版本号,t0.U_Date 订单过帐日期," & vbLf &
             "t3.U_PFDate 订单行交货日期,'' 客户代码,'' 客户名称 from [@SJ_MMS300H] t0 left join [@SJ_MMS300L]" & vbLf &
             "t3 on t0.DocEntry=t3.DocEntry left join OITM t4 on t3.U_ItemCode  = t4.ItemCode " + sWhere + "and t0.U_Status='Y'  and isnull(t3.u_porb,'') = 'P' "

            ' This first run only tests whether any rows exist. The grid's DataTable runs the same
            ' SQL again to fill itself.
            dt_Output = Get_DataRow(sSql, Connection, "")

            If dt_Output.Length > 0 Then
                oForm.Freeze(True)
                oGrid = oForm.Items.Item("Grid").Specific
                oForm.DataSources.DataTables.Item("DataTable")
                ' This assumes the DataTable at index 0 is the one named "DataTable" that is bound
                ' to the grid on the next line.
                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                Set_GirdLinkedButtom(oGrid, Connection)
                oForm.Freeze(False)
            Else
                ' An empty result clears the grid, so rows from an earlier load can no longer be
                ' selected and copied.
                Set_StatusBarMessage(SboApplication, SBOLanguage, "当前无可加载数据!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                oGrid = oForm.Items.Item("Grid").Specific
                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                oGrid.DataTable.Clear()
            End If
        End If
    End Sub

    Private Sub Item_FORM_CLOSE(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Cleanup runs before the close so both maps are still readable. Form_ModuleHas is keyed
        ' by the parent UID, and Module_FormModuleHas is keyed by this popup's UID. The
        ' ContainsKey check skips the removal when no entry exists.
        If pVal.BeforeAction = True Then
            If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                Module_FormModuleHas.Remove(pVal.FormUID)
            End If
        End If
    End Sub
#End Region

#Region "MenuEvent"
    ''' <summary>
    ''' This form handles no menu actions.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
#End Region
End Class
End Namespace
