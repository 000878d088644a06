' Handles the UI events of a pop-up form that edits one row of the Mat2 matrix on a parent form.
' Module_FormModuleHas maps the pop-up's UID to its parent's UID, and Form_ModuleHas maps the
' parent back to the pop-up. While that pair exists, events on the parent are cancelled and the
' pop-up is brought forward; closing the pop-up removes both entries. A click on ComPut first
' checks the entered fields by team code, then copies them into the parent row chosen by the
' pop-up's RowNum field. It then asks the SJ_MMS_NormTime procedure for the times and writes them
' back to both that row and the pop-up's own fields.
Namespace MMS
Public Class MPS_MWOPA
    Inherits BaseForm
    ''' <summary>
    ''' Dispatches on event type. In the SAP Business One UI API, setting BubbleEvent to False in a
    ''' before-action event cancels it, so the matching after-action event is not raised. That is
    ''' what keeps a failed ComPut check from reaching the write-back branch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oModuleForm As SAPbouiCOM.Form
        Dim oDBDS_H As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sqlstr As String
        Dim RecordSet As DataRow()
        ' oForm is the form that raised the event; in the close branch it is reassigned to the
        ' parent form.
        oForm = SboApplication.Forms.Item(FormUID)
        ' A form whose UID is a key here has a linked pop-up open. Every event on it is cancelled
        ' and focus moves to that pop-up until the close branch below removes the key.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' The parent form, its Mat2 matrix and the target row are looked up on every
                ' click, whatever item was clicked. So the pop-up must have an entry in
                ' Module_FormModuleHas and a numeric RowNum before any click is handled.
                oModuleForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                oDBDS_H = oModuleForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                oMatrix = oModuleForm.Items.Item("Mat2").Specific
                Dim Row_Num As Integer
                ' RowNum holds the parent matrix row this pop-up edits. CLng raises for blank or
                ' non-numeric text, and the result is then narrowed into the Integer Row_Num.
                Row_Num = CLng(oForm.DataSources.UserDataSources.Item("RowNum").Value)
                If pVal.ItemUID = "ComPut" Then
                    If pVal.BeforeAction = True Then
                        ' WL_XL is clicked before any user data source is read, so every check
                        ' below sees the field values as they stand after that click.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' Team code and process code are required for every team. If either is
                        ' blank after trimming, the click is cancelled with the message at the end
                        ' of this block.
                        If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then

                            ' The Not(...) part is true when TeamCode is ZA01, ZD01, ZP01 or ZH01,
                            ' and the Or adds ZF01; for those five teams a blank OPTeam cancels
                            ' the click. For example, ZD01 with a blank OPTeam is rejected here,
                            ' while ZL01 with a blank OPTeam goes on to its own checks.
                            If (Not (Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZA01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZD01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZP01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZH01") Or (Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01")) And (Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "") Then
                                SboApplication.SetStatusBarMessage("字段 - 工艺参数不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                            Else

                                ' The per-team checks run only when AssTime is 0. Any non-zero
                                ' AssTime skips them and, after the click, replaces the computed
                                ' times. AssTime must hold numeric text, since CDbl raises on
                                ' blank or non-numeric input.
                                If CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value) = 0 Then

                                    ' ZA01 needs nothing beyond the checks above. A TeamCode
                                    ' matched by none of the branches below is also accepted
                                    ' without further checks.
                                    If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZA01" Then

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZL01" Then
                                        ' Here PITTime is read with CDbl, so it must hold numeric
                                        ' text, and 0 counts as missing. The ZB01 branch below
                                        ' only tests PITTime for blank text.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or CDbl(oForm.DataSources.UserDataSources.Item("PITTime").Value) = 0 Then
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码 理论运行时间不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZB01" Then
                                        ' ZB01 requires McCode, PITTime and ToolNum, each tested
                                        ' only for blank text after trimming.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("PITTime").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("ToolNum").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码、理论运行时间、刀具数 不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZD01" Then
                                        ' OPTeam was already required for ZD01 by the check above,
                                        ' so in practice only McCode or ROUTNum can fail here.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("ROUTNum").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码、工艺参数、工艺数量 不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZE01" Then
                                        ' All five of McCode, BendNum, CutNum, Specoef and
                                        ' BendSide must be non-blank. Any one blank field fails
                                        ' the check, and a single combined message is shown.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("BendNum").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("CutNum").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("Specoef").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("BendSide").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息 -字段 机台代码、并模次数、刀数、折弯特殊系数、折弯边长  不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01" Then

                                        ' For ZF01 the required fields depend on the OPTeam text,
                                        ' matched exactly after trimming. OPTeam values whose
                                        ' branches are empty, and any text not listed, pass with
                                        ' no further field required.
                                        If Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 工序群！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        Else
                                            If Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "氩弧焊" Then
                                                ' In this branch and the next, And means the click
                                                ' is cancelled only when both fields are missing.
                                                ' For example, JoinNum blank with JoinLgth 12.5
                                                ' passes, but JoinNum blank with JoinLgth 0 fails.
                                                ' JoinLgth must be numeric, because CDbl is
                                                ' evaluated even when JoinNum is blank.
                                                If Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And CDbl(oForm.DataSources.UserDataSources.Item("JoinLgth").Value) = 0 Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "保护焊" Then
                                                If Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And CDbl(oForm.DataSources.UserDataSources.Item("JoinLgth").Value) = 0 Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "碰焊" Then
                                                ' Only JoinNum is required in this branch; JoinLgth
                                                ' is not considered.
                                                If Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工卷圆" Then
                                                If Trim(oForm.DataSources.UserDataSources.Item("RollView").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 卷圆次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "种钉" Then
                                                ' Unlike the either-or checks, both AcTimes and
                                                ' SowNum must be filled here.
                                                If Trim(oForm.DataSources.UserDataSources.Item("AcTimes").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("SowNum").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 种钉次数/种钉数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "焊后打磨" Then
                                                ' Same either-or rule as the joint checks: PolLgth 0
                                                ' with a blank PolNum fails, while a non-zero
                                                ' PolLgth alone passes. PolLgth must be numeric,
                                                ' since CDbl always runs.
                                                If CDbl(oForm.DataSources.UserDataSources.Item("PolLgth").Value) = 0 And Trim(oForm.DataSources.UserDataSources.Item("PolNum").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 打磨长度/打磨点数 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "研磨" Then
                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "毛刺节点打磨" Then
                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉边" Then
                                                If Trim(oForm.DataSources.UserDataSources.Item("PuSdFace").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉边面数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If
                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工拉丝" Then
                                                If Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉丝面数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉丝" Then
                                                ' Both DrawFace and DrawView are required here,
                                                ' whereas the branch just above needs only DrawFace.
                                                If Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("DrawView").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 拉丝面数/拉丝次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "风磨" Then
                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "抛光" Then
                                                ' Worklgth is tested numerically, so 0 counts as
                                                ' missing and non-numeric text raises from CDbl.
                                                If CDbl(oForm.DataSources.UserDataSources.Item("Worklgth").Value) = 0 Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 抛光长度！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "去靠位" Then
                                                If Trim(oForm.DataSources.UserDataSources.Item("ByBitNum").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 靠位点数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            End If

                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZH01" Then
                                        ' ZH01 requires DODCode, which the choose-from-list
                                        ' handler near the end of this method fills in.
                                        If Trim(oForm.DataSources.UserDataSources.Item("DODCode").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 难度等级代码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else

                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZP01" Then

                                        ' For ZP01 the fields are checked in the order SecShape,
                                        ' PackLay, PackNorm, and only the first missing one is
                                        ' reported. A user may need several clicks to learn every
                                        ' gap.
                                        If Trim(oForm.DataSources.UserDataSources.Item("SecShape").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 截面形状！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        Else
                                            If Trim(oForm.DataSources.UserDataSources.Item("PackLay").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装层数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("PackNorm").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装标准！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            Else

                                            End If

                                            If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZJ01" Then
                                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZK01" Then
                                            End If
                                        End If
                                    End If


                                Else

                                End If

                            End If
                        Else
                            SboApplication.SetStatusBarMessage("字段 - 班组代码/工序代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If

                    ElseIf pVal.BeforeAction = False Then
                        ' Reached only when the before-action checks left the click uncancelled.
                        ' The pop-up's values are copied into the parent row without raising the
                        ' matrix's validation events.
                        oMatrix.SetCellWithoutValidation(Row_Num, "Shift", oForm.DataSources.UserDataSources.Item("TeamCode").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "TeamName", oForm.DataSources.UserDataSources.Item("TeamName").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "OPCode", oForm.DataSources.UserDataSources.Item("ProCode").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "OPName", oForm.DataSources.UserDataSources.Item("ProName").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "OPOrder", oForm.DataSources.UserDataSources.Item("OPOrder").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "OPDesc", oForm.DataSources.UserDataSources.Item("ProDesc").Value)

                        ' UnitTime is first seeded from NormTime; below it is overwritten by
                        ' either the procedure's result or AssTime.
                        oMatrix.SetCellWithoutValidation(Row_Num, "UnitTime", CDbl(oForm.DataSources.UserDataSources.Item("NormTime").Value))

                        oMatrix.SetCellWithoutValidation(Row_Num, "WCRes", oForm.DataSources.UserDataSources.Item("McCode").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "WCResName", oForm.DataSources.UserDataSources.Item("McName").Value)
                        oMatrix.SetCellWithoutValidation(Row_Num, "SubRemark", oForm.DataSources.UserDataSources.Item("Remark").Value)

                        ' Arguments are positional, and each is sent as a quoted literal. Text
                        ' goes through SqlText so an embedded apostrophe cannot end the literal;
                        ' numeric fields are converted with CDec and must parse as numbers. The
                        ' descriptive values are read back from the matrix cells written just
                        ' above, so they match what the row now shows.
                        sqlstr = "EXEC SJ_MMS_NormTime '" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value)) & "','" & SqlText(Trim(oMatrix.Columns.Item("OPOrder").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("OPCode").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("OPName").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("OPDesc").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("Shift").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("TeamName").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("WCRes").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("WCResName").Cells.Item(Row_Num).Specific.String)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("PITTime").Value) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("ToolNum").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("ROUTNum").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("BendNum").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("BendSide").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("CutNum").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("JoinLgth").Value) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("SowNum").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("PolLgth").Value) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("PolNum").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("PuSdFace").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("DrawView").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("Worklgth").Value) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("ByBitNum").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("DODCode").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("PackLay").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("SecShape").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("PackNorm").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("AcTimes").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("ScrView").Value)) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("RollView").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("ItemArea").Value) & "','" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("Specoef").Value)) & "','" & SqlText(Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(Row_Num).Specific.String)) & "','" & SqlText(Trim(oMatrix.Columns.Item("ItemName").Cells.Item(Row_Num).Specific.String)) & "'"
                        ' The code below reads columns 0 to 3 of the first returned row. The
                        ' procedure must therefore return at least one row with four numeric
                        ' columns, or these assignments raise.
                        RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, Connection, "")
                        Dim UnitTime, PlanTime, WorkTime, SGLUtime As Double
                        ' Columns are taken by position: unit time, plan time, work time, then
                        ' single-unit time.
                        UnitTime = RecordSet(0)(0)
                        PlanTime = RecordSet(0)(1)
                        WorkTime = RecordSet(0)(2)
                        SGLUtime = RecordSet(0)(3)

                        ' The procedure is called in both cases, but its results are used only
                        ' when AssTime is 0. With AssTime 2.5 and APlanTime 10, the row gets
                        ' UnitTime 2.5 and PTime 10, and WorkTime and SGLUTime are set to 0.
                        If CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value) = 0 Then
                            oMatrix.SetCellWithoutValidation(Row_Num, "UnitTime", UnitTime)
                            oMatrix.SetCellWithoutValidation(Row_Num, "PTime", PlanTime)

                            ' Writing the same times into the pop-up's own fields keeps the pop-up
                            ' in step with the parent row it just updated.
                            oForm.DataSources.UserDataSources.Item("NormTime").Value = UnitTime
                            oForm.DataSources.UserDataSources.Item("PlanTime").Value = PlanTime
                            oForm.DataSources.UserDataSources.Item("WorkTime").Value = WorkTime
                            oForm.DataSources.UserDataSources.Item("SGLUTime").Value = SGLUtime

                        Else
                            oMatrix.SetCellWithoutValidation(Row_Num, "UnitTime", CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value))
                            oMatrix.SetCellWithoutValidation(Row_Num, "PTime", CDbl(oForm.DataSources.UserDataSources.Item("APlanTime").Value))

                            oForm.DataSources.UserDataSources.Item("NormTime").Value = CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value)
                            oForm.DataSources.UserDataSources.Item("PlanTime").Value = CDbl(oForm.DataSources.UserDataSources.Item("APlanTime").Value)
                            oForm.DataSources.UserDataSources.Item("WorkTime").Value = 0
                            oForm.DataSources.UserDataSources.Item("SGLUTime").Value = 0
                        End If


                    End If
                Else

                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Cleanup runs before the close happens, while the parent is still reachable
                ' through the mapping. A pop-up with no mapping closes with nothing else done.
                If pVal.BeforeAction Then
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        oForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oMatrix2 As SAPbouiCOM.Matrix
                        oMatrix2 = oForm.Items.Item("Mat2").Specific

                        ' A parent in OK mode is moved to update mode so that the row changes made
                        ' from this pop-up are offered for saving. Add and find modes are left as
                        ' they are.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                        ' The parent's key is found through Module_FormModuleHas, so it must be
                        ' removed before the pop-up's own entry, which holds the parent UID.
                        ' Afterwards, events on the parent are no longer redirected by the check
                        ' at the top.
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                        Module_FormModuleHas.Remove(pVal.FormUID)
                    End If

                End If

            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                Try
                    ' IsFocus becomes Y while McCode holds focus and N once it leaves, set only in
                    ' the after-action phase. Any exception from the data source is swallowed.
                    If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                        oForm.DataSources.UserDataSources.Item("IsFocus").Value = "Y"
                    End If
                Catch ex As Exception

                End Try

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Try
                    If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                        oForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                    End If
                Catch ex As Exception

                End Try

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                If pVal.ItemUID = "DODCode" And pVal.BeforeAction = False Then
                    Try
                        ' After a selection from the DODCode list, DODCode receives what
                        ' Get_CHOOSE_FROM_LIST_Value returns for the Code field at index 0. Any
                        ' exception leaves the field unchanged.
                        oForm.DataSources.UserDataSources.Item("DODCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)

                    Catch ex As Exception

                    End Try

                End If
            ' Combo selections reach this case but trigger no action.
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT

        End Select
    End Sub
    ''' <summary>
    ''' No menu events are handled for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example,
    ''' 3'4 becomes 3''4.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
End Class
End Namespace
