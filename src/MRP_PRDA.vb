' Handles item events for a material requirements form with two matrices, Mat1 and Mat2, and sends
' each event type to a private handler. When a QTY cell on Mat2 is edited, the child-row
' quantities in @SJ_MMS100T are rescaled using ratios returned by the SJ_ChangeQty procedure.
' Double-clicking ReType opens an outsourcing supplier form, either prefilled for a new record or
' searched to an existing one. Link presses open routing and BOM version forms. Queries are built
' from cell values escaped by SqlLiteral, and results go through the shared
' GlobalObject.RecordSet, so each result must be read before the next query replaces it.
Imports PublicClass
Namespace MMS
Partial Public Class MRP_PRDA
    Inherits BaseForm

    Private sTable As String = "@SJ_MMS100L"
    Private sUpdateStr As String

    ''' <summary>
    ''' Doubles each single quote so a cell value can sit inside a quoted T-SQL literal without
    ''' ending it. For example, O'Neil becomes O''Neil. Nothing becomes an empty string, so the
    ''' query then compares against ''.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' If this form has a child registered in Form_ModuleHas, the event is cancelled and the
        ' child is brought to the front, so the child behaves like a modal dialog. The Select
        ' below still runs for the event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Call Item_Click(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Call Item_ITEM_PRESSED(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Runs before the close completes. The update has no filter besides lot = 'N', so
                ' it resets every such row in SJ_MMSPOQTY, not only rows tied to this form.
                If pVal.BeforeAction Then
                    Dim sSQLStr As String
                    sSQLStr = " update SJ_MMSPOQTY set lot = '' where isnull(lot,'') = 'N' "
                    PublicClass.PublicFun.Get_DataRow(sSQLStr, GlobalObject.Connection, "")
                End If
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                If pVal.BeforeAction = False Then
                    Dim oMat As SAPbouiCOM.Matrix
                    oMat = oForm.Items.Item(pVal.ItemUID).Specific
                    ' A routing-code link on Mat2 opens the standard routing card form only when
                    ' the code exists in [@SJ_MMSROUM]. The routing card form then replaces oForm
                    ' for the rest of this branch.
                    If pVal.ColUID = "RTCode" And pVal.ItemUID = "Mat2" Then
                        Dim sSqlStr As String
                        sSqlStr = " select Code from [@SJ_MMSROUM] where Code = '" & SqlLiteral(oMat.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "'"
                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSqlStr, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            oForm = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.标准工艺卡.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                            oForm.Visible = True
                        End If
                    End If
                    ' For any linked column, a generic linked form is opened. FormCount advances
                    ' only if that call does not throw. Freeze(False) applies to whatever oForm
                    ' now refers to, which may be the routing card form opened above.
                    Try
                        SysInit.LinkForm_Create.LinkForm_Create(oMat.Columns.Item(pVal.ColUID).ExtendedObject.LinkedObjectType, oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, GlobalObject.FormCount, GlobalObject.SboApplication, GlobalObject.Connection)
                        GlobalObject.FormCount = GlobalObject.FormCount + 1
                    Catch ex As Exception
                    Finally
                        oForm.Freeze(False)
                    End Try
                End If
                ' Called for every link press, both before and after the action. It does its own
                ' filtering for the BOM column.
                Call MATRIX_LINK_PRESSED(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Call DOUBLE_CLICK(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                Call VALIDATE_CLICK(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
        End Select
    End Sub

    ''' <summary>
    ''' After a QTY edit on Mat2, the user can choose to rescale the quantities of the lower-level
    ''' rows that share the edited row's plan number and line.
    ''' </summary>
    Private Sub VALIDATE_CLICK(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim oMat As SAPbouiCOM.Matrix
        oMat = oForm.Items.Item("Mat2").Specific
        If pVal.BeforeAction = False And pVal.ItemChanged = True And pVal.ItemUID = "Mat2" And pVal.ColUID = "QTY" Then
            Dim iChk As Integer
            iChk = GlobalObject.SboApplication.MessageBox("是否希望同步调整下级订单的需求数量?", 1, "调整", "取消")
            ' The second button returns 2 and exits. The new QTY stays in the cell, but the
            ' lower-level quantities are left unchanged.
            If iChk = 2 Then
                Exit Sub
            End If
            oForm.Freeze(True)
            Dim sSQLStr As String
            ' The procedure is called with the edited item code and 'V1'. The loop below reads the
            ' Father, ChildCode and Quantity columns from each returned row. If no rows come back,
            ' nothing is rescaled, but the matrix is still reloaded and refocused.
            sSQLStr = " exec SJ_ChangeQty '" & SqlLiteral(oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' ,'V1' "
            Dim oDBR() As DataRow
            oDBR = PublicClass.PublicFun.Get_DataRow(sSQLStr, GlobalObject.Connection, "")
            If oDBR.Length > 0 Then
                Dim dQty As Double
                ' The cell text is converted implicitly to Double, so a non-numeric entry raises
                ' an exception here while the form is still frozen.
                dQty = oMat.Columns.Item("QTY").Cells.Item(pVal.Row).Specific.string
                Dim sMPSNO As String = Trim(oMat.Columns.Item("MPSNO").Cells.Item(pVal.Row).Specific.string)
                Dim sMPSLN As String = Trim(oMat.Columns.Item("MPSLN").Cells.Item(pVal.Row).Specific.string)
                Dim oDBS As SAPbouiCOM.DBDataSource
                oDBS = oForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                ' Flushing first copies the matrix, including the just-edited QTY, into the data
                ' source, so the loop compares against current values. Without it, the
                ' LoadFromDataSource call below would discard the user's edit.
                oMat.FlushToDataSource()
                For i = 0 To oDBS.Size - 1
                    For j = 0 To oDBR.Count - 1
                        ' Only rows of the edited line's plan line (MPSNO/MPSLN) are checked, so
                        ' another plan line with the same parent keeps its quantities. Each row
                        ' matching a Father/ChildCode pair is updated. Example: Quantity 2.5 with
                        ' a new QTY of 4 sets U_Qty to 10.
                        If Trim(oDBS.GetValue("U_FItemCode", i)) = Trim(oDBR(j)("Father")) And Trim(oDBS.GetValue("U_ItemCode", i)) = Trim(oDBR(j)("ChildCode")) And Trim(oDBS.GetValue("U_MPSNO", i)) = sMPSNO And Trim(oDBS.GetValue("U_MPSLN", i)) = sMPSLN Then
                            oDBS.SetValue("U_Qty", i, oDBR(j)("Quantity") * dQty)
                        Else
                        End If
                    Next
                Next
            End If
            ' Reloading shows the rescaled U_Qty values, because SetValue changes only the data
            ' source.
            oMat.LoadFromDataSource()

            ' The click returns focus to the edited QTY cell after the reload has redrawn the
            ' matrix.
            oMat.Columns.Item("QTY").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
            oForm.Freeze(False)
        End If
    End Sub


    ''' <summary>
    ''' When ReType on Mat2 is double-clicked and its value is "O", an outsourcing supplier form is
    ''' opened for that plan row. A settled document blocks this.
    ''' </summary>
    Private Sub DOUBLE_CLICK(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        If pVal.ItemUID = "Mat2" And pVal.ColUID = "ReType" Then
            ' This check runs both before and after the action. Before the action, setting
            ' BubbleEvent to False cancels the double-click on a settled document.
            If Trim(oForm.DataSources.DBDataSources.Item("@SJ_MMS100H").GetValue("U_Status", 0)) = "Y" Then
                PublicClass.PublicFun.Set_StatusBarMessage(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "单据已结算!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                BubbleEvent = False
                Exit Sub
            End If
            Dim oMat As SAPbouiCOM.Matrix
            oMat = oForm.Items.Item("Mat2").Specific
            ' Only after the action, and only when the ReType combo currently has "O" selected.
            ' The repeated ColUID test is already guaranteed by the outer If.
            If pVal.ColUID = "ReType" AndAlso pVal.BeforeAction = False AndAlso oMat.Columns.Item("ReType").Cells.Item(pVal.Row).Specific.selected IsNot Nothing AndAlso oMat.Columns.Item("ReType").Cells.Item(pVal.Row).Specific.selected.value = "O" Then
                Dim sSQLStr As String

                ' Takes the first component of this product's BOM version whose item has property
                ' group 64 set. Its item code becomes U_FItemCode, and its u_qty times the row QTY
                ' gives the outsourced quantity. For example, QTY 10 and u_qty 1.5 give dQty 15.
                sSQLStr = " select top 1 t3.ItemCode, t2.u_qty from [@sj_mmsbomc] t1 left join [@sj_mmsbomc1] t2 on t1.DocEntry = t2.DocEntry left join OITM t3 on t2.U_ItemCode = t3.ItemCode " & _
                    " where t1.u_prdcode = '" & SqlLiteral(oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' and t1.u_bomcode = '" & SqlLiteral(oMat.Columns.Item("BOM").Cells.Item(pVal.Row).Specific.string) & "' and T3.QryGroup64 = 'Y'  "
                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQLStr, GlobalObject.Connection, "")
                If GlobalObject.RecordSet.Length > 0 Then
                    Dim sitemcode As String
                    Dim sfathercode As String
                    Dim smpsno As String
                    Dim smpsln As String
                    Dim dQty As Double
                    Dim sitemcode1 As String
                    sitemcode = oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                    sfathercode = oMat.Columns.Item("FItemCode").Cells.Item(pVal.Row).Specific.string
                    smpsno = oMat.Columns.Item("MPSNO").Cells.Item(pVal.Row).Specific.string
                    smpsln = oMat.Columns.Item("MPSLN").Cells.Item(pVal.Row).Specific.string
                    dQty = oMat.Columns.Item("QTY").Cells.Item(pVal.Row).Specific.string * GlobalObject.RecordSet(0)(1)
                    sitemcode1 = GlobalObject.RecordSet(0)(0)
                    ' Looks for an existing outsourcing record with the same item, father item,
                    ' plan number and plan line. The result decides below whether a new record is
                    ' prefilled or the existing one is loaded.
                    sSQLStr = " select DocNum from [@SJ_MMSOUT]  where U_ItemCode = '" & SqlLiteral(sitemcode) & "' and U_Father = '" & SqlLiteral(sfathercode) & "' " & _
                        " and U_Doc = '" & SqlLiteral(smpsno) & "' and U_LineID = '" & SqlLiteral(smpsln) & " ' "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQLStr, GlobalObject.Connection, "")

                    ' The new form is registered in both directions: this form maps to the child,
                    ' which drives the redirect in ItemEvent, and the child maps back to this
                    ' form.
                    oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外供应商指定.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                    oForm.Freeze(True)
                    GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                    ' With no existing record, one matrix row is added and the header fields are
                    ' set from the plan row. CardCode and Qty are filled only when the item master
                    ' has a default supplier. U_Qty is set either way.
                    If GlobalObject.RecordSet.Length = 0 Then
                        oMat = oForm.Items.Item("Matrix").Specific
                        oMat.AddRow(1)
                        sSQLStr = " select isnull(cardcode,'') from oitm where itemcode = '" & SqlLiteral(sitemcode) & "' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQLStr, GlobalObject.Connection, "")
                        ' The isnull in the query turns a missing supplier into an empty string.
                        ' If the item code itself is not in OITM, no row comes back and
                        ' RecordSet(0) fails.
                        If GlobalObject.RecordSet(0)(0) <> "" Then
                            oMat.Columns.Item("CardCode").Cells.Item(1).Specific.string = GlobalObject.RecordSet(0)(0)
                            oMat.Columns.Item("Qty").Cells.Item(1).Specific.string = dQty
                        End If
                        Dim oDBD As SAPbouiCOM.DBDataSource
                        oDBD = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUT")
                        oDBD.SetValue("U_ItemCode", 0, sitemcode)
                        oDBD.SetValue("U_Father", 0, sfathercode)
                        oDBD.SetValue("U_FItemCode", 0, sitemcode1)
                        oDBD.SetValue("U_Doc", 0, smpsno)
                        oDBD.SetValue("U_LineID", 0, smpsln)
                        oDBD.SetValue("U_Qty", 0, dQty)
                    Else
                        ' With an existing record, the form is put in find mode, the DocNum is
                        ' entered, and button "1" is pressed so the form loads that record.
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Specific.string = GlobalObject.RecordSet(0)(0)
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If

                    oForm.Freeze(False)
                Else
                    ' When no flagged component is found, the same form is opened, but with
                    ' quantity 0 and an empty U_FItemCode. The user then fills these in by hand
                    ' after the message.
                    GlobalObject.SboApplication.MessageBox("该物料清单无法找到外加工费用物料，请手动设置!", 1, "Ok")
                    Dim sitemcode As String
                    Dim sfathercode As String
                    Dim smpsno As String
                    Dim smpsln As String
                    Dim dQty As Double
                    Dim sitemcode1 As String
                    sitemcode = oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                    sfathercode = oMat.Columns.Item("FItemCode").Cells.Item(pVal.Row).Specific.string
                    smpsno = oMat.Columns.Item("MPSNO").Cells.Item(pVal.Row).Specific.string
                    smpsln = oMat.Columns.Item("MPSLN").Cells.Item(pVal.Row).Specific.string
                    dQty = 0.0
                    sitemcode1 = ""
                    sSQLStr = " select DocNum from [@SJ_MMSOUT]  where U_ItemCode = '" & SqlLiteral(sitemcode) & "' and U_Father = '" & SqlLiteral(sfathercode) & "' " & _
                        " and U_Doc = '" & SqlLiteral(smpsno) & "' and U_LineID = '" & SqlLiteral(smpsln) & " ' "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQLStr, GlobalObject.Connection, "")

                    oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外供应商指定.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                    oForm.Freeze(True)
                    GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                    If GlobalObject.RecordSet.Length = 0 Then
                        oMat = oForm.Items.Item("Matrix").Specific
                        oMat.AddRow(1)
                        sSQLStr = " select isnull(cardcode,'') from oitm where itemcode = '" & SqlLiteral(sitemcode) & "' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQLStr, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet(0)(0) <> "" Then
                            oMat.Columns.Item("CardCode").Cells.Item(1).Specific.string = GlobalObject.RecordSet(0)(0)
                            oMat.Columns.Item("Qty").Cells.Item(1).Specific.string = dQty
                        End If
                        Dim oDBD As SAPbouiCOM.DBDataSource
                        oDBD = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUT")
                        oDBD.SetValue("U_ItemCode", 0, sitemcode)
                        oDBD.SetValue("U_Father", 0, sfathercode)
                        oDBD.SetValue("U_FItemCode", 0, sitemcode1)
                        oDBD.SetValue("U_Doc", 0, smpsno)
                        oDBD.SetValue("U_LineID", 0, smpsln)
                        oDBD.SetValue("U_Qty", 0, dQty)
                    Else
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Specific.string = GlobalObject.RecordSet(0)(0)
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If

                    oForm.Freeze(False)
                End If

            End If
        End If
    End Sub
    Private Sub MATRIX_LINK_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        If pVal.ColUID = "BOM" And pVal.BeforeAction = False And (pVal.ItemUID = "Mat1" Or pVal.ItemUID = "Mat2") Then
            Dim oMat As SAPbouiCOM.Matrix
            oMat = oForm.Items.Item(pVal.ItemUID).Specific
            Dim sSQLStr As String
            sSQLStr = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & SqlLiteral(oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' and u_bomcode = '" & SqlLiteral(oMat.Columns.Item("BOM").Cells.Item(pVal.Row).Specific.string) & "'  "
            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQLStr, GlobalObject.Connection, "")
            If GlobalObject.RecordSet.Length > 0 Then
                oForm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.BOM版本管理.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, MMS_INIT.sTitleKeyName, "DocNum")
                oForm.Visible = True
            End If
        End If
    End Sub

End Class
End Namespace
