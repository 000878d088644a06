' Handles a picker form where the user chooses a production order, then a route, then an
' operation, and copies the matching dispatch record from [@SJ_MMSDSPH] into the header of a
' parent form. Typing the order fires the validate branch, which fills the route combo. Choosing a
' route fills the operation combo. The Select click queries the full record, writes it to the
' parent's @SJ_MMSPRFB data source and closes the picker. The OP1/OP2 option pair narrows every
' query by U_DocType. Module_FormModuleHas links this form's UID to its parent's, and closing the
' form removes the entries in both shared maps.
Imports SAPbouiCOM
Imports System.Collections.Generic

Namespace MMS
    Public Class MPS_PRFB1_SELDAREX : Inherits BaseForm
        Sub New()
        End Sub

        ''' <summary>
        ''' The click, validate and combo branches rebuild their SQL from the current form values on
        ''' every event, so each query reflects whatever the order, route, operation and option
        ''' button hold at that moment.
        ''' </summary>
        Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form
            Dim oParentForm As SAPbouiCOM.Form
            Dim oDR() As DataRow

            Dim SqlStr As String
            Dim ListStr As String
            Dim OPListStr As String

            oForm = SboApplication.Forms.Item(FormUID)

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK '单击事件
                    ' Clear acts only on the after-action pass and empties the order text and both
                    ' combos.
                    If pVal.ItemUID = "Clear" AndAlso pVal.BeforeAction = False Then
                        oForm.DataSources.UserDataSources.Item("WODoc").Value = ""

                        OPListStr = " "
                        ' A single space as the list query, with the extra True flag, is the same
                        ' call the validate branch makes when no route matches, so the route and
                        ' operation combos do not keep choices from an earlier order.
                        PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "RTCode", Connection, True)

                        OPListStr = " "
                        PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "OPCode", Connection, True)
                    ElseIf (pVal.ItemUID = "OP1" OrElse pVal.ItemUID = "OP2") AndAlso pVal.BeforeAction = False Then
                        ' Switching between OP1 and OP2 changes the U_DocType filter, so the order
                        ' and both combos are emptied just as Clear does; otherwise route and
                        ' operation lists built under the old filter would remain.
                        oForm.DataSources.UserDataSources.Item("WODoc").Value = ""

                        OPListStr = " "
                        PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "RTCode", Connection, True)

                        OPListStr = " "
                        PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "OPCode", Connection, True)
                    ElseIf pVal.ItemUID = "Select" AndAlso pVal.BeforeAction = False Then
                        Dim oDBDS As SAPbouiCOM.DBDataSource
                        Dim WhereStr As String = ""
                        ' All three inputs are required. The first blank one stops the click with
                        ' a status-bar message and BubbleEvent False, so no query runs and the
                        ' form stays open.
                        If Trim(oForm.DataSources.UserDataSources.Item("WODoc").Value) = "" Then
                            SboApplication.SetStatusBarMessage("缺少字段信息！字段 生产订单!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oForm.DataSources.UserDataSources.Item("RTCode").Value) = "" Then
                            SboApplication.SetStatusBarMessage("缺少字段信息！字段 工艺代码", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oForm.DataSources.UserDataSources.Item("OPCode").Value) = "" Then
                            SboApplication.SetStatusBarMessage("缺少字段信息！字段 工序代码", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' OP1 limits rows to doc types A or B and OP2 limits them to C. If neither
                        ' reports selected, WhereStr stays empty and no doc-type filter is added.
                        If oForm.Items.Item("OP1").Specific.selected = True Then
                            WhereStr = "AND (U_DocType = 'A' OR U_DocType = 'B')"
                        ElseIf oForm.Items.Item("OP2").Specific.selected = True Then
                            WhereStr = "AND U_DocType = 'C'"

                        End If

                        ' Every copied column is read under a Chinese alias, and the SetValue
                        ' calls below look those aliases up by name, so renaming an alias here
                        ' needs the same change there. ISNULL supplies defaults: 'A' for doc type,
                        ' 'Y' for inspection, 'E' for check type, 0 for numbers and empty text
                        ' otherwise. CONVERT style 112 turns both dates into eight-digit yyyymmdd
                        ' text. Each typed value has its single quotes doubled before it is placed
                        ' between quotes.
                        SqlStr = " SELECT DocEntry 施工单号, " & _
                                  "        ISNULL(U_DocType,'A') 单据类型, " & _
                                  "        ISNULL(U_CardCodeC,'') 客户编号, " & _
                                  "        ISNULL(U_CardNameC,'') 客户名称, " & _
                                  "        ISNULL(U_ItemCode,'') 产品编号, " & _
                                  "        ISNULL(U_ItemName,'') 产品名称 , " & _
                                  "        ISNULL(U_RTCode,'') 工艺代码, " & _
                                  "        ISNULL(U_RTName,'') 工艺名称, " & _
                                  "        ISNULL(U_Shift,'') 班组编码, " & _
                                  "        ISNULL(U_TeamName,'') 班组名称, " & _
                                  "        ISNULL(U_WcRes,'') 机群编码, " & _
                                  "        ISNULL(U_WcResName,'') 机群名称, " & _
                                  "        ISNULL(U_OPOrder,0) 工序序号, " & _
                                  "        ISNULL(U_OPCode,'') 工序代码, " & _
                                  "        ISNULL(U_OPName,'') 工序描述, " & _
                                  "        ISNULL(U_OPDesc,'') 工序内容, " & _
                                  "        ISNULL(U_Subcont,'') 需委外, " & _
                                  "        ISNULL(U_CardCode,'') 委外商代码, " & _
                                  "        ISNULL(U_CardName,'') 委外商名称, " & _
                                  "        ISNULL(U_IsCheck,'Y') 需检验, " & _
                                  "        ISNULL(U_CheckDoc,'') 检验模版单号, " & _
                                  "        ISNULL(U_OPType,'E')  检验类型, " & _
                                  "        ISNULL(U_SalesDoc,'') 销售单号, " & _
                                  "        ISNULL(U_SalesLine,'') 销售单号, " & _
                                  "        ISNULL(U_PerDoc,'') 执行单号, " & _
                                  "        ISNULL(U_WODoc,'') 生产单号, " & _
                                  "        ISNULL(U_FAIHDoc,'') 不良品单号, " & _
                                  "        ISNULL(U_FAIHLine,'') 不良品行号, " & _
                                  "        ISNULL(U_RepaDoc,'') 返修工单号, " & _
                                  "        ISNULL(U_SQty,0) 加工数量, " & _
                                  "        ISNULL(U_FeeQty,0) 本工序转出数量, " & _
                                  "        ISNULL(U_BaseTime,0) 标准单件工时, " & _
                                  "        ISNULL(CONVERT(varchar(12),U_FrDate,112),'') 计划开工日期, " & _
                                  "        ISNULL(U_FrTime,'') 计划开工时间, " & _
                                  "        ISNULL(CONVERT(varchar(12),U_ToDate,112),'') 计划完工日期, " & _
                                  "        ISNULL(U_ToTime,0) 计划完工时间, " & _
                                  "        ISNULL(U_Remark,'') 备注 " & _
                                  " FROM [@SJ_MMSDSPH] WHERE U_WODoc = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("WODoc").Value), "'", "''") & "'" & _
                                  " AND U_RTCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("RTCode").Value), "'", "''") & "'" & _
                                  " AND U_OPCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("OPCode").Value), "'", "''") & "'" & _
                                  WhereStr & _
                                  ""
                        ' Get_DataRow returns an array of rows. An empty result skips the copy,
                        ' leaving the picker open with no message.
                        oDR = PublicClass.PublicFun.Get_DataRow(SqlStr, Connection)

                        If oDR.Length > 0 Then
                            Try
                                oForm.Freeze(True)
                                ' The parent form is found through Module_FormModuleHas, which
                                ' maps this picker's UID to the UID of the form that opened it.
                                oParentForm = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                                oDBDS = oParentForm.DataSources.DBDataSources.Item("@SJ_MMSPRFB")
                                '默认添加方式
                                oDBDS.SetValue("U_DocType", 0, oDR(0)("单据类型"))
                                ' Only the first returned row is used, and it is written to row 0
                                ' of the parent's source. The dispatch DocEntry fills both U_SGDoc
                                ' and U_Barcode.
                                oDBDS.SetValue("U_SGDoc", 0, oDR(0)("施工单号"))
                                oDBDS.SetValue("U_Barcode", 0, oDR(0)("施工单号"))
                                oDBDS.SetValue("U_CardCodeC", 0, oDR(0)("客户编号"))
                                oDBDS.SetValue("U_CardNameC", 0, oDR(0)("客户名称"))
                                oDBDS.SetValue("U_ItemCode", 0, oDR(0)("产品编号"))
                                oDBDS.SetValue("U_ItemName", 0, oDR(0)("产品名称"))
                                oDBDS.SetValue("U_RTCode", 0, oDR(0)("工艺代码"))
                                oDBDS.SetValue("U_RTName", 0, oDR(0)("工艺名称"))
                                oDBDS.SetValue("U_Shift", 0, oDR(0)("班组编码"))
                                oDBDS.SetValue("U_TeamName", 0, oDR(0)("班组名称"))
                                oDBDS.SetValue("U_WCRes", 0, oDR(0)("机群编码"))
                                oDBDS.SetValue("U_WCResName", 0, oDR(0)("机群名称"))
                                oDBDS.SetValue("U_OPOrder", 0, oDR(0)("工序序号"))
                                oDBDS.SetValue("U_OPCode", 0, oDR(0)("工序代码"))
                                oDBDS.SetValue("U_OPName", 0, oDR(0)("工序描述"))
                                oDBDS.SetValue("U_OPDesc", 0, oDR(0)("工序内容"))
                                oDBDS.SetValue("U_Subcont", 0, oDR(0)("需委外"))
                                oDBDS.SetValue("U_CardCode", 0, oDR(0)("委外商代码"))
                                oDBDS.SetValue("U_CardName", 0, oDR(0)("委外商名称"))
                                oDBDS.SetValue("U_IsCheck", 0, oDR(0)("需检验"))
                                oDBDS.SetValue("U_CheckDoc", 0, oDR(0)("检验模版单号"))
                                oDBDS.SetValue("U_OPType", 0, oDR(0)("检验类型"))
                                oDBDS.SetValue("U_SODoc", 0, oDR(0)("销售单号"))
                                oDBDS.SetValue("U_PerDoc", 0, oDR(0)("执行单号"))
                                oDBDS.SetValue("U_WODoc", 0, oDR(0)("生产单号"))
                                oDBDS.SetValue("U_FAIHDoc", 0, oDR(0)("不良品单号"))
                                oDBDS.SetValue("U_FAIHLine", 0, oDR(0)("不良品行号"))
                                ' From here the target names differ from the source columns:
                                ' U_DSPHDoc takes the rework order read from U_RepaDoc, U_ProQty
                                ' takes U_SQty, and U_STime takes U_BaseTime.
                                oDBDS.SetValue("U_DSPHDoc", 0, oDR(0)("返修工单号"))
                                oDBDS.SetValue("U_ProQty", 0, oDR(0)("加工数量"))
                                oDBDS.SetValue("U_FeeQty", 0, oDR(0)("本工序转出数量"))
                                oDBDS.SetValue("U_STime", 0, oDR(0)("标准单件工时"))
                                oDBDS.SetValue("U_PlanFDate", 0, oDR(0)("计划开工日期"))
                                oDBDS.SetValue("U_PlanFTime", 0, oDR(0)("计划开工时间"))
                                oDBDS.SetValue("U_PlanTDate", 0, oDR(0)("计划完工日期"))
                                oDBDS.SetValue("U_PlanTTime", 0, oDR(0)("计划完工时间"))
                                oDBDS.SetValue("U_Remark", 0, oDR(0)("备注"))

                            Catch ex As Exception
                            Finally
                                ' This runs whether or not a SetValue failed, because the empty
                                ' Catch discards the error. The picker therefore closes whenever a
                                ' row was found, even if copying stopped partway.
                                oForm.Freeze(False)
                                oForm.Close()
                            End Try

                        End If


                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    Dim WhereStr As String = ""
                    ' Acts only after the order field is validated, and only when its text
                    ' changed, so leaving the field with the same text keeps the current combo
                    ' choices.
                    If pVal.ItemUID = "WODoc" AndAlso pVal.BeforeAction = False Then
                        If pVal.ItemChanged = True Then
                            If oForm.Items.Item("OP1").Specific.selected = True Then
                                WhereStr = "AND (U_DocType = 'A' OR U_DocType = 'B')"
                            ElseIf oForm.Items.Item("OP2").Specific.selected = True Then
                                WhereStr = "AND U_DocType = 'C'"

                            End If
                            If Trim(oForm.Items.Item("WODoc").Specific.string) <> "" Then

                                ' Lists the distinct routes of open dispatch rows that still have
                                ' work, where a null status counts as 'A'. A row has work when its
                                ' normal quantity is not fully transferred or its repair quantity
                                ' is not fully worked. Example: U_SQty 100, U_FeeQty 100,
                                ' U_RepaQty 5 and U_RepaWkQty 2 give 0 and 3, so the row qualifies
                                ' through repair.
                                SqlStr = " Select DISTINCT ISNULL(U_RTCode,''),ISNULL(U_RTName,'') " & _
                                         " From  [@SJ_MMSDSPH] " & _
                                         " Where ISNULL(U_DocStatus,'A') = 'A'  " & _
                                         " AND ISNULL(U_WODoc,'') " & " = '" & Replace(Trim(oForm.Items.Item("WODoc").Specific.String), "'", "''") & "'  " _
                                         & " AND ((ISNULL(U_SQty,0) - ISNULL(U_FeeQty,0) > 0) OR  (ISNULL(U_RepaQty,0) - ISNULL(U_RepaWkQty,0) > 0)) " & WhereStr & " "

                                oDR = PublicClass.PublicFun.Get_DataRow(SqlStr, Connection)
                                ' With exactly one route, it is preselected and its operations are
                                ' loaded at once. With several routes the user must pick one, so
                                ' the operation combo is emptied. With none, both combos are
                                ' emptied.
                                If oDR.Length = 1 Then
                                    PublicClass.PublicFun.Set_ComboxValue(SqlStr, oForm, "RTCode", Connection)
                                    ' The Select comes before ListStr is built because that query
                                    ' reads the RTCode user data source for the chosen route.
                                    oForm.Items.Item("RTCode").Specific.Select(0, BoSearchKey.psk_Index)

                                    ' The operation list filters on status, order, route and doc
                                    ' type, but not on remaining quantity as the route query does.
                                    ListStr = " SELECT DISTINCT ISNULL(U_OPCode,''),ISNULL(U_OPName,'') " & _
                                                " FROM [@SJ_MMSDSPH] " & _
                                                " WHERE ISNULL(U_DocStatus,'A') = 'A' AND ISNULL(U_WODoc,'') = '" & Replace(Trim(oForm.Items.Item("WODoc").Specific.string), "'", "''") & "' " & _
                                                "	AND U_RTCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("RTCode").Value), "'", "''") & "'" & _
                                                "" & WhereStr & ""

                                    PublicClass.PublicFun.Set_ComboxValue(ListStr, oForm, "OPCode", Connection)

                                ElseIf oDR.Length > 1 Then
                                    PublicClass.PublicFun.Set_ComboxValue(SqlStr, oForm, "RTCode", Connection)

                                    OPListStr = " "
                                    PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "OPCode", Connection, True)

                                Else
                                    OPListStr = " "
                                    PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "RTCode", Connection, True)

                                    OPListStr = " "
                                    PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "OPCode", Connection, True)

                                End If
                            Else
                                OPListStr = " "
                                PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "RTCode", Connection, True)

                                OPListStr = " "
                                PublicClass.PublicFun.Set_ComboxValue(OPListStr, oForm, "OPCode", Connection, True)
                            End If

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Dim WhereStr As String = ""
                    ' The doc-type filter is computed on every combo event, before the item check,
                    ' so it follows whichever option button is current when the route is chosen.
                    If oForm.Items.Item("OP1").Specific.selected = True Then
                        WhereStr = "AND (U_DocType = 'A' OR U_DocType = 'B')"
                    ElseIf oForm.Items.Item("OP2").Specific.selected = True Then
                        WhereStr = "AND U_DocType = 'C'"

                    End If
                    If pVal.ItemUID = "RTCode" And pVal.ItemChanged = True Then

                        ' Only a non-blank route reloads the operations. A route changed to blank
                        ' leaves the operation list as it was.
                        If Trim(oForm.DataSources.UserDataSources.Item("RTCode").Value) <> "" Then

                            ' This is the same operation query as in the validate branch, taking
                            ' the order from the WODoc item's text.
                            ListStr = " SELECT DISTINCT ISNULL(U_OPCode,''),ISNULL(U_OPName,'') " & _
                                        " FROM [@SJ_MMSDSPH] " & _
                                        " WHERE ISNULL(U_DocStatus,'A') = 'A' AND ISNULL(U_WODoc,'') = '" & Replace(Trim(oForm.Items.Item("WODoc").Specific.string), "'", "''") & "' " & _
                                        "	AND U_RTCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("RTCode").Value), "'", "''") & "'" & _
                                        "" & WhereStr & ""

                            PublicClass.PublicFun.Set_ComboxValue(ListStr, oForm, "OPCode", Connection)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then

                        ' Before the form closes, the Form_ModuleHas entry is removed first
                        ' because its key, the parent UID, is read from Module_FormModuleHas.
                        ' Removing this form's entry first would leave nothing to read that UID
                        ' from. The check skips both removals when no parent was registered.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then

                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)

                        End If
                    End If
            End Select


        End Sub

        Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        End Sub

    End Class
End Namespace
