' Implements a picker form that lists either standard product trees or approved records from the
' @SJ_MMSBOMC table and copies the chosen one into the form that opened it. The SelectCr field
' sets the mode: S lists items from OITT/OITM, and W lists @SJ_MMSBOMC headers whose U_ChkBOM is
' 'Y'. The DataLoad click fills the grid. The Select click writes the first selected row into the
' opener's @SJ_MMS010H header, fills @SJ_MMS010L and its matrix "Mat1" with the component lines,
' then closes this form. The shared dictionary Module_FormModuleHas maps this form's UID to the
' opener's UID, and that entry is removed when this form closes.
Namespace MMS
''' <summary>
''' Form class driven only through ItemEvent; the opener is never held in a field and is always
''' found again through Module_FormModuleHas by this form's UID.
''' </summary>
Public Class MRP_LECNC
    Inherits BaseForm
    Private sTable As String = "", sCol As String = "U_ItemCode"
    ''' <summary>
    ''' Routes the three handled event types. Exceptions, including the ones rethrown by the Select
    ''' branch, end in the outer Catch and appear on the status bar, so they never escape to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Reacts only after the choose-from-list action, when the chosen value is
                    ' available. Any error from the helper is swallowed, leaving the field
                    ' unchanged with no message.
                    If pVal.ItemUID = "ItemCode" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("ItemCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PrdCode", 0)
                        Catch ex As Exception

                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' All selection work runs after the click; BeforeAction = True passes through
                    ' untouched.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sSQL As String = ""
                        Dim rows As SAPbouiCOM.SelectedRows
                        Dim Grid As SAPbouiCOM.Grid
                        Dim k As Integer
                        Dim sRange As String = "("
                        Grid = oForm.Items.Item("Grid").Specific
                        ' SelectedRows holds grid row positions, which are translated to DataTable
                        ' rows with GetDataTableRowIndex before reading values.
                        rows = Grid.Rows.SelectedRows
                        If rows.Count > 0 Then
                            ' Looks up the opener's UID by this form's UID. This must happen
                            ' before oForm.Close, because the close handler removes that mapping
                            ' entry.
                            Dim Form As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                            Dim mtx As SAPbouiCOM.Matrix = Form.Items().Item("Mat1").Specific
                            ' The opener's matrix is emptied before loading, so earlier component
                            ' lines never mix with the new ones.
                            mtx.Clear()
                            Dim oDBSource As SAPbouiCOM.DBDataSource, oDBSourceS As SAPbouiCOM.DBDataSource
                            ' S mode reads the standard bill of materials (ITT1 lines joined to
                            ' OITM for names and lead time).
                            If Trim(oForm.Items.Item("SelectCr").Specific.string) = "S" Then
                                oDBSource = Form.DataSources.DBDataSources.Item("@SJ_MMS010H")
                                ' k has not been assigned yet and so is 0, which makes
                                ' rows.Item(0, ot_SelectionOrder) the first row the user picked.
                                ' When several rows are selected, only that one is used.
                                oDBSource.SetValue("U_PrdCode", 0, Grid.DataTable.GetValue("产品代码", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                oDBSource.SetValue("U_PrdName", 0, Grid.DataTable.GetValue("产品描述", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                ' U_FMemo records which source mode filled the header, "S" here
                                ' and "W" in the other branch.
                                oDBSource.SetValue("U_FMemo", 0, "S")
                                ' Selects the component lines of the chosen parent code. Single
                                ' quotes in the code are doubled, so a code such as AB'1 is sent
                                ' as 'AB''1'.
                                sSQL = "select t1.Code ItemCode ,t2.ItemName, t1.Quantity,t1.IssueMthd  ,t2.LeadTime ,t1.U_Site,t1.U_LossRate,t1.WareHouse,t1.U_BItemCode " & vbLf _
                                    & " from ITT1 t1 left join OITM t2 on t1.Code = t2.ItemCode  where t1.Father = '" & Replace(CStr(Grid.DataTable.GetValue("产品代码", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & " ' "
                                If sSQL <> "" Then
                                    Dim Rsmt As DataRow() = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                                    oDBSourceS = Form.DataSources.DBDataSources.Item("@SJ_MMS010L")
                                    ' Flushing the just-cleared matrix brings the line data source
                                    ' in line with the empty matrix before records are inserted at
                                    ' positions 0, 1, 2 and so on.
                                    mtx.FlushToDataSource()
                                    Try
                                        ' An empty result leaves the matrix empty, while the
                                        ' header fields set above keep their new values.
                                        If Rsmt.Length > 0 Then
                                            For k = 0 To Rsmt.Length - 1
                                                ' InsertRecord(k) adds the row that the SetValue
                                                ' calls below fill at the same index k.
                                                oDBSourceS.InsertRecord(k)
                                                ' IIf evaluates both branches; it is used only to
                                                ' turn DBNull from the left join or from NULL
                                                ' columns into an empty string, which SetValue
                                                ' accepts.
                                                oDBSourceS.SetValue("U_OItemCode", k, IIf(IsDBNull(Rsmt(k).Item("ItemCode")) = True, "", Rsmt(k).Item("ItemCode")))
                                                oDBSourceS.SetValue("U_OItemName", k, IIf(IsDBNull(Rsmt(k).Item("ItemName")) = True, "", Rsmt(k).Item("ItemName")))
                                                oDBSourceS.SetValue("U_QTY", k, IIf(IsDBNull(Rsmt(k).Item("Quantity")) = True, "", Rsmt(k).Item("Quantity")))
                                                oDBSourceS.SetValue("U_IMethod", k, IIf(IsDBNull(Rsmt(k).Item("IssueMthd")) = True, "", Rsmt(k).Item("IssueMthd")))
                                                oDBSourceS.SetValue("U_LeadTime", k, IIf(IsDBNull(Rsmt(k).Item("LeadTime")) = True, "", Rsmt(k).Item("LeadTime")))
                                                oDBSourceS.SetValue("U_Site", k, IIf(IsDBNull(Rsmt(k).Item("U_Site")) = True, "", Rsmt(k).Item("U_Site")))
                                                oDBSourceS.SetValue("U_LossRate", k, IIf(IsDBNull(Rsmt(k).Item("U_LossRate")) = True, "", Rsmt(k).Item("U_LossRate")))
                                                oDBSourceS.SetValue("U_WareHouse", k, IIf(IsDBNull(Rsmt(k).Item("WareHouse")) = True, "", Rsmt(k).Item("WareHouse")))
                                                ' The same U_BItemCode value seeds both U_OBItemCode
                                                ' and U_BItemCode, so the two start out equal on
                                                ' every line.
                                                oDBSourceS.SetValue("U_OBItemCode", k, IIf(IsDBNull(Rsmt(k).Item("U_BItemCode")) = True, "", Rsmt(k).Item("U_BItemCode")))
                                                oDBSourceS.SetValue("U_BItemCode", k, IIf(IsDBNull(Rsmt(k).Item("U_BItemCode")) = True, "", Rsmt(k).Item("U_BItemCode")))
                                            Next
                                            ' Pushes the filled data source into the matrix;
                                            ' without this call the opener would show no lines.
                                            mtx.LoadFromDataSource()
                                            mtx.AutoResizeColumns()
                                        End If
                                    Catch ex As Exception
                                        ' On a failure, the lines inserted before the error are
                                        ' cleared again and the error is passed on.
                                        mtx.Clear()
                                        mtx.FlushToDataSource()
                                        Form.Freeze(False)
                                        Throw
                                    End Try
                                End If
                            ElseIf Trim(oForm.Items.Item("SelectCr").Specific.string) = "W" Then
                                ' W mode copies more header fields from the grid row. All of them
                                ' come from aliases produced by the W query in DataLoad, so that
                                ' query and these names must stay in step.
                                oDBSource = Form.DataSources.DBDataSources.Item("@SJ_MMS010H")
                                oDBSource.SetValue("U_PrdCode", 0, Grid.DataTable.GetValue("产品代码", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                oDBSource.SetValue("U_PrdName", 0, Grid.DataTable.GetValue("产品描述", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                oDBSource.SetValue("U_BOMCode", 0, Grid.DataTable.GetValue("版本号", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                ' 类型值 and 子件关系值 hold the raw U_FType and U_CType codes, not the
                                ' CASE display labels, so the header receives codes such as P or
                                ' A.
                                oDBSource.SetValue("U_FType", 0, Grid.DataTable.GetValue("类型值", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                oDBSource.SetValue("U_CType", 0, Grid.DataTable.GetValue("子件关系值", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                oDBSource.SetValue("U_FMemo", 0, "W")
                                ' The grid holds this date as style-112 text (yyyymmdd), the form
                                ' in which it is written back into U_SDate.
                                oDBSource.SetValue("U_SDate", 0, Grid.DataTable.GetValue("生效日期", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                ' Reads the lines of the @SJ_MMSBOMC record that matches both the
                                ' product code and the version of the chosen row. Every column is
                                ' wrapped in Isnull, so no DBNull values arrive.
                                sSQL = " Select Isnull(T1.U_ItemCode,'') 物料号,Isnull(T1.U_ItemName,'') 物料描述," & vbLf _
                                    & "		Isnull(T1.U_QTY,0) 数量 ,Isnull(T1.U_BOMS,'') 必选物料," & vbLf _
                                    & "		Isnull(T1.U_LossRate,0) 损耗率,Isnull(T1.U_IsInt,'')是否取整," & vbLf _
                                    & "		Isnull(T1.U_LeadTime,0) 提前期,Isnull(T1.U_PurType,'') 购买方式," & vbLf _
                                    & "       --isnull(t1.U_USDRate,0) U_USDRate,isnull(t1.U_VendCode,'') U_VendCode,isnull(t1.U_VendName,'') U_VendName,isnull(t1.U_EnlPrice,0) U_EnlPrice, " & vbLf _
                                    & "       --isnull(t1.U_DisRate,0) U_DisRate,isnull(t1.U_Currency,'') U_Currency,isnull(t1.U_Enlarge,0) U_Enlarge,isnull(t1.U_LineCost,0) U_LineCost," & vbLf _
                                    & "		Isnull(T1.U_Unit,'') 计量单位,Isnull(T1.U_Warehouse,'') 仓库," & vbLf _
                                    & "		Isnull(T1.U_Site,'') 组装位置,Isnull(T1.U_BItemCode,'') 替代料," & vbLf _
                                    & "		Isnull(T1.U_BCardCode,'') 备选供应商,Isnull(T1.U_IMethod,'') 发货方法," & vbLf _
                                    & "		Isnull(T1.U_CardCode,'') 供应商代码,Isnull(T1.U_CardName,'') 供应商名称," & vbLf _
                                    & "		Isnull(T1.U_Price,0) 单价,Isnull(T1.U_BOMCode,'') 版本" & vbLf _
                                    & "		--,Isnull(T1.U_OP,'') 工序代码,Isnull(T1.U_OPName,'') 工序描述," & vbLf _
                                    & "       ,Isnull(T1.U_Remark,'') 注释 " & vbLf _
                                    & " From [@SJ_MMSBOMC] T0 Left Join [@SJ_MMSBOMC1] T1 ON T0.DocEntry = T1.DocEntry  " & vbLf _
                                    & "       Left Join OITM T3 ON T1.U_ItemCode = T3.ItemCode  " & vbLf _
                                    & " Where T0.U_PrdCode = '" & Replace(CStr(Grid.DataTable.GetValue("产品代码", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "' " & vbLf _
                                    & " And T0.U_BOMCode = '" & Replace(CStr(Grid.DataTable.GetValue("版本号", Grid.GetDataTableRowIndex(rows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "' "

                                If sSQL <> "" Then
                                    Dim Rsmt As DataRow() = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                                    oDBSourceS = Form.DataSources.DBDataSources.Item("@SJ_MMS010L")
                                    ' Same reset as in S mode: the data source is brought back to
                                    ' the empty matrix before insertion.
                                    mtx.FlushToDataSource()
                                    Try
                                        If Rsmt.Length > 0 Then
                                            For k = 0 To Rsmt.Length - 1
                                                oDBSourceS.InsertRecord(k)
                                                ' No DBNull check is needed here, because the query
                                                ' already replaced NULL with '' or 0.
                                                oDBSourceS.SetValue("U_OItemCode", k, Rsmt(k).Item("物料号"))
                                                oDBSourceS.SetValue("U_OItemName", k, Rsmt(k).Item("物料描述"))
                                                oDBSourceS.SetValue("U_QTY", k, Rsmt(k).Item("数量"))
                                                oDBSourceS.SetValue("U_BOMS", k, Rsmt(k).Item("必选物料"))
                                                oDBSourceS.SetValue("U_LossRate", k, Rsmt(k).Item("损耗率"))
                                                oDBSourceS.SetValue("U_IsInt", k, Rsmt(k).Item("是否取整"))
                                                oDBSourceS.SetValue("U_LeadTime", k, Rsmt(k).Item("提前期"))
                                                oDBSourceS.SetValue("U_PurType", k, Rsmt(k).Item("购买方式"))
                                                oDBSourceS.SetValue("U_Unit", k, Rsmt(k).Item("计量单位"))
                                                oDBSourceS.SetValue("U_Warehouse", k, Rsmt(k).Item("仓库"))
                                                oDBSourceS.SetValue("U_Site", k, Rsmt(k).Item("组装位置"))
                                                oDBSourceS.SetValue("U_BItemCode", k, Rsmt(k).Item("替代料"))
                                                oDBSourceS.SetValue("U_BCardCode", k, Rsmt(k).Item("备选供应商"))
                                                oDBSourceS.SetValue("U_IMethod", k, Rsmt(k).Item("发货方法"))
                                                oDBSourceS.SetValue("U_CardCode", k, Rsmt(k).Item("供应商代码"))
                                                oDBSourceS.SetValue("U_CardName", k, Rsmt(k).Item("供应商名称"))
                                                oDBSourceS.SetValue("U_Price", k, Rsmt(k).Item("单价"))
                                                oDBSourceS.SetValue("U_BOMCode", k, Rsmt(k).Item("版本"))

                                                ' 数量 seeds both U_QTY and U_NewQTY, so the two
                                                ' quantities start out equal on each line.
                                                oDBSourceS.SetValue("U_NewQTY", k, Rsmt(k).Item("数量"))
                                                oDBSourceS.SetValue("U_SubRemark", k, Rsmt(k).Item("注释"))
                                            Next
                                            mtx.LoadFromDataSource()
                                            mtx.AutoResizeColumns()
                                        End If
                                    Catch ex As Exception
                                        ' Same recovery as in S mode: the partial lines are
                                        ' removed and the error reaches the outer Catch.
                                        mtx.Clear()
                                        mtx.FlushToDataSource()
                                        Form.Freeze(False)
                                        Throw
                                    End Try
                                End If
                            End If
                            ' Closing fires et_FORM_CLOSE for this form, which drops the mapping;
                            ' the opener reference Form was taken earlier and stays usable.
                            oForm.Close()
                            ' After the matrix is filled, the opener's "F1" item receives a
                            ' regular click.
                            Form.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Form.Freeze(False)
                        ElseIf rows.Count = 0 Then
                            ' With nothing selected, only a short status message appears and the
                            ' form stays open.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid1 As SAPbouiCOM.Grid
                        Dim stringL1 As String = ""
                        Dim sSQL As String = ""
                        Dim sRange As String = ""
                        Dim Rsmt As DataRow()
                        ' DocEntry, FrDate and ToDate are read but take no part in either query.
                        Dim sDocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                        Dim sFrDate As String = Trim(oForm.Items.Item("FrDate").Specific.string)
                        Dim sToDate As String = Trim(oForm.Items.Item("ToDate").Specific.string)
                        Dim sItem As String = Trim(oForm.Items.Item("ItemCode").Specific.string)
                        Dim sItemName As String = Trim(oForm.Items.Item("ItemName").Specific.string)
                        Dim sBom As String = Trim(oForm.Items.Item("BOMCode").Specific.string)
                        ' Any mode other than S or W, including an empty field, stops the load
                        ' with an error message and cancels the event.
                        If (Trim(oForm.Items.Item("SelectCr").Specific.string) <> "S" And Trim(oForm.Items.Item("SelectCr").Specific.string) <> "W") Then
                            SboApplication.SetStatusBarMessage("查询失败，请重新打开当前窗体！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("SelectCr").Specific.string) = "S" Then
                            ' Restricts the list to TreeType P or T, then appends optional filters
                            ' that each end in "and".
                            stringL1 = " where t1.TreeType in ('P','T') and "
                            If sItem <> "" Then
                                stringL1 &= " t1.Code = '" & Replace(sItem, "'", "''") & "' and "
                            End If
                            If sItemName <> "" Then
                                ' The name filter is a contains match, with quotes doubled before
                                ' being placed between the % signs.
                                stringL1 &= " t2.ItemName like '%" & Replace(sItemName, "'", "''") & "%' and "
                            End If
                            ' Closes the trailing "and". For example, with item A1 and no name the
                            ' clause becomes: where t1.TreeType in ('P','T') and t1.Code = 'A1'
                            ' and 1 = 1.
                            stringL1 &= " 1 = 1 "

                            sSQL = " select t1.Code 产品代码, t2.ItemName 产品描述 from OITT t1 left join OITM t2 on t1.Code = t2.ItemCode  " & stringL1 & vbLf
                        ElseIf Trim(oForm.Items.Item("SelectCr").Specific.string) = "W" Then
                            ' In W mode each filter starts with "and" because it follows the fixed
                            ' U_ChkBOM = 'Y' condition. With product P1 and version V2, the tail
                            ' is: and Isnull(U_PrdCode,'') = 'P1' and Isnull(U_BOMCode,'') = 'V2'.
                            If sItem <> "" Then
                                stringL1 = " and Isnull(U_PrdCode,'') = '" & Replace(sItem, "'", "''") & "'  "
                            End If
                            If sBom <> "" Then
                                stringL1 &= " and  Isnull(U_BOMCode,'') = '" & Replace(sBom, "'", "''") & "' "
                            End If
                            sSQL = " SELECT DocEntry 单号, Isnull(U_PrdCode,'') 产品代码,Isnull(U_PrdName,'') 产品描述," & vbLf _
                                & " Isnull(U_BOMCode,'') 版本号 ," & vbLf _
                                & " Case When Isnull(U_FType,'') = 'P' Then  '生产' " & vbLf _
                                & "      When Isnull(U_FType,'') = 'X' Then  '虚拟' " & vbLf _
                                & "      When Isnull(U_FType,'') = 'S' Then  '选配' " & vbLf _
                                & "      else ''" & vbLf _
                                & "      end 类型 ," & vbLf _
                                & " Case When Isnull(U_CType,'') = 'A' Then  '全选' " & vbLf _
                                & "      When Isnull(U_CType,'') = 'Q' Then  '单选' " & vbLf _
                                & "      When Isnull(U_CType,'') = 'M' Then  '多选' " & vbLf _
                                & "      else ''" & vbLf _
                                & "      end 子件关系 ," & vbLf _
                                & " Isnull(U_FType,'')  类型值," & vbLf _
                                & " Isnull(U_CType,'') 子件关系值,convert(nvarchar(10),U_SDate ,112) 生效日期  " & vbLf _
                                & " FROM [@SJ_MMSBOMC] Where Isnull(U_ChkBOM,'') = 'Y' " & stringL1
                        End If

                        ' Runs the query once only to find whether it returns any rows; the grid
                        ' is then filled by running the same SQL again through the form's
                        ' DataTable.
                        Rsmt = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                        If Rsmt.Length > 0 Then
                            ' The form is frozen while the grid is rebuilt and unfrozen on the
                            ' success path.
                            oForm.Freeze(True)
                            oGrid1 = oForm.Items.Item("Grid").Specific
                            Dim oDataTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            If Trim(oForm.Items.Item("SelectCr").Specific.string) = "S" Then
                                ' Type "4" is the SAP Business One item master, so product codes
                                ' get link arrows to the item.
                                oGrid1.Columns.Item("产品代码").LinkedObjectType = "4"
                            ElseIf Trim(oForm.Items.Item("SelectCr").Specific.string) = "W" Then
                                ' In W mode the document number links to the SJ_BOMC object and
                                ' the product code links to items.
                                oGrid1.Columns.Item("单号").LinkedObjectType = "SJ_BOMC"
                                oGrid1.Columns.Item("产品代码").LinkedObjectType = "4"
                            End If
                            ' Every column becomes sortable and read-only. Sorting is why the
                            ' Select handler maps grid rows to DataTable rows.
                            For i As Integer = 0 To oGrid1.Columns.Count - 1
                                oGrid1.Columns.Item(i).TitleObject.Sortable = True
                                oGrid1.Columns.Item(i).Editable = False
                            Next
                            oForm.Freeze(False)
                        Else
                            ' With no result, the grid's data table is cleared, so stale rows from
                            ' an earlier search cannot be selected.
                            SboApplication.SetStatusBarMessage("当前无可变更的订单", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid1 = oForm.Items.Item("Grid").Specific
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid1.DataTable.Clear()
                        End If
                    End If


                ' Cleanup runs before the close completes. It removes this form's mapping, and the
                ' Form_ModuleHas entry keyed by the opener's UID, only when the mapping exists.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the full exception text, stack included, as an error on the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Menu events for this form are accepted and do nothing.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
