' Drives a form that corrects an existing work-report line. The user names a report in RWDoc, and
' DataLoad copies that line's original quantities, hours and cost into the @SJ_MMSREFB header. The
' user then edits the C-prefixed changed values, and the validate handlers keep them within their
' originals and recompute hours through SJ_MMS_SumTime and cost from the construction order's
' billing mode. UpDate writes the differences into the order, report line, source report and
' layout tables in one batch, sets U_Status to Y and saves, while the menu handlers toggle the add
' and find menus.
Namespace MMS
''' <summary>
''' Form handler driven through the overridden MenuEvent and ItemEvent. RecordSet is a shared field
''' that almost every query here overwrites, so a value read from it always belongs to the query run
''' last.
''' </summary>
Public Class MPS_REFB
    Inherits BaseForm
    ''' <summary>
    ''' Reads the active form rather than the form the menu event belongs to, so it acts on
    ''' whichever form is in front. Each branch runs on one side of the action only: the add and
    ''' find branches run after the system has changed the mode, and the navigation pair brackets
    ''' the move, turning AutoManaged on before it and off after it.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' Because this runs after the mode is already add, Set_FormData writes the user and date
        ' defaults onto the fresh blank record rather than the one being left.
        If pVal.MenuUID = "1282" And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then '添加
            Set_FormData(oForm)
            oForm.EnableMenu("1282", False) '禁用新建
            oForm.EnableMenu("1281", True) '启用查找
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then '查找
            oForm.EnableMenu("1282", True) '添加现建
            oForm.EnableMenu("1281", False) '禁能查找
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = True Then
            '用户单击一个导航按钮（首记录，前记录，下记录，末记录）
            '在用户按导航按钮测试之前设置
            oForm.AutoManaged = True
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
            '用户单击一个导航按钮（首记录，前记录，下记录，末记录）;在系统处理导航之后设置。
            oForm.Freeze(True)
            oForm.EnableMenu("1282", True) '添加现建
            oForm.EnableMenu("1281", True) '启用查找
            ' AutoManaged is turned off again after navigation completes in OK mode, so the
            ' setting made before the move only lasts for the move itself; both menus are
            ' re-enabled for the record now shown.
            oForm.AutoManaged = False
            oForm.Freeze(False)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches by event type to four handlers and ignores every other type. Only et_ITEM_PRESSED
    ''' receives no BubbleEvent, so that handler can never cancel its event.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                et_ITEM_PRESSED(FormUID, pVal)
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                et_VALIDATE(FormUID, pVal, BubbleEvent)
        End Select
    End Sub
    ''' <summary>
    ''' After a selection in the choose-from-list on Barcode, copies column lastName of the chosen
    ''' row into EplFive; any exception is dropped and EplFive then keeps its previous text.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If Not pVal.BeforeAction Then
            If pVal.ItemUID = "Barcode" Then
                Try
                    oForm.Items.Item("EplFive").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0)
                Catch ex As Exception

                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal, e.g. ab'c becomes
    ''' ab''c. Numbers that are concatenated into the SQL elsewhere are not passed through it.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    Private Sub et_VALIDATE(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim Rec_DataRow As DataRow()
        Dim SumTime_Sql As String
        ' Header data source for this form; every SetValue below writes row offset 0, the single
        ' header row.
        Dim DBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSREFB")
        If pVal.ItemUID = "RWDoc" And pVal.ItemChanged = True And Not pVal.BeforeAction Then
            Try
                oForm.Freeze(True)
                ' Clears everything DataLoad fills, including the changed C-fields, so values from
                ' a previous report cannot be saved under the new number; the user has to press
                ' DataLoad again. U_IsCheck falls back to N.
                DBSource.SetValue("U_RWLine", 0, "")
                DBSource.SetValue("U_SGDoc", 0, "")
                DBSource.SetValue("U_IsCheck", 0, "N")
                DBSource.SetValue("U_WODoc", 0, "")
                DBSource.SetValue("U_RTCode", 0, "")
                DBSource.SetValue("U_OPCode", 0, "")
                DBSource.SetValue("U_BaseTime", 0, 0)
                DBSource.SetValue("U_PTime", 0, 0)
                DBSource.SetValue("U_NFeeQty", 0, 0)
                DBSource.SetValue("U_CheckQty", 0, 0)
                DBSource.SetValue("U_QuaQty", 0, 0)
                DBSource.SetValue("U_FaiQty", 0, 0)
                DBSource.SetValue("U_ScrQty", 0, 0)
                DBSource.SetValue("U_NSumTime", 0, 0)
                DBSource.SetValue("U_CNFeeQty", 0, 0)
                DBSource.SetValue("U_CCheckQty", 0, 0)
                DBSource.SetValue("U_CQuaQty", 0, 0)
                DBSource.SetValue("U_CFaiQty", 0, 0)
                DBSource.SetValue("U_CScrQty", 0, 0)
                DBSource.SetValue("U_CNSumTime", 0, 0)
                DBSource.SetValue("U_AccCost", 0, 0)
                DBSource.SetValue("U_CAccCost", 0, 0)
            Catch ex As Exception

            Finally
                ' The freeze is released in Finally so a failing SetValue cannot leave the form
                ' frozen.
                oForm.Freeze(False)
            End Try
        ElseIf pVal.ItemUID = "CNFeeQty" And pVal.ItemChanged = True And Not pVal.BeforeAction Then
            ' Performs a regular click on WL_XL before the quantity checks, the same click
            ' Item_Click performs before validating the save and UpDate buttons.
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' Always true at this point, since the enclosing ElseIf already required Not
            ' BeforeAction.
            If Not pVal.BeforeAction Then
                ' The changed report quantity must lie in 0..NFeeQty; e.g. with NFeeQty 10,
                ' entering 12 or -1 zeroes every changed quantity, the hours and the cost, and
                ' sets BubbleEvent to False.
                If CDbl(oForm.Items.Item("CNFeeQty").Specific.String) > CDbl(oForm.Items.Item("NFeeQty").Specific.String) OrElse CDbl(oForm.Items.Item("CNFeeQty").Specific.String) < 0 Then
                    Try
                        oForm.Freeze(True)
                        DBSource.SetValue("U_CNFeeQty", 0, 0)
                        DBSource.SetValue("U_CCheckQty", 0, 0)
                        DBSource.SetValue("U_CQuaQty", 0, 0)
                        DBSource.SetValue("U_CFaiQty", 0, 0)
                        DBSource.SetValue("U_CScrQty", 0, 0)
                        DBSource.SetValue("U_CNSumTime", 0, 0)
                        DBSource.SetValue("U_CAccCost", 0, 0)
                    Catch ex As Exception

                    Finally
                        oForm.Freeze(False)
                    End Try
                    BubbleEvent = False
                    Exit Sub
                Else
                    ' When inspection is not required (IsCheck unchecked) or FirsttestFeedback is
                    ' set, hours and cost follow CNFeeQty directly. Otherwise the inspected branch
                    ' below copies CNFeeQty into the checked and qualified quantities and bases
                    ' hours and cost on CQuaQty.
                    If oForm.Items.Item("IsCheck").Specific.Checked = False OrElse FirsttestFeedback Then
                        Try
                        oForm.Freeze(True)
                        ' Derived fields are zeroed first, so a failed lookup leaves zeros instead
                        ' of values computed from the previous quantity.
                        DBSource.SetValue("U_CCheckQty", 0, 0)
                        DBSource.SetValue("U_CQuaQty", 0, 0)
                        DBSource.SetValue("U_CFaiQty", 0, 0)
                        DBSource.SetValue("U_CScrQty", 0, 0)
                        DBSource.SetValue("U_CNSumTime", 0, 0)
                        DBSource.SetValue("U_CAccCost", 0, 0)
                        ' Reads the construction order in @SJ_MMSDSPH named by SGDoc with ISNULL
                        ' defaults, billing mode A and time unit D among them, and takes the
                        ' layout number from any @SJ_MMSFBAK1 line of the report that points at
                        ' this order. TOP 1 keeps a single row even if several lines match.
                        Dim Sql As String = "" &
                        " SELECT TOP 1  T0.DocEntry 施工单号, 
       ISNULL(T0.U_Shift,'') 班组, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_OPOrder,'') 工序序号, 
		ISNULL(T0.U_OPCode,'') 工序代码, 
		ISNULL(T0.U_ItemCode,'') 物料代码, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_PTime,0) 准备时间,   
		ISNULL(T0.U_SQty,0) 加工数量,  
		ISNULL(T0.U_DODCode,'') 难度等级,  
		ISNULL(T0.U_ItemArea,0) 工件面积,  
		ISNULL(T1.U_PLDoc,'') 排版单号,  
		ISNULL(T0.U_BaseQty,0) 基准量,  
		ISNULL(T0.U_AccMode,'A') 计费模式,  
		ISNULL(T0.U_AccRate,0) 费率,  
		ISNULL(T0.U_BaseTime,0) 单件标准工时,  
		ISNULL(T0.U_TType,'D') 时间单位  
 FROM   [@SJ_MMSDSPH] T0 LEFT JOIN (SELECT DISTINCT DocEntry ,U_SGDoc,U_PLDoc FROM [@SJ_MMSFBAK1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' ) T1 ON T0.DocEntry = T1.U_SGDoc    
 WHERE  T0.DocEntry = ' " & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' "
                        ' The next statement reads row 0 of this result, so the order named by
                        ' SGDoc is expected to exist.
                        RecordSet = PublicClass.PublicFun.RecordSet(Sql, Connection, "")

                        ' Positional arguments for SJ_MMS_SumTime: processing quantity, changed
                        ' report quantity, per-piece standard time and preparation time as
                        ' numbers, then layout number, order, shift, route, operation order,
                        ' operation and difficulty as quoted strings, and work-piece area
                        ' unquoted. This order has to match the procedure's parameter list.
                        SumTime_Sql = "" &
                        "EXEC SJ_MMS_SumTime " & CDbl(RecordSet(0)("加工数量")) & "," &
                        CDbl(oForm.Items.Item("CNFeeQty").Specific.string) & "," &
                        CDbl(RecordSet(0)("单件标准工时")) & "," &
                        CDbl(RecordSet(0)("准备时间")) & ",'" &
                        SqlText(Trim(RecordSet(0)("排版单号"))) & "','" &
                        SqlText(Trim(RecordSet(0)("施工单号"))) & "','" &
                        SqlText(Trim(RecordSet(0)("班组"))) & "','" &
                        SqlText(Trim(RecordSet(0)("工艺代码"))) & "','" &
                        SqlText(Trim(RecordSet(0)("工序序号"))) & "','" &
                        SqlText(Trim(RecordSet(0)("工序代码"))) & "','" &
                        SqlText(Trim(RecordSet(0)("难度等级"))) & "'," &
                        Trim(RecordSet(0)("工件面积")) & ""
                        ' Only the first column of the first returned row becomes the new hours;
                        ' when no row comes back, CNSumTime is set to 0.
                        Rec_DataRow = PublicClass.PublicFun.Get_DataRow(SumTime_Sql, Connection, "")
                        If Rec_DataRow.Length > 0 Then
                            oForm.Items.Item("CNSumTime").Specific.String = Rec_DataRow(0)(0)
                        Else
                            oForm.Items.Item("CNSumTime").Specific.String = 0
                        End If
                        ' Cost by billing mode. A is quantity times rate. B is (standard time
                        ' times quantity plus preparation time) times the rate scaled by time
                        ' unit. C is quantity times base quantity times rate. E.g. CNFeeQty 5 and
                        ' rate 2 give 10 in mode A, and with base quantity 3 they give 30 in mode
                        ' C.
                        If RecordSet.Length > 0 Then
                            If Trim(RecordSet(0)("计费模式")) = "A" Then
                                oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CNFeeQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                            ElseIf Trim(RecordSet(0)("计费模式")) = "B" Then
                                ' Time unit A divides the rate by 86400, B by 3600 and C by 60,
                                ' and D uses it unchanged. E.g. standard time 120, quantity 5,
                                ' preparation 60 and rate 36 in unit B give (600 + 60) × 0.01 =
                                ' 6.6. Any other unit leaves CAccCost at the zero set above.
                                If Trim(RecordSet(0)("时间单位")) = "A" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CNFeeQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 86400))
                                ElseIf Trim(RecordSet(0)("时间单位")) = "B" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CNFeeQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 3600))
                                ElseIf Trim(RecordSet(0)("时间单位")) = "C" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CNFeeQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 60))
                                ElseIf Trim(RecordSet(0)("时间单位")) = "D" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CNFeeQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率"))))
                                End If
                            ElseIf Trim(RecordSet(0)("计费模式")) = "C" Then
                                oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CNFeeQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("基准量"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                            Else
                                ' Reached only for a mode other than A, B or C. Because the query
                                ' turns a NULL mode into A, this means a stored unexpected value.
                                ' Exit Sub still runs Finally, so the form is unfrozen.
                                SboApplication.SetStatusBarMessage("施工单【" & Trim(oForm.Items.Item("RWDoc").Specific.string) & "】计费模式丢失,请检查相关数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        Catch ex As Exception
                            ' Query or conversion errors appear on the status bar; any fields
                            ' already zeroed in this block stay zero.
                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    Else
                        Try
                        oForm.Freeze(True)
                        ' With inspection and a positive original CheckQty, the whole changed
                        ' report quantity is treated as checked and passed, and failed and scrap
                        ' are cleared. An original check quantity of zero or less zeroes all
                        ' changed inspection fields and computes neither hours nor cost.
                        If CDbl(oForm.Items.Item("CheckQty").Specific.string) > 0 Then ' '或许会出现一个报工单多个行
                            DBSource.SetValue("U_CCheckQty", 0, CDbl(oForm.Items.Item("CNFeeQty").Specific.String))
                            DBSource.SetValue("U_CQuaQty", 0, CDbl(oForm.Items.Item("CNFeeQty").Specific.String))
                            DBSource.SetValue("U_CFaiQty", 0, CDbl(0))
                            DBSource.SetValue("U_CScrQty", 0, CDbl(0))
                            DBSource.SetValue("U_CNSumTime", 0, CDbl(0))
                            DBSource.SetValue("U_CAccCost", 0, CDbl(0))
                            ' Same columns as the uninspected lookup, but the order is reached
                            ' through one specific report line (RWDoc plus RWLineId) via the
                            ' report header joined to its lines. The layout number therefore comes
                            ' from the @SJ_MMSFBAK header, not from the lines.
                            Dim Sql As String = "" &
                            " SELECT TOP 1  T0.DocEntry 施工单号, 
       ISNULL(T0.U_Shift,'') 班组, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_OPOrder,'') 工序序号, 
		ISNULL(T0.U_OPCode,'') 工序代码, 
		ISNULL(T0.U_ItemCode,'') 物料代码, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_PTime,0) 准备时间,   
		ISNULL(T0.U_SQty,0) 加工数量,  
		ISNULL(T0.U_DODCode,'') 难度等级,  
		ISNULL(T0.U_ItemArea,0) 工件面积,  
		ISNULL(T1.U_PLDoc,'') 排版单号,  
		ISNULL(T0.U_BaseQty,0) 基准量,  
		ISNULL(T0.U_AccMode,'A') 计费模式,  
		ISNULL(T0.U_AccRate,0) 费率,  
		ISNULL(T0.U_BaseTime,0) 单件标准工时,  
		ISNULL(T0.U_TType,'D') 时间单位  
 FROM   [@SJ_MMSDSPH] T0 RIGHT JOIN (SELECT DISTINCT A.DocEntry,B.LineId ,B.U_SGDoc,A.U_PLDoc FROM [@SJ_MMSFBAK]  A LEFT JOIN  [@SJ_MMSFBAK1] B ON A.DocEntry = B.DocEntry  WHERE A.DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' AND B.LineId = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.string)) & "' ) T1 ON T0.DocEntry = T1.U_SGDoc    
 WHERE  T0.DocEntry = ' " & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' "
                            RecordSet = PublicClass.PublicFun.RecordSet(Sql, Connection, "")

                            ' Unlike the uninspected branch, the second argument here and the cost
                            ' below use CQuaQty, the qualified quantity, instead of CNFeeQty.
                            SumTime_Sql = "" &
                            "EXEC SJ_MMS_SumTime " & CDbl(RecordSet(0)("加工数量")) & "," &
                            CDbl(oForm.Items.Item("CQuaQty").Specific.string) & "," &
                            CDbl(RecordSet(0)("单件标准工时")) & "," &
                            CDbl(RecordSet(0)("准备时间")) & ",'" &
                            SqlText(Trim(RecordSet(0)("排版单号"))) & "','" &
                            SqlText(Trim(RecordSet(0)("施工单号"))) & "','" &
                            SqlText(Trim(RecordSet(0)("班组"))) & "','" &
                            SqlText(Trim(RecordSet(0)("工艺代码"))) & "','" &
                            SqlText(Trim(RecordSet(0)("工序序号"))) & "','" &
                            SqlText(Trim(RecordSet(0)("工序代码"))) & "','" &
                            SqlText(Trim(RecordSet(0)("难度等级"))) & "'," &
                            Trim(RecordSet(0)("工件面积")) & ""
                            Rec_DataRow = PublicClass.PublicFun.Get_DataRow(SumTime_Sql, Connection, "")
                            If Rec_DataRow.Length > 0 Then
                                ' A DBNull in the first cell is shown as 0; a value is converted
                                ' with CDbl before display.
                                oForm.Items.Item("CNSumTime").Specific.String = If(IsDBNull(Rec_DataRow(0)(0)), 0, CDbl(Rec_DataRow(0)(0)))
                            Else
                                oForm.Items.Item("CNSumTime").Specific.String = 0
                            End If
                            ' Same billing-mode and time-unit rules as in the uninspected branch,
                            ' applied to CQuaQty.
                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0)("计费模式")) = "A" Then
                                    oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CQuaQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                                ElseIf Trim(RecordSet(0)("计费模式")) = "B" Then
                                    If Trim(RecordSet(0)("时间单位")) = "A" Then
                                        oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 86400))
                                    ElseIf Trim(RecordSet(0)("时间单位")) = "B" Then
                                        oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 3600))
                                    ElseIf Trim(RecordSet(0)("时间单位")) = "C" Then
                                        oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 60))
                                    ElseIf Trim(RecordSet(0)("时间单位")) = "D" Then
                                        oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率"))))
                                    End If
                                ElseIf Trim(RecordSet(0)("计费模式")) = "C" Then
                                    oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CQuaQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("基准量"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                                Else
                                    SboApplication.SetStatusBarMessage("施工单【" & Trim(oForm.Items.Item("RWDoc").Specific.string) & "】计费模式丢失,请检查相关数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        Else
                            ' Nothing was inspected in the original report, so every changed
                            ' inspection result, the hours and the cost are set to zero.
                            DBSource.SetValue("U_CCheckQty", 0, CDbl(0))
                            DBSource.SetValue("U_CQuaQty", 0, CDbl(0))
                            DBSource.SetValue("U_CFaiQty", 0, CDbl(0))
                            DBSource.SetValue("U_CScrQty", 0, CDbl(0))
                            DBSource.SetValue("U_CNSumTime", 0, CDbl(0))
                            DBSource.SetValue("U_CAccCost", 0, CDbl(0))
                        End If
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "CQuaQty" And pVal.ItemChanged = True And Not pVal.BeforeAction Then
            ' Qualified quantity must be in 0..CCheckQty; e.g. CCheckQty 8 and CQuaQty 9 is
            ' rejected, resetting qualified, failed, scrap, hours and cost to 0. A valid value
            ' makes CFaiQty the remainder, e.g. 8 − 6 = 2, and hours and cost are then recomputed
            ' from CQuaQty.
            If CDbl(oForm.Items.Item("CQuaQty").Specific.String) > CDbl(oForm.Items.Item("CCheckQty").Specific.String) OrElse CDbl(oForm.Items.Item("CQuaQty").Specific.String) < 0 Then
                SboApplication.SetStatusBarMessage("合格数量必须≥0 且 ≤检验数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                DBSource.SetValue("U_CQuaQty", 0, 0)
                DBSource.SetValue("U_CFaiQty", 0, 0)
                DBSource.SetValue("U_CScrQty", 0, 0)
                DBSource.SetValue("U_CNSumTime", 0, 0)
                DBSource.SetValue("U_CAccCost", 0, 0)
                BubbleEvent = False
                Exit Sub
            Else
                ' The failed quantity is derived before the Try, so it is kept even if the lookup
                ' below fails.
                DBSource.SetValue("U_CFaiQty", 0, CDbl(oForm.Items.Item("CCheckQty").Specific.String) - CDbl(oForm.Items.Item("CQuaQty").Specific.String))
                Try
                    oForm.Freeze(True)
                    ' Scrap is reset because it may not exceed failed quantity, which has just
                    ' changed.
                    DBSource.SetValue("U_CScrQty", 0, CDbl(0))
                    DBSource.SetValue("U_CNSumTime", 0, CDbl(0))
                    DBSource.SetValue("U_CAccCost", 0, CDbl(0))
                    Dim Sql As String = "" &
                    " SELECT TOP 1  T0.DocEntry 施工单号, 
       ISNULL(T0.U_Shift,'') 班组, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_OPOrder,'') 工序序号, 
		ISNULL(T0.U_OPCode,'') 工序代码, 
		ISNULL(T0.U_ItemCode,'') 物料代码, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_PTime,0) 准备时间,   
		ISNULL(T0.U_SQty,0) 加工数量,  
		ISNULL(T0.U_DODCode,'') 难度等级,  
		ISNULL(T0.U_ItemArea,0) 工件面积,  
		ISNULL(T1.U_PLDoc,'') 排版单号,  
		ISNULL(T0.U_BaseQty,0) 基准量,  
		ISNULL(T0.U_AccMode,'A') 计费模式,  
		ISNULL(T0.U_AccRate,0) 费率,  
		ISNULL(T0.U_BaseTime,0) 单件标准工时,  
		ISNULL(T0.U_TType,'D') 时间单位  
 FROM   [@SJ_MMSDSPH] T0 RIGHT JOIN (SELECT DISTINCT A.DocEntry,B.LineId ,B.U_SGDoc,A.U_PLDoc FROM [@SJ_MMSFBAK]  A LEFT JOIN  [@SJ_MMSFBAK1] B ON A.DocEntry = B.DocEntry  WHERE A.DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' AND B.LineId = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.string)) & "' ) T1 ON T0.DocEntry = T1.U_SGDoc    
 WHERE  T0.DocEntry = ' " & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' "
                    RecordSet = PublicClass.PublicFun.RecordSet(Sql, Connection, "")

                    SumTime_Sql = "" &
                    "EXEC SJ_MMS_SumTime " & CDbl(RecordSet(0)("加工数量")) & "," &
                    CDbl(oForm.Items.Item("CQuaQty").Specific.string) & "," &
                    CDbl(RecordSet(0)("单件标准工时")) & "," &
                    CDbl(RecordSet(0)("准备时间")) & ",'" &
                    SqlText(Trim(RecordSet(0)("排版单号"))) & "','" &
                    SqlText(Trim(RecordSet(0)("施工单号"))) & "','" &
                    SqlText(Trim(RecordSet(0)("班组"))) & "','" &
                    SqlText(Trim(RecordSet(0)("工艺代码"))) & "','" &
                    SqlText(Trim(RecordSet(0)("工序序号"))) & "','" &
                    SqlText(Trim(RecordSet(0)("工序代码"))) & "','" &
                    SqlText(Trim(RecordSet(0)("难度等级"))) & "'," &
                    Trim(RecordSet(0)("工件面积")) & ""
                    Rec_DataRow = PublicClass.PublicFun.Get_DataRow(SumTime_Sql, Connection, "")
                    If Rec_DataRow.Length > 0 Then
                        oForm.Items.Item("CNSumTime").Specific.String = Rec_DataRow(0)(0)
                    Else
                        oForm.Items.Item("CNSumTime").Specific.String = 0
                    End If
                    If RecordSet.Length > 0 Then
                        If Trim(RecordSet(0)("计费模式")) = "A" Then
                            oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CQuaQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                        ElseIf Trim(RecordSet(0)("计费模式")) = "B" Then
                            If Trim(RecordSet(0)("时间单位")) = "A" Then
                                oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 86400))
                            ElseIf Trim(RecordSet(0)("时间单位")) = "B" Then
                                oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 3600))
                            ElseIf Trim(RecordSet(0)("时间单位")) = "C" Then
                                oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 60))
                            ElseIf Trim(RecordSet(0)("时间单位")) = "D" Then
                                oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率"))))
                            End If
                        ElseIf Trim(RecordSet(0)("计费模式")) = "C" Then
                            oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CQuaQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("基准量"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                        Else
                            ' For the qualified and failed branches the missing-mode message names
                            ' the SGDoc construction order.
                            SboApplication.SetStatusBarMessage("施工单【" & Trim(oForm.Items.Item("SGDoc").Specific.string) & "】计费模式丢失,请检查相关数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Finally
                    oForm.Freeze(False)
                End Try
            End If
        ElseIf pVal.ItemUID = "CFaiQty" And pVal.ItemChanged = True And Not pVal.BeforeAction Then
            ' Failed quantity must be in 0..CCheckQty. On rejection only failed and scrap are
            ' reset, and CQuaQty keeps its value. A valid value makes qualified the remainder,
            ' e.g. CCheckQty 8 and CFaiQty 3 give CQuaQty 5.
            If CDbl(oForm.Items.Item("CFaiQty").Specific.String) > CDbl(oForm.Items.Item("CCheckQty").Specific.String) OrElse CDbl(oForm.Items.Item("CFaiQty").Specific.String) < 0 Then
                SboApplication.SetStatusBarMessage("不合格数量必须≥0 且 ≤检验数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                DBSource.SetValue("U_CFaiQty", 0, 0)
                DBSource.SetValue("U_CScrQty", 0, 0)
                BubbleEvent = False
                Exit Sub
            Else
                Try
                    oForm.Freeze(True)
                    DBSource.SetValue("U_CQuaQty", 0, CDbl(oForm.Items.Item("CCheckQty").Specific.String) - CDbl(oForm.Items.Item("CFaiQty").Specific.String))
                    DBSource.SetValue("U_CScrQty", 0, CDbl(0))
                    DBSource.SetValue("U_CNSumTime", 0, CDbl(0))
                    DBSource.SetValue("U_CAccCost", 0, CDbl(0))
                    ' Hours and cost are recomputed only when the derived qualified quantity is
                    ' above zero. If every checked piece failed, both stay at the zero written
                    ' just above.
                    If (CDbl(oForm.Items.Item("CCheckQty").Specific.String) - CDbl(oForm.Items.Item("CFaiQty").Specific.String)) > 0 Then
                        DBSource.SetValue("U_CScrQty", 0, CDbl(0))
                        DBSource.SetValue("U_CNSumTime", 0, CDbl(0))
                        DBSource.SetValue("U_CAccCost", 0, CDbl(0))
                        Dim Sql As String = "" &
                        " SELECT TOP 1  T0.DocEntry 施工单号, 
       ISNULL(T0.U_Shift,'') 班组, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_OPOrder,'') 工序序号, 
		ISNULL(T0.U_OPCode,'') 工序代码, 
		ISNULL(T0.U_ItemCode,'') 物料代码, 
		ISNULL(T0.U_RTCode,'') 工艺代码, 
		ISNULL(T0.U_PTime,0) 准备时间,   
		ISNULL(T0.U_SQty,0) 加工数量,  
		ISNULL(T0.U_DODCode,'') 难度等级,  
		ISNULL(T0.U_ItemArea,0) 工件面积,  
		ISNULL(T1.U_PLDoc,'') 排版单号,  
		ISNULL(T0.U_BaseQty,0) 基准量,  
		ISNULL(T0.U_AccMode,'A') 计费模式,  
		ISNULL(T0.U_AccRate,0) 费率,  
		ISNULL(T0.U_BaseTime,0) 单件标准工时,  
		ISNULL(T0.U_TType,'D') 时间单位  
 FROM   [@SJ_MMSDSPH] T0 RIGHT JOIN (SELECT DISTINCT A.DocEntry,B.LineId ,B.U_SGDoc,A.U_PLDoc FROM [@SJ_MMSFBAK]  A LEFT JOIN  [@SJ_MMSFBAK1] B ON A.DocEntry = B.DocEntry  WHERE A.DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' AND B.LineId = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.string)) & "' ) T1 ON T0.DocEntry = T1.U_SGDoc    
 WHERE  T0.DocEntry = ' " & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' "
                        RecordSet = PublicClass.PublicFun.RecordSet(Sql, Connection, "")

                        SumTime_Sql = "" &
                        "EXEC SJ_MMS_SumTime " & CDbl(RecordSet(0)("加工数量")) & "," &
                        CDbl(oForm.Items.Item("CQuaQty").Specific.string) & "," &
                        CDbl(RecordSet(0)("单件标准工时")) & "," &
                        CDbl(RecordSet(0)("准备时间")) & ",'" &
                        SqlText(Trim(RecordSet(0)("排版单号"))) & "','" &
                        SqlText(Trim(RecordSet(0)("施工单号"))) & "','" &
                        SqlText(Trim(RecordSet(0)("班组"))) & "','" &
                        SqlText(Trim(RecordSet(0)("工艺代码"))) & "','" &
                        SqlText(Trim(RecordSet(0)("工序序号"))) & "','" &
                        SqlText(Trim(RecordSet(0)("工序代码"))) & "','" &
                        SqlText(Trim(RecordSet(0)("难度等级"))) & "'," &
                        Trim(RecordSet(0)("工件面积")) & ""
                        Rec_DataRow = PublicClass.PublicFun.Get_DataRow(SumTime_Sql, Connection, "")
                        If Rec_DataRow.Length > 0 Then
                            oForm.Items.Item("CNSumTime").Specific.String = Rec_DataRow(0)(0)
                        Else
                            oForm.Items.Item("CNSumTime").Specific.String = 0
                        End If
                        If RecordSet.Length > 0 Then
                            If Trim(RecordSet(0)("计费模式")) = "A" Then
                                oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CQuaQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                            ElseIf Trim(RecordSet(0)("计费模式")) = "B" Then
                                If Trim(RecordSet(0)("时间单位")) = "A" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 86400))
                                ElseIf Trim(RecordSet(0)("时间单位")) = "B" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 3600))
                                ElseIf Trim(RecordSet(0)("时间单位")) = "C" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")) / 60))
                                ElseIf Trim(RecordSet(0)("时间单位")) = "D" Then
                                    oForm.Items.Item("CAccCost").Specific.String = ((CDbl(RecordSet(0)("单件标准工时")) * CDbl(oForm.Items.Item("CQuaQty").Specific.String) + CDbl(RecordSet(0)("准备时间"))) * Convert.ToDouble(CDec(RecordSet(0)("费率"))))
                                End If
                            ElseIf Trim(RecordSet(0)("计费模式")) = "C" Then
                                oForm.Items.Item("CAccCost").Specific.String = CDbl(oForm.Items.Item("CQuaQty").Specific.String) * Convert.ToDouble(CDec(RecordSet(0)("基准量"))) * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                            Else
                                SboApplication.SetStatusBarMessage("施工单【" & Trim(oForm.Items.Item("SGDoc").Specific.string) & "】计费模式丢失,请检查相关数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Finally
                    oForm.Freeze(False)
                End Try
            End If
        ElseIf pVal.ItemUID = "CScrQty" And pVal.ItemChanged = True And Not pVal.BeforeAction Then
            ' Scrap counts among the failed pieces, so it must be in 0..CFaiQty; e.g. CFaiQty 2
            ' rejects 3. A valid value changes nothing else, because scrap feeds neither hours nor
            ' cost here.
            If CDbl(oForm.Items.Item("CScrQty").Specific.String) > CDbl(oForm.Items.Item("CFaiQty").Specific.String) OrElse CDbl(oForm.Items.Item("CScrQty").Specific.String) < 0 Then '报废超过不合格数量
                SboApplication.SetStatusBarMessage("报废数量必须≥0 且 ≤不合格数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                DBSource.SetValue("U_CScrQty", 0, 0)
                BubbleEvent = False
                Exit Sub
            Else

            End If

        End If

    End Sub
    ''' <summary>
    ''' Handles clicks on save button 1, UpDate, DataLoad and LQCTemp. The BeforeAction checks for 1
    ''' and UpDate cancel the click through BubbleEvent. The after-click UpDate branch writes the
    ''' correction to the database and then saves the form. An exception anywhere in the body ends
    ''' the handler with no message.
    ''' </summary>
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim Rec_DataRow As DataRow()
        Dim BackSql As String = ""
        Dim BackSql_SGDoc As String = ""
        Dim BackSql_RWDoc As String = ""
        Dim BackSql_JHDoc As String = ""
        Dim ExSql As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        Dim DBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSREFB") 'DBDataSource,主数据源
        ' When this form's UID is registered in Form_ModuleHas, the click is cancelled and the
        ' mapped form is selected; execution then continues into the checks below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select() '已开菜单
        End If
        Try
            If pVal.ItemUID = "1" Then
                If pVal.BeforeAction Then
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        ' Clicks WL_XL before the checks, taking focus from the field being typed
                        ' in so its value is settled before it is read.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' In update mode the stored status is re-read from the database rather
                            ' than the form, so a record confirmed since it was opened cannot be
                            ' saved over; a missing status reads as P.
                            BackSql = " SELECT ISNULL(U_Status,'P') FROM [@SJ_MMSREFB] WHERE DocNum = '" & SqlText(Trim(DBSource.GetValue("DocNum", 0))) & "' "
                            RecordSet = PublicClass.PublicFun.RecordSet(BackSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                If RecordSet(0)(0) = "Y" Then
                                    SboApplication.SetStatusBarMessage("当前单据已确认，停止操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                        If Trim(oForm.Items.Item("RWDoc").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请录入需要冲销的报工单号，并加载数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If CDbl(oForm.Items.Item("CNFeeQty").Specific.String) < 0 Then
                            SboApplication.SetStatusBarMessage("更改后报工数量必须≥0！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Saving is refused when all five changed quantities equal their
                        ' originals, e.g. NFeeQty 10 and CNFeeQty 10 with the rest equal. Hours
                        ' and cost are not compared.
                        If CDbl(oForm.Items.Item("NFeeQty").Specific.string) = CDbl(oForm.Items.Item("CNFeeQty").Specific.string) AndAlso
                        CDbl(oForm.Items.Item("CheckQty").Specific.string) = CDbl(oForm.Items.Item("CCheckQty").Specific.string) AndAlso
                        CDbl(oForm.Items.Item("QuaQty").Specific.string) = CDbl(oForm.Items.Item("CQuaQty").Specific.string) AndAlso
                        CDbl(oForm.Items.Item("FaiQty").Specific.string) = CDbl(oForm.Items.Item("CFaiQty").Specific.string) AndAlso
                        CDbl(oForm.Items.Item("ScrQty").Specific.string) = CDbl(oForm.Items.Item("CScrQty").Specific.string) Then
                            SboApplication.SetStatusBarMessage("变更后内容与之前内容一致，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                End If
            ElseIf pVal.ItemUID = "UpDate" Then
                ' Pre-checks for the correction: the form must be in OK mode and not yet confirmed
                ' in the data source, a report must be loaded, the changed report quantity must
                ' not be negative, the quantities must differ, and hours must be nonzero when
                ' anything passed.
                If pVal.BeforeAction Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确认模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(DBSource.GetValue("U_Status", 0)) = "Y" Then
                        SboApplication.SetStatusBarMessage("当前单据已确认，停止操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(oForm.Items.Item("RWDoc").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("请录入需要冲销的报工单号，并加载数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If CDbl(oForm.Items.Item("CNFeeQty").Specific.String) < 0 Then
                        SboApplication.SetStatusBarMessage("更改后报工数量必须≥0！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If CDbl(oForm.Items.Item("NFeeQty").Specific.string) = CDbl(oForm.Items.Item("CNFeeQty").Specific.string) AndAlso
                    CDbl(oForm.Items.Item("CheckQty").Specific.string) = CDbl(oForm.Items.Item("CCheckQty").Specific.string) AndAlso
                    CDbl(oForm.Items.Item("QuaQty").Specific.string) = CDbl(oForm.Items.Item("CQuaQty").Specific.string) AndAlso
                    CDbl(oForm.Items.Item("FaiQty").Specific.string) = CDbl(oForm.Items.Item("CFaiQty").Specific.string) AndAlso
                    CDbl(oForm.Items.Item("ScrQty").Specific.string) = CDbl(oForm.Items.Item("CScrQty").Specific.string) Then
                        SboApplication.SetStatusBarMessage("变更后内容与之前内容一致，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' E.g. CQuaQty 5 with CNSumTime 0 is refused, which blocks a correction whose
                    ' hours lookup returned nothing.
                    If CDbl(oForm.Items.Item("CQuaQty").Specific.string) > 0 AndAlso CDbl(oForm.Items.Item("CNSumTime").Specific.string) = 0 Then
                        SboApplication.SetStatusBarMessage("合格数量＞0时所得工时必须＞0，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' Looks up the layout program in @SJ_MMSPRLO linked to the report header.
                    ' Status C stops the correction, and a report without a layout number returns
                    ' no row and passes this check.
                    BackSql = " SELECT U_Status FROM [@SJ_MMSPRLO] WHERE Code = (SELECT U_PLDoc FROM [@SJ_MMSFBAK] WHERE DocEntry = '" & SqlText(Trim(DBSource.GetValue("U_RWDoc", 0))) & "' AND ISNULL(U_PLDoc,'')<>'')"
                    RecordSet = PublicClass.PublicFun.RecordSet(BackSql, Connection, "")

                    If RecordSet.Length > 0 Then
                        If Trim(RecordSet(0)(0)) = "C" Then
                            SboApplication.SetStatusBarMessage("当前报工单所对应排版程式号已经取消，操作停止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                Else
                    ' After the click, reads report line RWDoc/RWLine for its order type, repair
                    ' order, source report and layout program and line. With no such line nothing
                    ' is written and the status stays unchanged.
                    BackSql = "" &
                    " SELECT TOP 1 T0.DocEntry 报工单号, 
			 ISNULL(T0.U_SGDoc,'') 施工单号,  
		     ISNULL(T0.U_DocType,'') 工单类型 , 
		     ISNULL(T0.U_DSPHDoc,'') 返修工单,  
		     ISNULL(T0.U_FrPRFB,'') 来源报工单,  
		     ISNULL(T0.U_PLDoc,'') 排版程式号,  
		     ISNULL(T0.U_PLLineId,'') 排版程式行  
 FROM   [@SJ_MMSFBAK1] T0    
 WHERE  T0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' AND T0.LineId = '" & SqlText(Trim(oForm.Items.Item("RWLine").Specific.string)) & "'"
                    Dim BackSql_Rec As DataRow()
                    BackSql_Rec = PublicClass.PublicFun.Get_DataRow(BackSql, Connection, "")

                    If BackSql_Rec.Length > 0 Then
                        Try
                            ' Each construction-order total moves by original minus changed. E.g.
                            ' NFeeQty 10 and CNFeeQty 7 subtract 3 from U_FeeQty and add 3 to
                            ' U_WIPQty; check, qualified, failed, scrap, hours and cost use the
                            ' same delta form.
                            BackSql = "" &
                           " UPDATE [@SJ_MMSDSPH] SET U_FeeQty = ISNULL(U_FeeQty,0) - (" & CDbl(oForm.Items.Item("NFeeQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & "),
U_CheckQty = ISNULL(U_CheckQty,0) - (" & CDbl(oForm.Items.Item("CheckQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CCheckQty").Specific.String) & "),
U_WIPQty = ISNULL(U_WIPQty,0) + (" & CDbl(oForm.Items.Item("NFeeQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & "),
U_QuaQty = ISNULL(U_QuaQty,0) - (" & CDbl(oForm.Items.Item("QuaQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CQuaQty").Specific.String) & "),
U_FaiQty = ISNULL(U_FaiQty,0) - (" & CDbl(oForm.Items.Item("FaiQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CFaiQty").Specific.String) & "),
U_ScrQty = ISNULL(U_ScrQty,0) - (" & CDbl(oForm.Items.Item("ScrQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CScrQty").Specific.String) & "),
U_SumTime = ISNULL(U_SumTime,0) - (" & CDbl(oForm.Items.Item("NSumTime").Specific.String) & "-" & CDbl(oForm.Items.Item("CNSumTime").Specific.String) & "),
U_AccCost = ISNULL(U_AccCost,0) - (" & CDbl(oForm.Items.Item("AccCost").Specific.String) & "-" & CDbl(oForm.Items.Item("CAccCost").Specific.String) & ")
WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "'"
                            ' Order type B also lowers U_RepaWkQty on the repair order by the same
                            ' report-quantity delta.
                            If Trim(BackSql_Rec(0)("工单类型")) = "B" Then ' 返修单额外更新
                                BackSql_RWDoc = " UPDATE [@SJ_MMSDSPH] SET U_RepaWkQty = ISNULL( U_RepaWkQty,0) -(" & CDbl(oForm.Items.Item("NFeeQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & ")
WHERE DocEntry = '" & SqlText(Trim(BackSql_Rec(0)("返修工单"))) & "'"

                            Else
                                BackSql_RWDoc = ""
                            End If
                            ' With an original CheckQty of at least 0, the report line is
                            ' overwritten with every changed value. Otherwise only its U_NFeeQty
                            ' moves by the report-quantity delta.
                            If CDbl(oForm.Items.Item("CheckQty").Specific.string) >= 0 Then '防止生成的负值时，是负检验时，允许为0，但NFeeQty恒大于等于0
                                BackSql_SGDoc = "" &
                                " UPDATE [@SJ_MMSFBAK1] SET  U_NFeeQty = " & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & ",
U_CheckQty = " & CDbl(oForm.Items.Item("CCheckQty").Specific.String) & ",
U_QuaQty = " & CDbl(oForm.Items.Item("CQuaQty").Specific.String) & ",
U_FaiQty = " & CDbl(oForm.Items.Item("CFaiQty").Specific.String) & ",
U_ScrQty = " & CDbl(oForm.Items.Item("CScrQty").Specific.String) & ",
U_NSumTime = " & CDbl(oForm.Items.Item("CNSumTime").Specific.String) & ",
U_AccCost = " & CDbl(oForm.Items.Item("CAccCost").Specific.String) & "
 WHERE  DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' AND LineId = '" & SqlText(Trim(oForm.Items.Item("RWLine").Specific.string)) & "'"
                            Else '删除的一行
                                BackSql_SGDoc = "UPDATE [@SJ_MMSFBAK1] SET U_NFeeQty = ISNULL(U_NFeeQty,0) - (" & CDbl(oForm.Items.Item("NFeeQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & ") 
 WHERE  DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' AND LineId = '" & SqlText(Trim(oForm.Items.Item("RWLine").Specific.string)) & "'"
                            End If
                            '更新报工单关联的来的单，进行初步验收
                            If Trim(BackSql_Rec(0)("来源报工单")) <> "" AndAlso CDbl(oForm.Items.Item("CheckQty").Specific.string) >= 0 Then ' 来源报工单必须更新数量等于0原因同上
                                ' The source report in @SJ_MMSPRFB has its quantity, qualified
                                ' quantity and hours overwritten, not adjusted, and only when
                                ' CheckQty is at least 0.
                                BackSql_JHDoc = "" &
                                " UPDATE [@SJ_MMSPRFB] SET U_NFeeQty = " & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & ",
U_QuaQty = " & CDbl(oForm.Items.Item("CQuaQty").Specific.String) & ",
U_NSumTime = " & CDbl(oForm.Items.Item("CNSumTime").Specific.String) & "
WHERE DocEntry = '" & SqlText(Trim(BackSql_Rec(0)("来源报工单"))) & "'"
                            Else
                                BackSql_JHDoc = ""

                            End If


                            ' With a layout program, its line's U_PlFeeQty and the order's
                            ' U_HFPLQty both drop by the report-quantity delta. The two UPDATEs
                            ' are joined into one string.
                            If Trim(BackSql_Rec(0)("排版程式号")) <> "" Then
                                ExSql = " UPDATE [@SJ_MMSPRLO1] SET U_PlFeeQty = ISNULL(U_PlFeeQty,0) -(" & CDbl(oForm.Items.Item("NFeeQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & ")
WHERE Code = '" & SqlText(Trim(BackSql_Rec(0)("排版程式号"))) & "' AND LineId = '" & SqlText(Trim(BackSql_Rec(0)("排版程式行"))) & "' " & " " & "UPDATE [@SJ_MMSDSPH] SET U_HFPLQty = ISNULL(U_HFPLQty,0) - (" & CDbl(oForm.Items.Item("NFeeQty").Specific.String) & "-" & CDbl(oForm.Items.Item("CNFeeQty").Specific.String) & ")" &
                      "WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "'"
                            Else
                                ExSql = ""
                            End If

                            ' The statements are concatenated into one batch and sent with a
                            ' single RecordSet call, and empty parts contribute nothing. The
                            ' construction-order update is always part of it; the other parts
                            ' depend on the line's data.
                            Dim Sql As String = BackSql & BackSql_RWDoc & BackSql_SGDoc & BackSql_JHDoc & ExSql
                            PublicClass.PublicFun.RecordSet(Sql, Connection, "")
                        Catch ex As Exception
                            ' A failure shows a message box, cancels the event and returns before
                            ' U_Status is set, so the record is not saved as confirmed.
                            SboApplication.MessageBox("冲销失败！")
                            BubbleEvent = False
                            Exit Sub
                        End Try
                        ' After the batch, status Y is set, the form is forced into update mode
                        ' and button 1 is clicked to save it. From then on both the save check and
                        ' the UpDate check refuse further changes.
                        DBSource.SetValue("U_Status", 0, "Y")
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        SboApplication.MessageBox("冲销成功！")
                    End If
                End If

            ElseIf pVal.ItemUID = "DataLoad" Then
                ' Runs after the click and only in add mode. Reads every line of report RWDoc,
                ' narrowed to the entered SGDoc when there is one.
                If Not pVal.BeforeAction Then
                    Dim DocSql As String = ""
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(oForm.Items.Item("RWDoc").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("请录入需要冲销的报工单号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    If Trim(oForm.Items.Item("SGDoc").Specific.String) <> "" Then
                        DocSql = "And U_SGDoc = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "'"
                    End If
                    BackSql = "" &
        " SELECT DocEntry 报工单号, 
        LineId 报工行号,  
        ISNULL(U_SGDoc ,'')施工单号, 
        ISNULL(U_WODoc,'') 生产单号,  
        ISNULL(U_RTCode,'') 工艺代码,  
        ISNULL(U_OPCode,'') 工序代码,  
        ISNULL(U_STime,0) 单件标准工时,  
        ISNULL(U_PTime,0) 准备时间,  
		 ISNULL(U_NFeeQty,0) 本次报工数量, 
        ISNULL(U_IsCheck,'N') 需检验,  
        ISNULL(U_CheckQty,0) 检验数量,  
        ISNULL(U_QuaQty,0) 合格数量,  
        ISNULL(U_FaiQty,0) 不合格数量,  
        ISNULL(U_ScrQty,0) 报废数量,  
        ISNULL(U_NSumTime,0) 本次报工总工时, 
        ISNULL(U_AccCost,0) 本次报工费用 
 FROM [@SJ_MMSFBAK1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.String)) & "'" & DocSql & ""
                    Rec_DataRow = PublicClass.PublicFun.Get_DataRow(BackSql, Connection, "")
                    If Rec_DataRow.Length > 0 Then
                        ' More than one matching line means the report covers several construction
                        ' orders. SGDoc is enabled for the user to pick one and press DataLoad
                        ' again, and nothing is loaded. No matching line also loads nothing,
                        ' without a message.
                        If Rec_DataRow.Length > 1 Then
                            SboApplication.SetStatusBarMessage("当前报工单关联施工单超过一个，请选择一个施工单号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            oForm.Items.Item("SGDoc").Enabled = True
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Try
                            oForm.Freeze(True)
                            ' Copies the original line into the header; the changed C-fields are
                            ' left for the user and the validate handlers to fill.
                            With oForm.DataSources.DBDataSources.Item("@SJ_MMSREFB")
                                .SetValue("U_RWDoc", 0, Rec_DataRow(0)("报工单号"))
                                .SetValue("U_RWLine", 0, Rec_DataRow(0)("报工行号"))
                                .SetValue("U_SGDoc", 0, Rec_DataRow(0)("施工单号"))
                                .SetValue("U_IsCheck", 0, Rec_DataRow(0)("需检验"))
                                .SetValue("U_WODoc", 0, Rec_DataRow(0)("生产单号"))
                                .SetValue("U_RTCode", 0, Rec_DataRow(0)("工艺代码"))
                                .SetValue("U_OPCode", 0, Rec_DataRow(0)("工序代码"))
                                .SetValue("U_BaseTime", 0, Rec_DataRow(0)("单件标准工时"))
                                .SetValue("U_PTime", 0, Rec_DataRow(0)("准备时间"))
                                .SetValue("U_NFeeQty", 0, Rec_DataRow(0)("本次报工数量")) '检验员提取
                                .SetValue("U_CheckQty", 0, Rec_DataRow(0)("检验数量"))
                                .SetValue("U_QuaQty", 0, Rec_DataRow(0)("合格数量"))
                                .SetValue("U_FaiQty", 0, Rec_DataRow(0)("不合格数量"))
                                .SetValue("U_ScrQty", 0, Rec_DataRow(0)("报废数量"))
                                .SetValue("U_NSumTime", 0, Rec_DataRow(0)("本次报工总工时"))
                                .SetValue("U_AccCost", 0, Rec_DataRow(0)("本次报工费用"))
                            End With
                        Catch ex As Exception

                        Finally
                            oForm.Freeze(False)
                        End Try

                    End If
                End If
            ElseIf pVal.ItemUID = "LQCTemp" Then
                ' After the click, opens the inspection-record template form for the QCTemp entry
                ' when that entry exists in @SJ_MMSMMTS, clicks F1 on it and shows it.
                If Not pVal.BeforeAction Then
                    Dim sQCTemp As String = Trim(oForm.Items.Item("QCTemp").Specific.string)
                    BackSql = " select DocEntry from [@SJ_MMSMMTS] where DocEntry = '" & SqlText(sQCTemp) & "'"
                    RecordSet = PublicClass.PublicFun.RecordSet(BackSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        ' oForm now refers to the newly created template form, so the F1 click and
                        ' Visible apply to it and not to this form.
                        oForm = FormCreate_NC(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.检验记录_模版.xml"), RecordSet(0)(0), FormCount, sTitleKeyName, "DocEntry")
                        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Visible = True
                    End If


                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Loads form XML from the stream and makes its uid unique by appending _FormCount, e.g. uid X
    ''' with FormCount 3 becomes X_3 and FormCount becomes 4. It opens the form with
    ''' LoadBatchActions, then switches to find mode, writes sDoc into sItemUID and clicks 1 to run
    ''' the search, leaving that field disabled.
    ''' </summary>
    Private Overloads Function FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As System.IO.Stream _
        , ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "" _
            , Optional ByVal sItemUID As String = "DocEntry") As SAPbouiCOM.Form '创建新FORM
        Dim oForm As SAPbouiCOM.Form
        Dim UniqueId As String
        Dim xmlDoc As New Xml.XmlDocument()
        Dim sXml As String
        ' Disposing the reader at the end of Using also closes the stream that was passed in.
        Using sr As New System.IO.StreamReader(FileStream)
            sXml = sr.ReadToEnd() '将文件流读到字符串中
        End Using
        xmlDoc.LoadXml(sXml)
        UniqueId = xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = UniqueId
        ' FormCount is ByRef, so the caller's counter advances and the next form gets the
        ' following suffix.
        FormCount = FormCount + 1
        SBO_Application.LoadBatchActions(xmlDoc.InnerXml)
        oForm = SBO_Application.Forms.Item(UniqueId) '可执行xml,找到唯一的form对象,拽托过程,还无EventHandler
        If SBO_Application.Forms.ActiveForm Is Nothing Then
        ElseIf SBO_Application.Forms.ActiveForm.UniqueID = UniqueId Then
        End If
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        ' The key field is enabled only for the search and disabled again after it, so the user
        ' cannot retype the number of the document found.
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        Return oForm
    End Function
    ''' <summary>
    ''' After a successful press of 1, refills the user and date defaults if the form is now in add
    ''' mode, or disables the add menu if it is in OK mode.
    ''' </summary>
    Private Sub et_ITEM_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If Not pVal.BeforeAction Then
            If pVal.ItemUID = "1" And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then ' 操作后，成功
                oForm.Freeze(True)
                Set_FormData(oForm)
                oForm.Freeze(False)

            ElseIf pVal.ItemUID = "1" And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                oForm.EnableMenu("1282", False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Before the menu action, creates the form from the embedded resource docFormXml. Super users,
    ''' and users whose MPS_REFB right is F, get the defaults, and the F-right users also get all
    ''' modes. Every other user gets OK mode, with SupportedModes set to afm_View and then increased
    ''' by 4.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        If pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, sTitleKeyName)
            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicClass.PublicFun.Get_FormRight("MPS_REFB", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All '设置所有模式可用
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Writes the current system user into DocUser and 0 into DocDate through Set_ItemValue,
    ''' passing WL_XL each time. Errors are ignored, and Finally always unfreezes the form.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub
End Class
End Namespace
