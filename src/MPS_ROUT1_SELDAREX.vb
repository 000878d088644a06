Namespace MMS
    Public Class MPS_ROUT1_SELDAREX
        Inherits BaseForm
        ''' <summary>
        ''' This handles validation and time calculation on ComPut, row navigation by button or
        ''' arrow key, the machine-group picker, and cleanup when the form closes.
        ''' </summary>
        Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
            ' oForm starts as this editor form. In the form-close case it is reassigned to the
            ' routing form, so from that point in that case it refers to the parent and not to the
            ' editor.
            Dim oForm As SAPbouiCOM.Form
            ' iForm first holds the routing form, found through Module_FormModuleHas. In the
            ' space-bar case it is reused for the newly created picker form. Within any one event
            ' it has only one of these two meanings.
            Dim iForm As SAPbouiCOM.Form
            ' oRowNum is the 1-based row position read from RowNum. It is passed ByRef to RowUp
            ' and RowDown, but neither assigns it. They move to another row by writing the RowNum
            ' user data source instead.
            Dim oRowNum As Integer
            ' This form's own user data sources hold the step being edited. The routing form is
            ' looked up separately per event.
            oForm = SboApplication.Forms.Item(FormUID)
            ' While this form has an open picker, the event is cancelled and the picker is brought
            ' to the front. The guard does not return, so the event is still handled by the cases
            ' below.
            If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
                ' The cancellation also reaches the form-close case below, which reloads the
                ' parent and clears the maps only while BubbleEvent is still True. With a picker
                ' open, a close of this editor is therefore cancelled, and the maps and the
                ' routing matrix are left untouched.
                BubbleEvent = False
                ' Form_ModuleHas maps a form's UID to the UID of the form it opened, so the value
                ' read here is the picker's UID. ToString turns the stored value into text before
                ' it is used as a form UID.
                SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            End If
            ' Each case tests BeforeAction itself. Validation needs the before-action pass so that
            ' it can cancel. Row writes, navigation and focus tracking wait for the after-action
            ' pass, when the click or key has already taken effect.
            Select Case pVal.EventType
                ' A click on any item of this form, not only on ComPut, Up or Down, runs the
                ' parent and RowNum lookups below. Those lookups must therefore succeed for every
                ' click while the editor is open.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' oProDataSource is the routing form's row source. Every write in this case
                    ' goes straight into it, so the parent's matrix shows the changes only after
                    ' it is reloaded when this editor closes.
                    Dim oProDataSource As SAPbouiCOM.DBDataSource
                    ' sSql and oDr carry the procedure call and the rows it returns. Only the
                    ' after-action ComPut path uses them.
                    Dim sSql As String = ""
                    Dim oDr As Data.DataRow()
                    ' The routing form is found through the child-to-parent map, so this form must
                    ' be registered there before any click arrives. Its row data lives in
                    ' "@SJ_MMSROUT" on that parent.
                    iForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                    ' The same source object is handed to RowUp and RowDown. They read
                    ' neighbouring rows from it, and they may write team fields back into the row
                    ' they load.
                    oProDataSource = iForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
                    ' RowNum is the 1-based position of the routing row being edited. Every read
                    ' and write below uses RowNum - 1.
                    oRowNum = oForm.DataSources.UserDataSources.Item("RowNum").Value
                    ' ComPut is the only place where the editor's values reach the row. Before the
                    ' action every required field is checked, and after the action every field is
                    ' written and the times are computed.
                    If pVal.ItemUID = "ComPut" Then
                        ' The checks run in three layers. TeamCode and ProCode must be non-blank.
                        ' Most teams then need OPTeam. Only when AssTime is 0 are the fields that
                        ' each team needs checked.
                        If pVal.BeforeAction Then
                            ' Clicking WL_XL moves focus off whatever field is being edited, so
                            ' its pending value reaches the user data sources before they are read
                            ' below.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            '第一层判断 -对必要信息进行判断
                            If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                                '第二层判断 - 根据班组 进行拆分判断 
                                '装配 
                                If (Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZA01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZD01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZP01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZH01" Or Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                    ' In VB, And binds before Or, so the test above reads: (team
                                    ' is none of ZA01, ZD01, ZP01, ZH01, or team is ZF01) and
                                    ' OPTeam is blank. Example: ZE01 with a blank OPTeam stops
                                    ' here. ZP01 with a blank OPTeam goes on to the packing
                                    ' checks.
                                    SboApplication.SetStatusBarMessage("字段 - 工艺参数不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    ' The Exit Sub that follows stops every later check. When
                                    ' OPTeam is missing, only this one message appears, even if
                                    ' other fields are blank as well.
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' The per-team field checks apply only when times are to be
                                ' computed, with AssTime 0. With a hand-entered time, only the
                                ' TeamCode/ProCode test and the OPTeam rule above still apply.
                                If oForm.DataSources.UserDataSources.Item("AssTime").Value = 0 Then
                                    ' ZA01 has no required fields, so with AssTime 0 it passes as
                                    ' soon as TeamCode and ProCode are set.
                                    If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZA01" Then

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZL01" Then
                                        ' OrElse stops at a blank McCode, so PITTime is compared
                                        ' with 0 only when a machine code is present. Example: a
                                        ' blank McCode cancels without looking at PITTime. A
                                        ' filled McCode with PITTime 0 also cancels.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" OrElse oForm.DataSources.UserDataSources.Item("PITTime").Value = 0 Then
                                            ' The message names both fields whichever one is
                                            ' missing. The user has to check both.
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码 理论运行时间不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            ' There is no Exit Sub here. Cancelling is still
                                            ' enough, because the rest of the before-action path
                                            ' only reaches the Up/Down tests, which act only after
                                            ' an action. The same holds for the other branches
                                            ' that only set BubbleEvent.
                                            BubbleEvent = False
                                        End If

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZB01" Then
                                        ' PITTime is tested against 0 here, as it is for ZL01.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or oForm.DataSources.UserDataSources.Item("PITTime").Value = 0 Or Trim(oForm.DataSources.UserDataSources.Item("ToolNum").Value) = "" Then
                                            ' Or evaluates all three tests even when McCode is
                                            ' already blank. One message covers all three fields,
                                            ' whichever is missing.
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码、理论运行时间、刀具数 不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            ' ToolNum is tested only for being non-blank, so any
                                            ' text entered there passes.
                                            BubbleEvent = False
                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZD01" Then
                                        ' ZD01 is exempt from the general OPTeam rule above, but
                                        ' it still needs OPTeam here whenever the times are
                                        ' computed.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("ROUTNum").Value) = "" Then
                                            ' The message appears when any of McCode, OPTeam or
                                            ' ROUTNum is blank. ROUTNum is checked as text, so a
                                            ' value such as 0 passes.
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码、工艺参数、工艺数量 不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            ' The user is not told which of the three fields is
                                            ' blank. All three must be checked.
                                            BubbleEvent = False
                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZE01" Then
                                        ' BendSide and BendNum get the defaults "A" and 1 when a
                                        ' row is loaded by RowUp or RowDown, so for loaded rows
                                        ' these two usually pass, and the missing fields are
                                        ' McCode, CutNum or Specoef.
                                        If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("BendNum").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("CutNum").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("Specoef").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("BendSide").Value) = "" Then
                                            ' All five fields are tested as trimmed text, so a
                                            ' BendNum or Specoef of 0 passes this check. The
                                            ' blank-to-1 default for BendNum is applied only while
                                            ' a row is being loaded.
                                            SboApplication.SetStatusBarMessage("缺少字段信息 -字段 机台代码、并模次数、刀数、折弯特殊系数、折弯边长  不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        End If

                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01" Then
                                        ' For ZF01 the required fields depend on the exact OPTeam
                                        ' text. An OPTeam that matches none of the listed values
                                        ' passes without any further field check. So do the listed
                                        ' values whose branches are empty.
                                        If Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 工序群！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "氩弧焊" Then
                                            ' Either JoinNum or a non-zero JoinLgth is enough. The
                                            ' message is raised only when both are missing. The
                                            ' next branch applies the same rule.
                                            If Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And oForm.DataSources.UserDataSources.Item("JoinLgth").Value = 0 Then
                                                ' Example: JoinNum blank and JoinLgth 0 stops here.
                                                ' JoinNum blank with JoinLgth 3.5 passes, and so
                                                ' does JoinNum 4 with JoinLgth 0.
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "保护焊" Then
                                            ' JoinLgth is compared with 0 as a number, while
                                            ' JoinNum is tested as text, so a JoinNum of 0 typed
                                            ' in still counts as present.
                                            If Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And oForm.DataSources.UserDataSources.Item("JoinLgth").Value = 0 Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "碰焊" Then
                                            ' Here JoinNum alone is required, so a non-zero
                                            ' JoinLgth without a JoinNum still cancels.
                                            If Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工卷圆" Then
                                            ' RollView is the only field checked for this process.
                                            ' It is tested as text, so any non-blank entry passes.
                                            If Trim(oForm.DataSources.UserDataSources.Item("RollView").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 卷圆次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "种钉" Then
                                            ' Unlike the welding cases, both AcTimes and SowNum
                                            ' are required here. Either one blank cancels.
                                            If Trim(oForm.DataSources.UserDataSources.Item("AcTimes").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("SowNum").Value) = "" Then
                                                ' Example: AcTimes 2 with SowNum blank cancels. Both
                                                ' filled passes.
                                                SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 种钉次数/种钉数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "焊后打磨" Then
                                            ' Either a non-zero PolLgth or a PolNum is enough. The
                                            ' message is raised only when both are missing.
                                            If oForm.DataSources.UserDataSources.Item("PolLgth").Value = 0 And Trim(oForm.DataSources.UserDataSources.Item("PolNum").Value) = "" Then
                                                ' Example: PolLgth 0 and PolNum blank stops here.
                                                ' PolLgth 0 with PolNum 6 passes, and so does
                                                ' PolLgth 120 with PolNum blank.
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 打磨长度/打磨点数 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "毛刺节点打磨" Then
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉边" Then
                                            ' PuSdFace is required for this process and is tested
                                            ' only for being non-blank.
                                            If Trim(oForm.DataSources.UserDataSources.Item("PuSdFace").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉边面数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "研磨" Then
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工拉丝" Then
                                            ' This process needs only DrawFace, while the branch
                                            ' after it needs both DrawFace and DrawView.
                                            If Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉丝面数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉丝" Then
                                            ' Either DrawFace or DrawView blank cancels, and one
                                            ' message names both fields.
                                            If Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("DrawView").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 拉丝面数/拉丝次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "风磨" Then
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "抛光" Then
                                            ' Worklgth is tested as a number against 0, unlike the
                                            ' text tests around it, so a length of 0 counts as
                                            ' missing.
                                            If oForm.DataSources.UserDataSources.Item("Worklgth").Value = 0 Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 抛光长度！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If

                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "去靠位" Then
                                            ' ByBitNum must be non-blank for this process. It is
                                            ' the last OPTeam value in this chain that has a rule.
                                            If Trim(oForm.DataSources.UserDataSources.Item("ByBitNum").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 靠位点数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZH01" Then
                                        '单元设备 
                                        If Trim(oForm.DataSources.UserDataSources.Item("DODCode").Value) = "" Then
                                            ' ZH01 needs only the difficulty code, which the
                                            ' choose-from-list handler below fills from the picked
                                            ' row's Code column.
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 难度等级代码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZP01" Then
                                        '包装 
                                        If Trim(oForm.DataSources.UserDataSources.Item("SecShape").Value) = "" Then
                                            ' The three packing fields are checked in this order,
                                            ' and only the first missing one is reported.
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 截面形状！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' PackLay is checked only once SecShape is present,
                                        ' because the SecShape test exits first.
                                        If Trim(oForm.DataSources.UserDataSources.Item("PackLay").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装层数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' Example: SecShape and PackLay filled but PackNorm blank
                                        ' reports only the packing-standard message.
                                        If Trim(oForm.DataSources.UserDataSources.Item("PackNorm").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装标准！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            ' No Exit Sub follows this last packing test. Nothing
                                            ' else runs on the before-action path for ZP01, so the
                                            ' cancellation still stands.
                                            BubbleEvent = False
                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZJ01" Then
                                        ' OrElse keeps the numeric comparison from running on
                                        ' blank text. With Or, the blank would also be compared
                                        ' with 0, and converting empty text to a number throws.
                                        ' Example: "" fails on the first test, "0" fails on the
                                        ' second, "2" passes.
                                        If Trim(oForm.DataSources.UserDataSources.Item("ScrView").Value) = "" OrElse Trim(oForm.DataSources.UserDataSources.Item("ScrView").Value) = 0 Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 丝印次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        End If
                                    ElseIf Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZK01" Then
                                    End If
                                End If
                            Else
                                ' Both TeamCode and ProCode must be non-blank after trimming
                                ' before any team rule is looked at.
                                SboApplication.SetStatusBarMessage("字段 - 班组代码/工序代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' When either code is blank, none of the team rules run and the
                                ' OPTeam rule is skipped too, so this is the only message shown.
                                BubbleEvent = False
                            End If
                        ElseIf pVal.BeforeAction = False Then
                            ' This branch runs only when the before-action checks left BubbleEvent
                            ' True, because SAP does not raise the after-action event for a
                            ' cancelled click. Every form field is copied into row oRowNum - 1
                            ' first, because the procedure call below reads all of its inputs from
                            ' the row and not from the form. Moving the call above these writes
                            ' would compute times from the row's old values.
                            oProDataSource.SetValue("U_Shift", oRowNum - 1, oForm.DataSources.UserDataSources.Item("TeamCode").Value)
                            ' TeamCode is stored in U_Shift, the column that RowUp and RowDown
                            ' read the team code back from.
                            oProDataSource.SetValue("U_TeamName", oRowNum - 1, oForm.DataSources.UserDataSources.Item("TeamName").Value)
                            ' ProCode is stored as U_OPCode. RowUp and RowDown load it back into
                            ' ProCode and use it as the key for the operation-master lookup.
                            oProDataSource.SetValue("U_OPCode", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ProCode").Value)
                            oProDataSource.SetValue("U_OPName", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ProName").Value)
                            ' OPOrder and ProDesc are copied as typed. Both are also sent to the
                            ' procedure as text.
                            oProDataSource.SetValue("U_OPOrder", oRowNum - 1, oForm.DataSources.UserDataSources.Item("OPOrder").Value)
                            oProDataSource.SetValue("U_OPDesc", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ProDesc").Value)

                            ' CDec needs numeric text. A blank NormTime, PITTime or other decimal
                            ' field throws here, and there is no Try in this branch.
                            oProDataSource.SetValue("U_STime", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("NormTime").Value))
                            ' McCode and McName go into U_WCRes and U_WCResName, which the
                            ' procedure receives as its eighth and ninth values.
                            oProDataSource.SetValue("U_WCRes", oRowNum - 1, oForm.DataSources.UserDataSources.Item("McCode").Value)
                            oProDataSource.SetValue("U_WCResName", oRowNum - 1, oForm.DataSources.UserDataSources.Item("McName").Value)
                            ' PITTime is stored as a Decimal and is read back with CDec when the
                            ' procedure call is built, as its tenth value.
                            oProDataSource.SetValue("U_PITTime", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("PITTime").Value))
                            ' Remark is stored in U_SubRemark but is not passed to the procedure.
                            oProDataSource.SetValue("U_SubRemark", oRowNum - 1, oForm.DataSources.UserDataSources.Item("Remark").Value)
                            ' ToolNum, ROUTNum and most count fields are stored as text. Only the
                            ' length, time and area fields go through CDec.
                            oProDataSource.SetValue("U_ToolNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ToolNum").Value)
                            ' UpMold and LowMold are not copied back, so the row keeps whatever
                            ' values it already had for them.
                            oProDataSource.SetValue("U_ROUTNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ROUTNum").Value)


                            ' BendNum is copied as shown on the form. After navigation that may be
                            ' the display default 1 rather than the row's original blank or 0, so
                            ' ComPut is what makes the default permanent.
                            oProDataSource.SetValue("U_BendNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("BendNum").Value)
                            ' BendSide, DODCode and Specoef are stored trimmed. The other text
                            ' fields are stored exactly as entered.
                            oProDataSource.SetValue("U_BendSide", oRowNum - 1, Trim(oForm.DataSources.UserDataSources.Item("BendSide").Value))
                            ' CutNum through RollView are copied next. JoinLgth, PolLgth and
                            ' Worklgth are converted with CDec, and the rest are stored as text.
                            oProDataSource.SetValue("U_CutNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("CutNum").Value)
                            oProDataSource.SetValue("U_JoinNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("JoinNum").Value)
                            ' JoinLgth must hold numeric text even when the team is not ZF01,
                            ' because the conversion runs for every team.
                            oProDataSource.SetValue("U_JoinLgth", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("JoinLgth").Value))
                            oProDataSource.SetValue("U_SowNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("SowNum").Value)
                            oProDataSource.SetValue("U_PolLgth", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("PolLgth").Value))
                            oProDataSource.SetValue("U_PolNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("PolNum").Value)
                            oProDataSource.SetValue("U_PuSdFace", oRowNum - 1, oForm.DataSources.UserDataSources.Item("PuSdFace").Value)
                            oProDataSource.SetValue("U_DrawFace", oRowNum - 1, oForm.DataSources.UserDataSources.Item("DrawFace").Value)
                            oProDataSource.SetValue("U_DrawView", oRowNum - 1, oForm.DataSources.UserDataSources.Item("DrawView").Value)
                            ' Worklgth is the last length in this group. Like JoinLgth and
                            ' PolLgth, it must hold numeric text for CDec to succeed.
                            oProDataSource.SetValue("U_Worklgth", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("Worklgth").Value))
                            oProDataSource.SetValue("U_ByBitNum", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ByBitNum").Value)
                            oProDataSource.SetValue("U_RollView", oRowNum - 1, oForm.DataSources.UserDataSources.Item("RollView").Value)


                            ' The packing fields and AcTimes are stored as text. When AssTime is
                            ' 0, ZP01 validation has already required the three packing values.
                            oProDataSource.SetValue("U_PackLay", oRowNum - 1, oForm.DataSources.UserDataSources.Item("PackLay").Value)
                            oProDataSource.SetValue("U_SecShape", oRowNum - 1, oForm.DataSources.UserDataSources.Item("SecShape").Value)
                            oProDataSource.SetValue("U_PackNorm", oRowNum - 1, oForm.DataSources.UserDataSources.Item("PackNorm").Value)
                            oProDataSource.SetValue("U_AcTimes", oRowNum - 1, oForm.DataSources.UserDataSources.Item("AcTimes").Value)


                            ' OPTeam is written here, so the procedure reads the process type from
                            ' the row as the first of its values.
                            oProDataSource.SetValue("U_OPTeam", oRowNum - 1, oForm.DataSources.UserDataSources.Item("OPTeam").Value)
                            ' ScrView is stored as text here, although ZJ01 validation compared it
                            ' with 0 as a number.
                            oProDataSource.SetValue("U_ScrView", oRowNum - 1, oForm.DataSources.UserDataSources.Item("ScrView").Value)
                            ' U_WorkTime and U_SGLUTime are written from the form here and then
                            ' again below, from the procedure result or as fixed values. These
                            ' first writes do not survive the handler.
                            oProDataSource.SetValue("U_WorkTime", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("WorkTime").Value))
                            oProDataSource.SetValue("U_SGLUTime", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("SGLUTime").Value))
                            oProDataSource.SetValue("U_DODCode", oRowNum - 1, Trim(oForm.DataSources.UserDataSources.Item("DODCode").Value))
                            ' ItemArea is converted with CDec. It reaches the procedure as its
                            ' thirty-third value, just before Specoef and the two item header
                            ' values.
                            oProDataSource.SetValue("U_ItemArea", oRowNum - 1, CDec(oForm.DataSources.UserDataSources.Item("ItemArea").Value))
                            oProDataSource.SetValue("U_Specoef", oRowNum - 1, Trim(oForm.DataSources.UserDataSources.Item("Specoef").Value))


                            ' The procedure takes 36 positional values, and their order must match
                            ' its parameter list. The order is not the order of the writes above:
                            ' OPTeam comes first, Shift is sixth, and ItemCode and ItemName come
                            ' last, taken from the parent form's header items. Every value is read
                            ' back from the row just written, so the procedure sees the trimmed
                            ' BendSide, DODCode and Specoef. Text values pass through SqlText so a
                            ' quote inside them stays inside its literal. The decimal values are
                            ' turned into text by concatenation and are also sent quoted.
                            sSql = "EXEC SJ_MMS_NormTime '" & SqlText(Trim(oProDataSource.GetValue("U_OPTeam", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_OPOrder", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_OPCode", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_OPName", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_OPDesc", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_Shift", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_TeamName", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_WCRes", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_WCResName", oRowNum - 1))) & "','" & CDec(oProDataSource.GetValue("U_PITTime", oRowNum - 1)) & "','" & SqlText(Trim(oProDataSource.GetValue("U_ToolNum", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_ROUTNum", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_BendNum", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_BendSide", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_CutNum", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_JoinNum", oRowNum - 1))) & "','" & CDec(oProDataSource.GetValue("U_JoinLgth", oRowNum - 1)) & "','" & SqlText(Trim(oProDataSource.GetValue("U_SowNum", oRowNum - 1))) & "','" & CDec(oProDataSource.GetValue("U_PolLgth", oRowNum - 1)) & "','" & SqlText(Trim(oProDataSource.GetValue("U_PolNum", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_PuSdFace", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_DrawFace", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_DrawView", oRowNum - 1))) & "','" & CDec(oProDataSource.GetValue("U_Worklgth", oRowNum - 1)) & "','" & SqlText(Trim(oProDataSource.GetValue("U_ByBitNum", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_DODCode", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_PackLay", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_SecShape", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_PackNorm", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_AcTimes", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_ScrView", oRowNum - 1))) & "','" & SqlText(Trim(oProDataSource.GetValue("U_RollView", oRowNum - 1))) & "','" & CDec(oProDataSource.GetValue("U_ItemArea", oRowNum - 1)) & "','" & SqlText(Trim(oProDataSource.GetValue("U_Specoef", oRowNum - 1))) & "','" & SqlText(Trim(iForm.Items.Item("ItemCode").Specific.string)) & "','" & SqlText(Trim(iForm.Items.Item("ItemName").Specific.string)) & "'"

                            ' The procedure must return at least one row of four numeric columns,
                            ' in the order standard time, production time, work time and the
                            ' fourth value. Only the first row is used. If it returns no rows,
                            ' oDr(0) throws, and this branch has no Try, so the error leaves the
                            ' handler after the row has already been overwritten with the form's
                            ' values.
                            oDr = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                            ' The four columns are read by position, not by name, so their order
                            ' in the procedure's result decides which field each value lands in. A
                            ' NULL in any of them cannot be converted to Double and raises an
                            ' error here.
                            Dim iMP_Normtime As Double = oDr(0)(0) '标时
                            ' The second column is the value that becomes U_PTime and the PlanTime
                            ' field when the times are computed.
                            Dim iMP_Plantime As Double = oDr(0)(1) '生产数
                            Dim iMP_worktime As Double = oDr(0)(2) '作业数
                            ' The fourth value is stored in U_SGLUTime in both branches below,
                            ' even when the times are entered by hand.
                            Dim iMP_Slgluinetime As Double = oDr(0)(3) '双管变量
                            ' AssTime 0 means no time was entered by hand, so the procedure's
                            ' results are stored and shown, and the row is flagged IsAss = "N".
                            ' Any other AssTime overrides the standard and production times with
                            ' the values typed on the form.
                            If oForm.DataSources.UserDataSources.Item("AssTime").Value = 0 Then
                                ' Each Double result is converted to text as it is passed to
                                ' SetValue, replacing the form values written a few steps earlier.
                                oProDataSource.SetValue("U_STime", oRowNum - 1, iMP_Normtime)
                                oProDataSource.SetValue("U_PTime", oRowNum - 1, iMP_Plantime)
                                ' WorkTime receives the third column only in this branch. The
                                ' hand-entered branch stores 0.
                                oProDataSource.SetValue("U_WorkTime", oRowNum - 1, iMP_worktime)
                                oProDataSource.SetValue("U_SGLUTime", oRowNum - 1, iMP_Slgluinetime)

                                ' The form shows the computed times, so the user sees what was
                                ' stored in the row.
                                oForm.DataSources.UserDataSources.Item("NormTime").Value = iMP_Normtime
                                ' PlanTime shows the second column, the same value just stored in
                                ' U_PTime.
                                oForm.DataSources.UserDataSources.Item("PlanTime").Value = iMP_Plantime
                                oForm.DataSources.UserDataSources.Item("WorkTime").Value = iMP_worktime
                                ' The fourth value is shown here, so when times are computed the
                                ' form and the row agree on all four.
                                oForm.DataSources.UserDataSources.Item("SGLUTime").Value = iMP_Slgluinetime
                                ' IsAss is the only marker of a hand-entered time. RowUp and
                                ' RowDown refill AssTime and APlanTime from U_STime and U_PTime
                                ' when it is "Y", so whenever the flag is "Y" those two columns
                                ' must hold the entered values and not computed ones.
                                oProDataSource.SetValue("U_IsAss", oRowNum - 1, "N")
                            Else
                                ' AssTime goes into U_STime and APlanTime into U_PTime. Example:
                                ' AssTime 12.5 and APlanTime 40 store 12.5 and 40 and a WorkTime
                                ' of 0, whatever the procedure returned for the first three
                                ' columns.
                                oProDataSource.SetValue("U_STime", oRowNum - 1, CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value))
                                ' CDbl needs numeric text in AssTime and APlanTime. AssTime is
                                ' non-zero here, but APlanTime may still be 0, and then U_PTime is
                                ' stored as 0.
                                oProDataSource.SetValue("U_PTime", oRowNum - 1, CDbl(oForm.DataSources.UserDataSources.Item("APlanTime").Value))
                                oProDataSource.SetValue("U_WorkTime", oRowNum - 1, 0)
                                ' In the hand-entered case the row keeps the procedure's fourth
                                ' value while the form shows 0 for it. WorkTime is 0 in both.
                                ' After moving away and back, the form shows the stored fourth
                                ' value, because navigation loads it from the row.
                                oProDataSource.SetValue("U_SGLUTime", oRowNum - 1, iMP_Slgluinetime)

                                oForm.DataSources.UserDataSources.Item("NormTime").Value = CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value)
                                oForm.DataSources.UserDataSources.Item("PlanTime").Value = CDbl(oForm.DataSources.UserDataSources.Item("APlanTime").Value)
                                ' WorkTime is cleared on the form to match the 0 just stored in
                                ' the row.
                                oForm.DataSources.UserDataSources.Item("WorkTime").Value = 0
                                oForm.DataSources.UserDataSources.Item("SGLUTime").Value = 0
                                oProDataSource.SetValue("U_IsAss", oRowNum - 1, "Y")
                            End If

                        End If
                    End If
                    ' Up and Down act only after the click and reuse the row source found at the
                    ' top of this case. Neither saves the current form values first, so edits not
                    ' applied with ComPut are lost when another row loads.
                    If pVal.ItemUID = "Up" And pVal.BeforeAction = False Then
                        '向上 
                        Call RowUp(FormUID, oRowNum, oProDataSource, BubbleEvent)
                    ElseIf pVal.ItemUID = "Down" And pVal.BeforeAction = False Then
                        '向下 
                        Call RowDown(FormUID, oRowNum, oProDataSource, BubbleEvent)
                    End If
                ' RowNum is read for every key pressed in any field of this form, though only
                ' three keys use it.
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                    Dim oProDataSource As SAPbouiCOM.DBDataSource
                    oRowNum = oForm.DataSources.UserDataSources.Item("RowNum").Value
                    ' CharPressed carries the key code: 38 is the up arrow, 40 the down arrow and
                    ' 32 the space bar. All three are handled only after the key has been
                    ' processed.
                    If pVal.CharPressed = "38" And (Not pVal.BeforeAction) Then
                        ' The parent and its row source are looked up inside each arrow branch, so
                        ' other keys do not need the parent mapping.
                        iForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oProDataSource = iForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
                        ' As with the Up button, the arrow moves to another row without saving the
                        ' edits made on the current one.
                        Call RowUp(FormUID, oRowNum, oProDataSource, BubbleEvent)
                    ElseIf pVal.CharPressed = "40" And (Not pVal.BeforeAction) Then
                        iForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oProDataSource = iForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
                        ' The down arrow uses the same wrapping as the Down button, so pressing it
                        ' on the last row loads the first.
                        Call RowDown(FormUID, oRowNum, oProDataSource, BubbleEvent)
                    ElseIf pVal.CharPressed = "32" And (Not pVal.BeforeAction) Then
                        ' IsFocus is "Y" only while McCode has focus, as maintained by the focus
                        ' handlers below. A space pressed in any other field does nothing here.
                        If Trim(oForm.DataSources.UserDataSources.Item("IsFocus").Value) = "Y" Then
                            ' oGrid receives the picker's grid so that the query result can be
                            ' bound to it.
                            Dim oGrid As SAPbouiCOM.Grid
                            ' The picker layout is an embedded resource, and its manifest name
                            ' must match exactly. Add throws if this form already has a picker
                            ' registered. The pair of entries links the picker to this form in
                            ' both directions, and it is what the guard at the top of this handler
                            ' looks for.
                            iForm = PublicClass.PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("EMC.机群选择清单.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            ' The value stored is the picker's UID, which the guard at the top
                            ' passes to Forms.Item to bring the picker forward.
                            Form_ModuleHas.Add(pVal.FormUID, iForm.UniqueID)
                            ' The reverse entry lets the picker's handling find this editor from
                            ' the picker's UID, in the same way this editor finds the routing
                            ' form.
                            Module_FormModuleHas.Add(iForm.UniqueID, pVal.FormUID)
                            ' Grid is an item of the picker form, not of this editor.
                            oGrid = iForm.Items.Item("Grid").Specific
                            Dim SQLStr As String = ""
                            ' This lists each machine group once, taking only groups whose U_PCode
                            ' belongs to a work order with U_UserField2 equal to the current team
                            ' code. The team code is passed through SqlText before it is placed in
                            ' the literal.
                            SQLStr = " SELECT Distinct Code 机群代码,Name 机群名称 From [@KEN_MSET] " & vbLf & " WHERE U_PCode in (SELECT Code  " & vbLf & "                  FROM [@KEN_WORDER]  " & vbLf & "                  WHERE U_UserField2 ='" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value)) & "')"
                            ' Looking the table up by name raises an error here if the picker
                            ' layout has no data table named DataTable, before any query runs.
                            iForm.DataSources.DataTables.Item("DataTable")
                            ' Item(0) and Item("DataTable") have to be the same table, so
                            ' DataTable must be the first data table defined in the picker's
                            ' layout.
                            iForm.DataSources.DataTables.Item(0).ExecuteQuery(SQLStr) '查询
                            ' Binding after ExecuteQuery lets the grid take its columns from the
                            ' query result, so the two aliased columns become the grid's columns.
                            oGrid.DataTable = iForm.DataSources.DataTables.Item("DataTable")
                        End If
                    End If

                ' Closing is handled in the before-action pass. The routing form is refreshed
                ' while this editor still exists and its map entries are still present.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Only the before-action pass does work, so a cancelled close leaves
                    ' everything as it was.
                    If pVal.BeforeAction Then
                        ' This runs when the editor closes, when it is still registered as a child
                        ' of the routing form. The parent's Matrix1 is reloaded so it shows the
                        ' row values written here.
                        If BubbleEvent AndAlso Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' From here on, oForm is the routing form and not this editor.
                            oForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix
                            ' Matrix1 on the routing form displays the rows of the data source
                            ' this editor wrote into.
                            oMatrix = oForm.Items.Item("Matrix1").Specific
                            Try
                                ' Freezing makes the matrix redraw once. The Finally unfreezes it
                                ' even if the reload fails, and reload errors are swallowed.
                                oForm.Freeze(True)
                                ' LoadFromDataSource copies the data source rows into the matrix.
                                ' Values written by ComPut and by the team lookup in RowUp or
                                ' RowDown become visible this way.
                                oMatrix.LoadFromDataSource()
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                            ' Writes made through a DBDataSource leave the parent in OK mode.
                            ' Switching it to Update mode lets the edited rows be saved.
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                ' Only OK mode is switched. A parent in Add mode, or already in
                                ' Update mode, is left as it is.
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If
                            ' The picker entry is removed using the parent UID looked up in the
                            ' second map, so that lookup has to happen before the second map's own
                            ' entry is removed.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            ' Once this entry is gone, later clicks or keys for this editor's UID
                            ' can no longer find the routing form through the map.
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                ' A failure in either focus handler leaves IsFocus unchanged.
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                    Try
                        ' IsFocus mirrors whether McCode has focus, so the space-bar handler can
                        ' tell when to open the picker. Errors are swallowed.
                        If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                            ' IsFocus Y is the only condition the space-bar handler checks before
                            ' it opens the picker.
                            oForm.DataSources.UserDataSources.Item("IsFocus").Value = "Y"
                        End If
                    Catch ex As Exception

                    End Try

                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    Try
                        If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                            ' Leaving McCode clears the flag, so a space typed in any other field
                            ' is ignored. RowUp and RowDown clear it too.
                            oForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                        End If
                    Catch ex As Exception

                    End Try


                ' Only the DODCode choose-from-list is handled, and only after the selection has
                ' been made.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Any error while reading the selection is swallowed, leaving DODCode as it
                    ' was.
                    If pVal.ItemUID = "DODCode" And Not pVal.BeforeAction Then
                        Try
                            ' The picked row's Code column, taken from its first selected row,
                            ' becomes DODCode, the value ZH01 validation requires.
                            oForm.DataSources.UserDataSources.Item("DODCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception

                        End Try
                    End If

                ' Combo selections are not handled on this form.
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
            End Select
        End Sub
        ''' <summary>
        ''' This form handles no menu events.
        ''' </summary>
        Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        End Sub
        ''' <summary>
        ''' This doubles each single quote so that text embedded in a T-SQL string literal cannot
        ''' close it. Example: a'b becomes a''b.
        ''' </summary>
        Private Function SqlText(ByVal value As String) As String
            ' Every user-typed or row value that this class places inside a quoted SQL literal
            ' passes through here first.
            Return Replace(value, "'", "''")
        End Function
        ''' <summary>
        ''' Loads the next routing row into this editor, wrapping past the last row. oRowNum is the
        ''' current 1-based position and oFatherSubDBDataSource is the routing form's row source,
        ''' into which the method may write team fields. BubbleEvent is set False when the loaded
        ''' row lacks its team code, its operation code or a required OPTeam.
        ''' </summary>
        Private Sub RowDown(ByVal FormUID As String, ByRef oRowNum As Integer, ByRef oFatherSubDBDataSource As SAPbouiCOM.DBDataSource, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form
            ' oPreNum is the 0-based index of the row to load.
            Dim oPreNum As Integer

            ' FormUID is this editor's UID. The routing form itself is not needed, because its
            ' data source is passed in.
            oForm = SboApplication.Forms.Item(FormUID)
            ' RowNum is 1-based and oPreNum is a 0-based row index. With Size 5: RowNum 2 gives
            ' index 2 (row 3), RowNum 4 gives index 4 (row 5, with the last-row message), and
            ' RowNum 5 wraps to index 0 (row 1, with the first-row message). With Size 1 there is
            ' no message and index 0 is reloaded.
            If oRowNum = oFatherSubDBDataSource.Size - 1 Then
                ' The message is suppressed for a one-row routing, where moving always reloads the
                ' same row.
                If oFatherSubDBDataSource.Size <> 1 Then
                    SboApplication.SetStatusBarMessage("最后一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
                ' Size - 1 is the last index. Example: Size 5 and RowNum 4 load index 4, the fifth
                ' row.
                oPreNum = oFatherSubDBDataSource.Size - 1
            ElseIf oRowNum = oFatherSubDBDataSource.Size Then
                If oFatherSubDBDataSource.Size <> 1 Then
                    SboApplication.SetStatusBarMessage("第一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
                oPreNum = 0
            Else
                ' Because RowNum is 1-based, it is already the 0-based index of the next row.
                ' Example: RowNum 2 loads index 2, the third row.
                oPreNum = oRowNum
            End If
            Try
                ' Freezing stops the form from redrawing as each field is filled. The Finally at
                ' the end always unfreezes it.
                oForm.Freeze(True)
                ' Every field below is overwritten, so form edits that were not applied with
                ' ComPut are discarded.
                oForm.DataSources.UserDataSources.Item("TeamCode").Value = oFatherSubDBDataSource.GetValue("U_Shift", oPreNum)
                oForm.DataSources.UserDataSources.Item("TeamName").Value = oFatherSubDBDataSource.GetValue("U_TeamName", oPreNum)
                oForm.DataSources.UserDataSources.Item("ProCode").Value = oFatherSubDBDataSource.GetValue("U_OPCode", oPreNum)
                oForm.DataSources.UserDataSources.Item("ProName").Value = oFatherSubDBDataSource.GetValue("U_OPName", oPreNum)
                oForm.DataSources.UserDataSources.Item("OPOrder").Value = oFatherSubDBDataSource.GetValue("U_OPOrder", oPreNum)
                oForm.DataSources.UserDataSources.Item("ProDesc").Value = oFatherSubDBDataSource.GetValue("U_OPDesc", oPreNum)

                ' The displayed times come straight from the row, whether they were computed or
                ' entered by hand.
                oForm.DataSources.UserDataSources.Item("NormTime").Value = oFatherSubDBDataSource.GetValue("U_STime", oPreNum)
                oForm.DataSources.UserDataSources.Item("WorkTime").Value = oFatherSubDBDataSource.GetValue("U_WorkTime", oPreNum)
                oForm.DataSources.UserDataSources.Item("SGLUTime").Value = oFatherSubDBDataSource.GetValue("U_SGLUTime", oPreNum)
                oForm.DataSources.UserDataSources.Item("PlanTime").Value = oFatherSubDBDataSource.GetValue("U_PTime", oPreNum)

                ' A row flagged "Y" refills AssTime and APlanTime from its stored times, so the
                ' next ComPut keeps the hand-entered values. Any other flag value clears them, so
                ' the next ComPut recomputes the times.
                If Trim(oFatherSubDBDataSource.GetValue("U_IsAss", oPreNum)) = "Y" Then
                    ' Example: a row stored with U_STime 12.5, U_PTime 40 and IsAss Y shows
                    ' AssTime 12.5 and APlanTime 40.
                    oForm.DataSources.UserDataSources.Item("AssTime").Value = oFatherSubDBDataSource.GetValue("U_STime", oPreNum)
                    oForm.DataSources.UserDataSources.Item("APlanTime").Value = oFatherSubDBDataSource.GetValue("U_PTime", oPreNum)
                Else
                    ' With AssTime 0, the next ComPut runs the per-team field checks and stores
                    ' the procedure's times.
                    oForm.DataSources.UserDataSources.Item("AssTime").Value = 0
                    oForm.DataSources.UserDataSources.Item("APlanTime").Value = 0
                End If

                ' RowNum is kept 1-based, which is why every row access elsewhere subtracts 1.
                oForm.DataSources.UserDataSources.Item("RowNum").Value = oPreNum + 1
                ' McCode must be loaded before the OPTeam test further down, which uses it to
                ' decide whether the team is looked up again.
                oForm.DataSources.UserDataSources.Item("McCode").Value = oFatherSubDBDataSource.GetValue("U_WCRes", oPreNum)
                oForm.DataSources.UserDataSources.Item("McName").Value = oFatherSubDBDataSource.GetValue("U_WCResName", oPreNum)
                oForm.DataSources.UserDataSources.Item("PITTime").Value = oFatherSubDBDataSource.GetValue("U_PITTime", oPreNum)
                oForm.DataSources.UserDataSources.Item("Remark").Value = oFatherSubDBDataSource.GetValue("U_SubRemark", oPreNum)
                oForm.DataSources.UserDataSources.Item("ToolNum").Value = oFatherSubDBDataSource.GetValue("U_ToolNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("ROUTNum").Value = oFatherSubDBDataSource.GetValue("U_ROUTNum", oPreNum)
                ' A blank BendSide is shown as "A". The default reaches the row only when ComPut
                ' writes the form back.
                If Trim(oFatherSubDBDataSource.GetValue("U_BendSide", oPreNum)) = "" Then
                    ' Example: a row whose U_BendSide is blank or only spaces shows A.
                    oForm.DataSources.UserDataSources.Item("BendSide").Value = "A"
                Else
                    oForm.DataSources.UserDataSources.Item("BendSide").Value = oFatherSubDBDataSource.GetValue("U_BendSide", oPreNum)
                End If

                ' A stored BendNum of "0" or blank is shown as 1. Example: "0" shows 1, "3" shows
                ' 3. IIf evaluates both of its arms, which is harmless here because both only read
                ' the row. As with BendSide, the row changes only on ComPut.
                If Trim(IIf(Trim(oFatherSubDBDataSource.GetValue("U_BendNum", oPreNum)) = "0", "", oFatherSubDBDataSource.GetValue("U_BendNum", oPreNum))) = "" Then
                    oForm.DataSources.UserDataSources.Item("BendNum").Value = 1
                Else
                    oForm.DataSources.UserDataSources.Item("BendNum").Value = oFatherSubDBDataSource.GetValue("U_BendNum", oPreNum)
                End If

                ' The remaining detail fields are copied without defaults, so blanks stay blank.
                oForm.DataSources.UserDataSources.Item("CutNum").Value = oFatherSubDBDataSource.GetValue("U_CutNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("JoinNum").Value = oFatherSubDBDataSource.GetValue("U_JoinNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("JoinLgth").Value = oFatherSubDBDataSource.GetValue("U_JoinLgth", oPreNum)
                oForm.DataSources.UserDataSources.Item("SowNum").Value = oFatherSubDBDataSource.GetValue("U_SowNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("PolLgth").Value = oFatherSubDBDataSource.GetValue("U_PolLgth", oPreNum)
                oForm.DataSources.UserDataSources.Item("PolNum").Value = oFatherSubDBDataSource.GetValue("U_PolNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("PuSdFace").Value = oFatherSubDBDataSource.GetValue("U_PuSdFace", oPreNum)
                oForm.DataSources.UserDataSources.Item("DrawFace").Value = oFatherSubDBDataSource.GetValue("U_DrawFace", oPreNum)
                oForm.DataSources.UserDataSources.Item("DrawView").Value = oFatherSubDBDataSource.GetValue("U_DrawView", oPreNum)
                oForm.DataSources.UserDataSources.Item("Worklgth").Value = oFatherSubDBDataSource.GetValue("U_Worklgth", oPreNum)
                oForm.DataSources.UserDataSources.Item("ByBitNum").Value = oFatherSubDBDataSource.GetValue("U_ByBitNum", oPreNum)

                ' DODCode and Specoef were stored trimmed by ComPut, and ItemArea was stored as a
                ' Decimal.
                oForm.DataSources.UserDataSources.Item("DODCode").Value = oFatherSubDBDataSource.GetValue("U_DODCode", oPreNum)
                oForm.DataSources.UserDataSources.Item("Specoef").Value = oFatherSubDBDataSource.GetValue("U_Specoef", oPreNum)
                oForm.DataSources.UserDataSources.Item("ItemArea").Value = oFatherSubDBDataSource.GetValue("U_ItemArea", oPreNum)
                ' UpMold and LowMold are loaded for every row, although SetItemStatus shows them
                ' only for ZE01.
                oForm.DataSources.UserDataSources.Item("UpMold").Value = oFatherSubDBDataSource.GetValue("U_UpMold", oPreNum)
                oForm.DataSources.UserDataSources.Item("LowMold").Value = oFatherSubDBDataSource.GetValue("U_LowMold", oPreNum)


                oForm.DataSources.UserDataSources.Item("PackLay").Value = oFatherSubDBDataSource.GetValue("U_PackLay", oPreNum)
                oForm.DataSources.UserDataSources.Item("SecShape").Value = oFatherSubDBDataSource.GetValue("U_SecShape", oPreNum)
                oForm.DataSources.UserDataSources.Item("PackNorm").Value = oFatherSubDBDataSource.GetValue("U_PackNorm", oPreNum)
                oForm.DataSources.UserDataSources.Item("AcTimes").Value = oFatherSubDBDataSource.GetValue("U_AcTimes", oPreNum)


                ' OPTeam must be loaded before the lookup below, which tests it together with
                ' McCode.
                oForm.DataSources.UserDataSources.Item("OPTeam").Value = oFatherSubDBDataSource.GetValue("U_OPTeam", oPreNum)
                oForm.DataSources.UserDataSources.Item("ScrView").Value = oFatherSubDBDataSource.GetValue("U_ScrView", oPreNum)
                oForm.DataSources.UserDataSources.Item("RollView").Value = oFatherSubDBDataSource.GetValue("U_RollView", oPreNum)
                ' IsFocus is reset so that a space pressed after moving does not open the picker
                ' until McCode gets focus again.
                oForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                ' sSql and oDr serve only the operation-master lookup.
                Dim sSql As String = ""
                Dim oDr As Data.DataRow()
                ' The inner Try keeps a failed lookup from ending the load. The visibility step
                ' after it still runs.
                Try
                    ' When McCode or OPTeam is blank, the team code, team name and OPTeam are read
                    ' again from the operation master by ProCode. They overwrite both the form and
                    ' the row, even a team the row already had. isnull turns missing columns into
                    ' empty strings. Errors are swallowed, and the loaded values stay. The row
                    ' change reaches the database only when the parent form is saved.
                    If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                        ' Example: a ZA01 row has no McCode, so every visit to it runs this lookup
                        ' and rewrites its team fields from the master record.
                        sSql = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & vbLf & " From [@SJ_MMSOPRE] T0  " & vbLf & " WHERE Code = '" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value)) & "' "
                        oDr = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                        ' When ProCode matches no master record, nothing is changed, and the row
                        ' keeps the team and OPTeam it was loaded with.
                        If oDr.Length > 0 Then
                            oForm.DataSources.UserDataSources.Item("TeamCode").Value = oDr(0)("班组代码")
                            oForm.DataSources.UserDataSources.Item("TeamName").Value = oDr(0)("班组名称")
                            oForm.DataSources.UserDataSources.Item("OPTeam").Value = oDr(0)("工艺参数")
                            ' These writes change the routing form's data source directly. The
                            ' routing matrix shows them only after this editor closes and reloads
                            ' it.
                            oFatherSubDBDataSource.SetValue("U_Shift", oPreNum, oDr(0)("班组代码"))
                            oFatherSubDBDataSource.SetValue("U_TeamName", oPreNum, oDr(0)("班组名称"))
                            oFatherSubDBDataSource.SetValue("U_OPTeam", oPreNum, oDr(0)("工艺参数"))
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' This is the same team and OPTeam test as the one ComPut uses, so a row that
                ' would fail validation opens with every detail field hidden.
                If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                    '装配 
                    If (Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZA01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZD01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZP01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZH01" Or Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                        ' Focus moves to WL_XL before SetItemStatus, so the field being hidden is
                        ' never the one holding focus.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' With ISOpen False, SetItemStatus hides every detail field, so the team
                        ' code passed here does not affect the layout.
                        SetItemStatus(oForm, Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                        ' IsOpen N marks a row that is shown without detail fields.
                        oForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                        ' This message is shown without the error flag, unlike the ComPut
                        ' validation messages.
                        SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        ' Exit Sub inside the Try still runs the Finally, so the form is unfrozen
                        ' on this path too.
                        Exit Sub
                    End If
                    ' For a row that passes, the detail fields for its team are shown. A team code
                    ' that SetItemStatus does not handle keeps the previous row's layout.
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    ' SetItemStatus gets the team code trimmed, the same way the ComPut checks
                    ' compare it.
                    SetItemStatus(oForm, Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value), True)
                    ' IsOpen records whether the detail fields were shown for this row.
                    oForm.DataSources.UserDataSources.Item("IsOpen").Value = "Y"

                Else
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    SetItemStatus(oForm, Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                    oForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                    ' This path is taken when TeamCode or ProCode is still blank after the lookup.
                    SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    BubbleEvent = False
                    Exit Sub
                End If
            Catch ex As Exception

            Finally
                ' This runs on every path through the Try, including both Exit Sub statements, so
                ' the form never stays frozen.
                oForm.Freeze(False)
            End Try
        End Sub
        ''' <summary>
        ''' Loads the previous routing row, wrapping from the first row to the last. Apart from the
        ''' index arithmetic, it performs the same load as RowDown, so any field added to one must
        ''' also be added to the other.
        ''' </summary>
        Private Sub RowUp(ByVal FormUID As String, ByRef oRowNum As Integer, ByRef oFatherSubDBDataSource As SAPbouiCOM.DBDataSource, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form
            Dim oPreNum As Integer
            oForm = SboApplication.Forms.Item(FormUID)
            ' Moving up wraps the same way. With Size 5: RowNum 1 gives index 4 (row 5, with the
            ' last-row message), RowNum 2 gives index 0 (row 1, with the first-row message), and
            ' RowNum 4 gives index 2 (row 3).
            If oRowNum = 1 Then
                ' Example: Size 1 and RowNum 1 load index 0 again, with no message.
                If oFatherSubDBDataSource.Size <> 1 Then
                    SboApplication.SetStatusBarMessage("最后一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
                ' RowNum 1 is the first row, so Up wraps to the last index, Size - 1.
                oPreNum = oFatherSubDBDataSource.Size - 1
            ElseIf oRowNum = 2 Then
                If oFatherSubDBDataSource.Size <> 1 Then
                    SboApplication.SetStatusBarMessage("第一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
                oPreNum = oRowNum - 2
            Else
                ' Example: RowNum 4 is index 3, so the previous row is index 2.
                oPreNum = oRowNum - 2
            End If
            Try
                oForm.Freeze(True)
                oForm.DataSources.UserDataSources.Item("TeamCode").Value = oFatherSubDBDataSource.GetValue("U_Shift", oPreNum)
                oForm.DataSources.UserDataSources.Item("TeamName").Value = oFatherSubDBDataSource.GetValue("U_TeamName", oPreNum)
                oForm.DataSources.UserDataSources.Item("ProCode").Value = oFatherSubDBDataSource.GetValue("U_OPCode", oPreNum)
                oForm.DataSources.UserDataSources.Item("ProName").Value = oFatherSubDBDataSource.GetValue("U_OPName", oPreNum)
                oForm.DataSources.UserDataSources.Item("OPOrder").Value = oFatherSubDBDataSource.GetValue("U_OPOrder", oPreNum)
                oForm.DataSources.UserDataSources.Item("ProDesc").Value = oFatherSubDBDataSource.GetValue("U_OPDesc", oPreNum)

                ' The times, the IsAss handling and RowNum follow the same rules as in RowDown.
                oForm.DataSources.UserDataSources.Item("NormTime").Value = oFatherSubDBDataSource.GetValue("U_STime", oPreNum)
                oForm.DataSources.UserDataSources.Item("WorkTime").Value = oFatherSubDBDataSource.GetValue("U_WorkTime", oPreNum)
                oForm.DataSources.UserDataSources.Item("SGLUTime").Value = oFatherSubDBDataSource.GetValue("U_SGLUTime", oPreNum)
                oForm.DataSources.UserDataSources.Item("PlanTime").Value = oFatherSubDBDataSource.GetValue("U_PTime", oPreNum)
                If Trim(oFatherSubDBDataSource.GetValue("U_IsAss", oPreNum)) = "Y" Then
                    oForm.DataSources.UserDataSources.Item("AssTime").Value = oFatherSubDBDataSource.GetValue("U_STime", oPreNum)
                    oForm.DataSources.UserDataSources.Item("APlanTime").Value = oFatherSubDBDataSource.GetValue("U_PTime", oPreNum)
                Else
                    oForm.DataSources.UserDataSources.Item("AssTime").Value = 0
                    oForm.DataSources.UserDataSources.Item("APlanTime").Value = 0
                End If

                ' RowNum is written partway through the load. If a later GetValue fails, RowNum
                ' already points at the new row while the fields after it still hold the previous
                ' row's values.
                oForm.DataSources.UserDataSources.Item("RowNum").Value = oPreNum + 1
                oForm.DataSources.UserDataSources.Item("McCode").Value = oFatherSubDBDataSource.GetValue("U_WCRes", oPreNum)
                oForm.DataSources.UserDataSources.Item("McName").Value = oFatherSubDBDataSource.GetValue("U_WCResName", oPreNum)
                oForm.DataSources.UserDataSources.Item("PITTime").Value = oFatherSubDBDataSource.GetValue("U_PITTime", oPreNum)
                oForm.DataSources.UserDataSources.Item("Remark").Value = oFatherSubDBDataSource.GetValue("U_SubRemark", oPreNum)
                oForm.DataSources.UserDataSources.Item("ToolNum").Value = oFatherSubDBDataSource.GetValue("U_ToolNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("ROUTNum").Value = oFatherSubDBDataSource.GetValue("U_ROUTNum", oPreNum)
                ' BendSide and BendNum get the same display defaults as in RowDown.
                If Trim(oFatherSubDBDataSource.GetValue("U_BendSide", oPreNum)) = "" Then
                    oForm.DataSources.UserDataSources.Item("BendSide").Value = "A"
                Else
                    oForm.DataSources.UserDataSources.Item("BendSide").Value = oFatherSubDBDataSource.GetValue("U_BendSide", oPreNum)
                End If

                If Trim(IIf(Trim(oFatherSubDBDataSource.GetValue("U_BendNum", oPreNum)) = "0", "", oFatherSubDBDataSource.GetValue("U_BendNum", oPreNum))) = "" Then
                    oForm.DataSources.UserDataSources.Item("BendNum").Value = 1
                Else
                    oForm.DataSources.UserDataSources.Item("BendNum").Value = oFatherSubDBDataSource.GetValue("U_BendNum", oPreNum)
                End If

                oForm.DataSources.UserDataSources.Item("CutNum").Value = oFatherSubDBDataSource.GetValue("U_CutNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("JoinNum").Value = oFatherSubDBDataSource.GetValue("U_JoinNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("JoinLgth").Value = oFatherSubDBDataSource.GetValue("U_JoinLgth", oPreNum)
                oForm.DataSources.UserDataSources.Item("SowNum").Value = oFatherSubDBDataSource.GetValue("U_SowNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("PolLgth").Value = oFatherSubDBDataSource.GetValue("U_PolLgth", oPreNum)
                oForm.DataSources.UserDataSources.Item("PolNum").Value = oFatherSubDBDataSource.GetValue("U_PolNum", oPreNum)
                oForm.DataSources.UserDataSources.Item("PuSdFace").Value = oFatherSubDBDataSource.GetValue("U_PuSdFace", oPreNum)
                oForm.DataSources.UserDataSources.Item("DrawFace").Value = oFatherSubDBDataSource.GetValue("U_DrawFace", oPreNum)
                oForm.DataSources.UserDataSources.Item("DrawView").Value = oFatherSubDBDataSource.GetValue("U_DrawView", oPreNum)
                oForm.DataSources.UserDataSources.Item("Worklgth").Value = oFatherSubDBDataSource.GetValue("U_Worklgth", oPreNum)
                oForm.DataSources.UserDataSources.Item("ByBitNum").Value = oFatherSubDBDataSource.GetValue("U_ByBitNum", oPreNum)

                oForm.DataSources.UserDataSources.Item("Specoef").Value = oFatherSubDBDataSource.GetValue("U_Specoef", oPreNum)
                oForm.DataSources.UserDataSources.Item("ItemArea").Value = oFatherSubDBDataSource.GetValue("U_ItemArea", oPreNum)
                oForm.DataSources.UserDataSources.Item("UpMold").Value = oFatherSubDBDataSource.GetValue("U_UpMold", oPreNum)
                oForm.DataSources.UserDataSources.Item("LowMold").Value = oFatherSubDBDataSource.GetValue("U_LowMold", oPreNum)
                ' Here DODCode is loaded after the mold fields. The order of these copies has no
                ' effect on the result.
                oForm.DataSources.UserDataSources.Item("DODCode").Value = oFatherSubDBDataSource.GetValue("U_DODCode", oPreNum)
                oForm.DataSources.UserDataSources.Item("PackLay").Value = oFatherSubDBDataSource.GetValue("U_PackLay", oPreNum)
                oForm.DataSources.UserDataSources.Item("SecShape").Value = oFatherSubDBDataSource.GetValue("U_SecShape", oPreNum)
                oForm.DataSources.UserDataSources.Item("PackNorm").Value = oFatherSubDBDataSource.GetValue("U_PackNorm", oPreNum)
                oForm.DataSources.UserDataSources.Item("AcTimes").Value = oFatherSubDBDataSource.GetValue("U_AcTimes", oPreNum)

                oForm.DataSources.UserDataSources.Item("OPTeam").Value = oFatherSubDBDataSource.GetValue("U_OPTeam", oPreNum)
                oForm.DataSources.UserDataSources.Item("ScrView").Value = oFatherSubDBDataSource.GetValue("U_ScrView", oPreNum)
                oForm.DataSources.UserDataSources.Item("RollView").Value = oFatherSubDBDataSource.GetValue("U_RollView", oPreNum)
                ' IsFocus is cleared for the same reason as in RowDown.
                oForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                Dim sSql As String = ""
                Dim oDr As Data.DataRow()
                Try
                    ' This is the same operation-master lookup as in RowDown, run when McCode or
                    ' OPTeam is blank.
                    If Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                        sSql = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & vbLf & " From [@SJ_MMSOPRE] T0  " & vbLf & " WHERE Code = '" & SqlText(Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value)) & "' "
                        oDr = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                        If oDr.Length > 0 Then
                            oForm.DataSources.UserDataSources.Item("TeamCode").Value = oDr(0)("班组代码")
                            oForm.DataSources.UserDataSources.Item("TeamName").Value = oDr(0)("班组名称")
                            oForm.DataSources.UserDataSources.Item("OPTeam").Value = oDr(0)("工艺参数")
                            ' The looked-up team is written into the row at oPreNum, the index
                            ' just loaded.
                            oFatherSubDBDataSource.SetValue("U_Shift", oPreNum, oDr(0)("班组代码"))
                            oFatherSubDBDataSource.SetValue("U_TeamName", oPreNum, oDr(0)("班组名称"))
                            oFatherSubDBDataSource.SetValue("U_OPTeam", oPreNum, oDr(0)("工艺参数"))
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' From here on, the visibility and BubbleEvent rules match RowDown.
                If Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                    '装配 
                    If (Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZA01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZD01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZP01" And Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "ZH01" Or Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        SetItemStatus(oForm, Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                        oForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                        SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' BubbleEvent is cleared and the load ends. The fields already copied stay
                        ' on the form.
                        BubbleEvent = False
                        Exit Sub
                    End If

                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    SetItemStatus(oForm, Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value), True)
                    oForm.DataSources.UserDataSources.Item("IsOpen").Value = "Y"

                Else

                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                    ' TeamCode is passed even when blank. With ISOpen False its value is not used.
                    SetItemStatus(oForm, Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                    oForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                    SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                    BubbleEvent = False
                    Exit Sub
                End If
            Catch ex As Exception

            Finally
                ' Unfreezing here covers both early exits as well as a swallowed error.
                oForm.Freeze(False)
            End Try
        End Sub
        ''' <summary>
        ''' This shows or hides each detail field together with its "T" label item according to the
        ''' team. Each branch sets every field explicitly, because the previous row may have had a
        ''' different team. A new branch that only turns fields on would leave the previous row's
        ''' fields showing. A team code not listed here leaves visibility as it was. An error, such
        ''' as a missing item, silently stops the remaining assignments.
        ''' </summary>
        Public Sub SetItemStatus(ByVal uForm As SAPbouiCOM.Form, ByVal TeamCode As String, ByVal ISOpen As Boolean)
            '设置明细字段隐藏 或 显示 
            Try
                ' ISOpen True selects the per-team layout. False takes the final Else branch,
                ' which hides every detail field.
                If ISOpen = True Then

                    ' Team codes are compared exactly as passed. Callers trim them first, and a
                    ' code that matches none of the ten branches leaves the current visibility
                    ' unchanged.
                    If TeamCode = "ZA01" Then '装配
                        ' ZA01 hides every detail field, matching its validation, which needs none
                        ' of them.
                        uForm.Items.Item("McCode").Visible = False '机台代码  
                        uForm.Items.Item("TMcCode").Visible = False
                        uForm.Items.Item("McName").Visible = False '机台名称  
                        uForm.Items.Item("TMcName").Visible = False
                        ' The fields are hidden in pairs, each value item together with its T
                        ' label, so a label is never left showing without its field.
                        uForm.Items.Item("PITTime").Visible = False  '理论时间  
                        uForm.Items.Item("TPITTime").Visible = False

                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False

                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False
                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False
                        ' ZA01 also hides UpMold and LowMold, which only ZE01 shows.
                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        ' ScrView, BendSide and ItemArea are hidden here too, leaving no detail
                        ' field visible for ZA01.
                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False

                    ElseIf TeamCode = "ZL01" Then '单元装配

                        ' ZL01 shows only the machine code, machine name and PITTime, the fields
                        ' its validation checks.
                        uForm.Items.Item("McCode").Visible = True 'TRUE
                        uForm.Items.Item("TMcCode").Visible = True 'TRUE



                        uForm.Items.Item("McName").Visible = True 'TRUE
                        uForm.Items.Item("TMcName").Visible = True 'TRUE



                        ' PITTime is shown because, when AssTime is 0, ZL01 validation requires it
                        ' to be non-zero.
                        uForm.Items.Item("PITTime").Visible = True 'TRUE
                        uForm.Items.Item("TPITTime").Visible = True 'TRUE



                        ' Every pair from ToolNum onward is hidden for ZL01.
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False

                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        ' DODCode stays hidden for ZL01. Only ZH01 shows it.
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False
                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False
                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False
                    ElseIf TeamCode = "ZB01" Then '单元 PM069
                        ' ZB01 shows the machine fields, PITTime and ToolNum, which covers
                        ' everything its validation requires.
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False
                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False
                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False
                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False

                        ' The machine pair, PITTime and ToolNum are turned on only after every
                        ' other pair has been hidden.
                        uForm.Items.Item("McCode").Visible = True
                        uForm.Items.Item("TMcCode").Visible = True

                        uForm.Items.Item("McName").Visible = True
                        uForm.Items.Item("TMcName").Visible = True

                        uForm.Items.Item("PITTime").Visible = True
                        uForm.Items.Item("TPITTime").Visible = True
                        ' ToolNum is shown only for ZB01, the one team whose validation requires
                        ' it.
                        uForm.Items.Item("ToolNum").Visible = True
                        uForm.Items.Item("TToolNum").Visible = True
                    ElseIf TeamCode = "ZD01" Then '下料
                        ' ZD01 shows the machine fields and ROUTNum. OPTeam, which it also
                        ' requires, is not handled in this method.
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False

                        ' AcTimes is hidden for ZD01. Only ZF01 shows it.
                        uForm.Items.Item("AcTimes").Visible = False
                        uForm.Items.Item("TAcTimes").Visible = False

                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False

                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False

                        ' McCode and McName are shown because ZD01 validation requires a machine
                        ' code.
                        uForm.Items.Item("McCode").Visible = True '机台代码
                        uForm.Items.Item("TMcCode").Visible = True
                        uForm.Items.Item("McName").Visible = True  '机台名称
                        uForm.Items.Item("TMcName").Visible = True

                        ' ROUTNum is shown only for ZD01, matching its ROUTNum check.
                        uForm.Items.Item("ROUTNum").Visible = True  '工艺数量
                        uForm.Items.Item("TROUTNum").Visible = True
                    ElseIf TeamCode = "ZE01" Then '折弯
                        ' ZE01 shows the machine fields, the bending and cutting counts, the upper
                        ' and lower molds, Specoef and BendSide.
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False

                        ' ROUTNum and ToolNum are hidden for ZE01, which needs neither of them.
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False

                        uForm.Items.Item("AcTimes").Visible = False
                        uForm.Items.Item("TAcTimes").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False

                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False
                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False

                        uForm.Items.Item("McCode").Visible = True
                        uForm.Items.Item("TMcCode").Visible = True
                        uForm.Items.Item("McName").Visible = True
                        uForm.Items.Item("TMcName").Visible = True


                        ' BendNum and CutNum are shown only for ZE01, and both are among its five
                        ' required fields.
                        uForm.Items.Item("BendNum").Visible = True  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = True
                        uForm.Items.Item("CutNum").Visible = True    '下料工数
                        uForm.Items.Item("TCutNum").Visible = True

                        ' UpMold and LowMold are shown only in this branch.
                        uForm.Items.Item("UpMold").Visible = True  '上模
                        uForm.Items.Item("TUpMold").Visible = True
                        uForm.Items.Item("LowMold").Visible = True     '下模
                        uForm.Items.Item("TLowMold").Visible = True
                        ' Specoef and BendSide complete the set of ZE01 required fields shown to
                        ' the user.
                        uForm.Items.Item("Specoef").Visible = True       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = True

                        uForm.Items.Item("TBendSide").Visible = True
                        uForm.Items.Item("BendSide").Visible = True
                    ElseIf TeamCode = "ZF01" Then '焊接
                        ' ZF01 shows every process-specific count and length used by the OPTeam
                        ' checks, as well as ItemArea, and hides the machine and packing fields.
                        uForm.Items.Item("McCode").Visible = False
                        uForm.Items.Item("TMcCode").Visible = False
                        uForm.Items.Item("McName").Visible = False
                        uForm.Items.Item("TMcName").Visible = False
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False

                        ' The machine, PITTime, ToolNum and ROUTNum pairs are all hidden, because
                        ' ZF01 validation checks none of them.
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False

                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False

                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False

                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        ' RollView is shown only for ZF01, where one OPTeam value requires it.
                        uForm.Items.Item("RollView").Visible = True  '卷元次数
                        uForm.Items.Item("TRollView").Visible = True
                        uForm.Items.Item("JoinNum").Visible = True      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = True
                        uForm.Items.Item("JoinLgth").Visible = True '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = True
                        ' SowNum and AcTimes are both shown because one OPTeam value requires this
                        ' pair together.
                        uForm.Items.Item("TSowNum").Visible = True  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = True
                        uForm.Items.Item("PolLgth").Visible = True     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = True
                        uForm.Items.Item("PolNum").Visible = True  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = True


                        uForm.Items.Item("PuSdFace").Visible = True  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = True
                        uForm.Items.Item("DrawFace").Visible = True  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = True
                        uForm.Items.Item("DrawView").Visible = True       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = True
                        uForm.Items.Item("Worklgth").Visible = True      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = True
                        uForm.Items.Item("ByBitNum").Visible = True    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = True

                        uForm.Items.Item("AcTimes").Visible = True      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = True

                        ' ItemArea is shown only for ZF01 and ZH01.
                        uForm.Items.Item("TItemArea").Visible = True
                        uForm.Items.Item("ItemArea").Visible = True

                    ElseIf TeamCode = "ZH01" Then '单元设备
                        ' ZH01 shows only ItemArea and the difficulty code.
                        uForm.Items.Item("McCode").Visible = False
                        uForm.Items.Item("TMcCode").Visible = False
                        uForm.Items.Item("McName").Visible = False
                        uForm.Items.Item("TMcName").Visible = False
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False
                        ' ZH01 hides the machine, PITTime, ToolNum and ROUTNum pairs, as ZF01
                        ' does.
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False

                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False

                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False

                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False

                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        ' ItemArea and DODCode are turned on last, after every other pair has been
                        ' hidden.
                        uForm.Items.Item("TItemArea").Visible = True
                        uForm.Items.Item("ItemArea").Visible = True

                        ' DODCode is filled through the choose-from-list handler in ItemEvent.
                        uForm.Items.Item("DODCode").Visible = True
                        uForm.Items.Item("TDODCode").Visible = True
                    ElseIf TeamCode = "ZP01" Then '包装
                        ' ZP01 shows only the three packing fields that its validation requires.
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False
                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False
                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False

                        ' ZP01 hides the machine pair, unlike ZL01, ZB01, ZD01 and ZE01.
                        uForm.Items.Item("McCode").Visible = False
                        uForm.Items.Item("TMcCode").Visible = False
                        uForm.Items.Item("McName").Visible = False
                        uForm.Items.Item("TMcName").Visible = False

                        uForm.Items.Item("RollView").Visible = False
                        uForm.Items.Item("TRollView").Visible = False

                        ' PackLay, SecShape and PackNorm appear only for ZP01.
                        uForm.Items.Item("PackLay").Visible = True   '包装层数
                        uForm.Items.Item("TPackLay").Visible = True
                        uForm.Items.Item("SecShape").Visible = True    '截面形状
                        uForm.Items.Item("TSecShape").Visible = True
                        uForm.Items.Item("PackNorm").Visible = True  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = True
                    ElseIf TeamCode = "ZJ01" Then '丝印
                        ' ZJ01 shows only ScrView, the one field its validation requires.
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False
                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False
                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False

                        ' ZJ01 hides the machine pair, as ZP01 does.
                        uForm.Items.Item("McCode").Visible = False
                        uForm.Items.Item("TMcCode").Visible = False
                        uForm.Items.Item("McName").Visible = False
                        uForm.Items.Item("TMcName").Visible = False

                        uForm.Items.Item("RollView").Visible = False
                        uForm.Items.Item("TRollView").Visible = False

                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False
                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False

                        ' ScrView is shown only for ZJ01.
                        uForm.Items.Item("TScrView").Visible = True
                        uForm.Items.Item("ScrView").Visible = True
                    ElseIf TeamCode = "ZK01" Then '总检
                        ' ZK01 hides every detail field, and its validation checks none.
                        uForm.Items.Item("McCode").Visible = False
                        uForm.Items.Item("TMcCode").Visible = False
                        uForm.Items.Item("McName").Visible = False
                        uForm.Items.Item("TMcName").Visible = False
                        uForm.Items.Item("PITTime").Visible = False
                        uForm.Items.Item("TPITTime").Visible = False
                        uForm.Items.Item("ToolNum").Visible = False
                        uForm.Items.Item("TToolNum").Visible = False

                        ' ZK01 hides every pair, as ZA01 does, so the editor shows no detail
                        ' fields for either team.
                        uForm.Items.Item("ROUTNum").Visible = False
                        uForm.Items.Item("TROUTNum").Visible = False

                        uForm.Items.Item("BendNum").Visible = False  '折弯工数
                        uForm.Items.Item("TBendNum").Visible = False
                        uForm.Items.Item("CutNum").Visible = False    '下料工数
                        uForm.Items.Item("TCutNum").Visible = False
                        uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                        uForm.Items.Item("TJoinNum").Visible = False
                        uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                        uForm.Items.Item("TJoinLgth").Visible = False
                        uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                        uForm.Items.Item("SowNum").Visible = False
                        uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                        uForm.Items.Item("TPolLgth").Visible = False
                        uForm.Items.Item("PolNum").Visible = False  '研磨工数
                        uForm.Items.Item("TPolNum").Visible = False

                        uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                        uForm.Items.Item("TPuSdFace").Visible = False
                        uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                        uForm.Items.Item("TDrawFace").Visible = False
                        uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                        uForm.Items.Item("TDrawView").Visible = False
                        uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                        uForm.Items.Item("TWorklgth").Visible = False
                        uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                        uForm.Items.Item("TByBitNum").Visible = False
                        uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                        uForm.Items.Item("TDODCode").Visible = False
                        uForm.Items.Item("RollView").Visible = False  '卷元次数
                        uForm.Items.Item("TRollView").Visible = False
                        uForm.Items.Item("PackLay").Visible = False   '包装层数
                        uForm.Items.Item("TPackLay").Visible = False
                        uForm.Items.Item("SecShape").Visible = False    '截面形状
                        uForm.Items.Item("TSecShape").Visible = False
                        uForm.Items.Item("PackNorm").Visible = False  '包装标准
                        uForm.Items.Item("TPackNorm").Visible = False
                        uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                        uForm.Items.Item("TAcTimes").Visible = False
                        uForm.Items.Item("UpMold").Visible = False  '上模
                        uForm.Items.Item("TUpMold").Visible = False
                        uForm.Items.Item("LowMold").Visible = False     '下模
                        uForm.Items.Item("TLowMold").Visible = False
                        uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                        uForm.Items.Item("TSpecoef").Visible = False
                        uForm.Items.Item("TScrView").Visible = False
                        uForm.Items.Item("ScrView").Visible = False

                        uForm.Items.Item("TBendSide").Visible = False
                        uForm.Items.Item("BendSide").Visible = False

                        uForm.Items.Item("TItemArea").Visible = False
                        uForm.Items.Item("ItemArea").Visible = False
                    End If
                Else
                    ' With ISOpen False, every detail field is hidden whatever the team. Rows that
                    ' fail the team or OPTeam test open this way.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    ' Here the same 29 pairs that the ZA01 branch hides are hidden, whatever team
                    ' code was passed.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '折弯工数
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False    '下料工数
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False      '焊接工数 
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '焊接长度
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '种钉工数 
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False     '研磨长度
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '研磨工数
                    uForm.Items.Item("TPolNum").Visible = False

                    uForm.Items.Item("PuSdFace").Visible = False  '拉长面数
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '拉丝面数 
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False       '拉丝次数
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False      '抛光长度
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False    '靠位点数
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '难度等级代码
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '卷元次数
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False   '包装层数
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False    '截面形状
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '包装标准
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False      '种钉次数
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '上模
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False     '下模
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False       '折弯特殊系数
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False

                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                End If
            Catch ex As Exception

            End Try
        End Sub

    End Class
End Namespace
