Imports PublicClass

Namespace MMS
''' <summary>
''' Detail screen for one routing step of a parent form. It shows the inputs for the step's team,
''' checks them, computes times through SJ_MMS_NormTime and writes the result into the parent's row.
''' It depends on Form_ModuleHas (parent to child) and Module_FormModuleHas (child to parent)
''' holding the link to the parent.
''' </summary>
Public Class MPS_PRCV2
    Inherits BaseForm

    ''' <summary>
    ''' A single handler serves every event of this screen, and each branch checks BeforeAction
    ''' itself.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' moForm is this detail screen, resolved from FormUID. moSubForm is set only in the click,
        ' key-down and close branches, and each time it is set to the form that
        ' Module_FormModuleHas names for this screen. In those branches it is therefore the parent
        ' whose @SJ_MMSPRCV1 rows are read and written.
        Dim moForm, moSubForm As SAPbouiCOM.Form
        ' moDBDataSource is looked up afresh on every click or arrow key instead of being kept in
        ' a field. Each event works on the parent's data source as it is at that moment, and it
        ' stays unset for events that do not need the parent.
        Dim moDBDataSource As SAPbouiCOM.DBDataSource
        ' SQL_str carries two unrelated statements. One is the EXEC for the time calculation in
        ' the ComPut after-action pass, the other is the machine-group SELECT for the space-bar
        ' picker. No single event builds both.
        Dim SQL_str As String
        ' oRowNum is the 1-based position of the row on display, read from the RowNum user data
        ' source. Every access to the parent's data source subtracts 1. RowUp and RowDown record a
        ' new position in RowNum, not in this local.
        Dim oRowNum As Integer


        ' The screen is resolved first because every branch below reads or writes its user data
        ' sources, including the focus and choose-from-list branches that never touch the parent.
        moForm = SboApplication.Forms.Item(FormUID)
        '-------------- Begin of 处理当前活动窗体控制 ---------------------------------

        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' Form_ModuleHas maps this form to a picker it opened. While that entry exists the
            ' event is cancelled and the picker is brought to the front, so the user has to finish
            ' with the picker first.
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            ' The redirect above does not look at the event type or BeforeAction. While the picker
            ' is registered it therefore cancels this screen's own close as well, and the
            ' FORM_CLOSE cleanup below cannot run until that entry has been removed.
            Exit Sub
        End If

        ' Real work is done only for click, key-down, form-close, focus and choose-from-list
        ' events. COMBO_SELECT is matched but empty, and any other event type leaves the Select
        ' with BubbleEvent as it came in.
        Select Case pVal.EventType

            ' Clicks are handled in both passes, but only ComPut uses the before-action pass. The
            ' Up and Down buttons act only after the click has happened, so they never cancel it.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' Module_FormModuleHas maps this form to the form that opened it. A form opened
                ' without that entry throws here on any click. Clicks work on @SJ_MMSPRCV1 of that
                ' form, and so do the arrow keys below.
                moSubForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                ' Rows in this data source are addressed by index. The index taken from RowNum
                ' must lie between 0 and Size minus 1. Starting from a RowNum between 1 and Size,
                ' RowUp and RowDown leave it within that range.
                moDBDataSource = moSubForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")
                ''@SJ_MMSPRCV1
                oRowNum = moForm.DataSources.UserDataSources.Item("RowNum").Value


                ' The click branch tests ItemUID against three button ids: ComPut, Up and Down. A
                ' click on any other item only does the parent lookups and the RowNum read above,
                ' then leaves the Select.
                If pVal.ItemUID = "ComPut" Then
                    ' The before-action pass only validates. Setting BubbleEvent to False cancels
                    ' the click, so the after-action pass that writes the row and calls
                    ' SJ_MMS_NormTime runs only for a click that passed every check.
                    If pVal.BeforeAction = True Then
                        ' This runs before the checks, so the dropdowns close even when the click
                        ' is then cancelled.
                        moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '令所有的下拉列表都不可见
                        ' Both codes are required before any other check. If either is empty, the
                        ' click is cancelled with the message at the end of this block.
                        If Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(moForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                            ''新增行判断时，  ZF01 增加 T依工序Tab 下字段按工序取值时验证
                            If ((Not ((Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZA01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZD01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZP01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZH01")) Or Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                ' This message shows when TeamCode is ZA01, ZD01, ZP01, ZH01 or
                                ' ZF01 and OPTeam is empty. The Not(... <> ...) test is true only
                                ' for the first four, and the Or adds ZF01. Other teams, for
                                ' example ZL01 or ZB01, pass this gate with OPTeam empty.
                                SboApplication.SetStatusBarMessage("字段 - 工艺参数不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' Cancelling here also skips all team-specific checks, because
                                ' they sit in the Else of this gate. The user sees only this one
                                ' message for the click, even if other fields are missing too.
                                BubbleEvent = False
                            Else
                                ' The team-specific checks run only while AssTime is 0. A non-zero
                                ' AssTime means the times were typed in, and every required-field
                                ' check below is skipped.
                                If moForm.DataSources.UserDataSources.Item("AssTime").Value = 0 Then
                                    ' ZA01 needs nothing beyond the OPTeam check above.
                                    If Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZA01" Then

                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZL01" Then
                                        ' For ZL01 a PITTime of 0 counts as missing, so a zero
                                        ' theoretical run time can only be kept through a manual
                                        ' AssTime.
                                        If (Trim(moForm.DataSources.UserDataSources.Item("McCode").Value) = "" OrElse moForm.DataSources.UserDataSources.Item("PITTime").Value = 0) Then
                                            ' The ZL01 test uses OrElse, so PITTime is not
                                            ' compared when McCode is already empty. The tests for
                                            ' the other teams use And and Or, which always
                                            ' evaluate every operand.
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码 理论运行时间不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else

                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZB01" Then
                                        ' ZB01 requires the fields SetItemStatus shows for it:
                                        ' McCode, PITTime and ToolNum.
                                        If (Trim(moForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or moForm.DataSources.UserDataSources.Item("PITTime").Value = 0) Or Trim(moForm.DataSources.UserDataSources.Item("ToolNum").Value) = "" Then
                                            ' Example: McCode M1, PITTime 2.5 and an empty ToolNum
                                            ' still cancel the click. All three must be filled,
                                            ' with PITTime not equal to 0, before a ZB01 click
                                            ' reaches the after-action pass.
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码、理论运行时间、刀具数 不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else

                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZD01" Then
                                        ' ZD01 requires McCode, OPTeam and ROUTNum. ROUTNum is
                                        ' shown only for this team.
                                        If (Trim(moForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "") Or Trim(moForm.DataSources.UserDataSources.Item("ROUTNum").Value) = "" Then
                                            ' By the time this branch runs, OPTeam is already
                                            ' filled, because the gate above refuses ZD01 with an
                                            ' empty OPTeam. In practice a missing McCode or
                                            ' ROUTNum brings up this message.
                                            SboApplication.SetStatusBarMessage("字段 - 机台代码、工艺参数、工艺数量 不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else

                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZE01" Then
                                        ' ZE01 requires all five bending inputs. UpMold and
                                        ' LowMold are shown for this team but are not required.
                                        If (Trim(moForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("BendNum").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("CutNum").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("Specoef").Value) = "") Or Trim(moForm.DataSources.UserDataSources.Item("BendSide").Value) = "" Then
                                            ' All five ZE01 fields are checked as text after Trim.
                                            ' A value made only of spaces counts as empty, while a
                                            ' typed 0 counts as filled.
                                            SboApplication.SetStatusBarMessage("缺少字段信息 -字段 机台代码、并模次数、刀数、折弯特殊系数、折弯边长  不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else

                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01" Then
                                        '20230727 研究讨论新增 - 必填:工序群=焊接时有值分以下四种情况:
                                        ' 
                                        ' 1、如果工序群:氩弧焊;必填:焊点数\焊线长度 填写;
                                        ' 2、如果工序群:保护焊(二氧化碳焊接)必填:焊点数\焊线长度 填写;
                                        ' 3、如果工序群:碰焊;必填:焊点数 填写;
                                        ' 4、如果工序群:手工卷圆;必填:卷圆次数 填写。
                                        ' 5、如果工序群:种钉，必填:种钉次数，种钉数量。
                                        '20230828 
                                        ' 1、如果工序群:焊后打磨;必填：打磨长度或打磨点数（这两个是两情况，两者至少有一个有数据即可，另外两者可以没有数据）
                                        If Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 工序群！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                            ' Each process group needs its own inputs. 毛刺节点打磨, 研磨,
                                            ' 风磨 and any OPTeam value not listed here need none
                                            ' and pass.
                                            If Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "氩弧焊" Then
                                                ' Either a weld point count or a weld length above 0
                                                ' is enough. The click is cancelled only when both
                                                ' are missing.
                                                If Trim(moForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And moForm.DataSources.UserDataSources.Item("JoinLgth").Value = 0 Then
                                                    ' Example: JoinNum empty and JoinLgth 0 cancel the
                                                    ' click. JoinNum empty with JoinLgth 12 passes, and
                                                    ' so does JoinNum 4 with JoinLgth 0.
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    ' Exit Select leaves the Select Case on the event
                                                    ' type, which is the last statement of the handler.
                                                    ' It has the same effect as falling through with
                                                    ' BubbleEvent unchanged.
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "保护焊" Then
                                                ' 保护焊 repeats the 氩弧焊 rule word for word, so the two
                                                ' welding groups accept exactly the same
                                                ' combinations of JoinNum and JoinLgth.
                                                If Trim(moForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And moForm.DataSources.UserDataSources.Item("JoinLgth").Value = 0 Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "碰焊" Then
                                                ' 碰焊 needs only the weld point count. JoinLgth is
                                                ' not looked at for this group, so a length of 0 is
                                                ' accepted.
                                                If Trim(moForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工卷圆" Then
                                                ' 手工卷圆 is the only process group that checks
                                                ' RollView. SetItemStatus shows that field for ZF01
                                                ' together with the other per-group inputs.
                                                If Trim(moForm.DataSources.UserDataSources.Item("RollView").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 卷圆次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "种钉" Then
                                                '种钉次数，种钉数量。
                                                If Trim(moForm.DataSources.UserDataSources.Item("AcTimes").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("SowNum").Value) = "" Then
                                                    ' 种钉 needs both the count of passes and the
                                                    ' quantity, unlike the welding groups, where one of
                                                    ' two suffices.
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 种钉次数/种钉数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    ' Both 种钉 fields are tested as trimmed text. A count
                                                    ' of 0 typed as text is accepted, and a blank field
                                                    ' is refused.
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "焊后打磨" Then
                                                ' Polishing after welding accepts either a length
                                                ' above 0 or a point count. Only both missing
                                                ' cancels the click.
                                                If moForm.DataSources.UserDataSources.Item("PolLgth").Value = 0 And Trim(moForm.DataSources.UserDataSources.Item("PolNum").Value) = "" Then
                                                    ' Example: PolLgth 0 with PolNum 6 passes, and
                                                    ' PolLgth 30 with PolNum empty passes. Only PolLgth
                                                    ' 0 together with an empty PolNum is refused.
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 打磨长度/打磨点数 不能同时为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "毛刺节点打磨" Then
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉边" Then
                                                ' 拉边 requires only the face count PuSdFace. After
                                                ' Trim, a field holding only spaces still counts as
                                                ' missing.
                                                If Trim(moForm.DataSources.UserDataSources.Item("PuSdFace").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉边面数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "研磨" Then
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工拉丝" Then
                                                ' 手工拉丝 reads DrawFace alone. DrawView may stay empty
                                                ' for this group even though SetItemStatus shows it
                                                ' for ZF01.
                                                If Trim(moForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉丝面数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉丝" Then
                                                ' 拉丝 needs both face count and pass count, while
                                                ' 手工拉丝 above needs only the face count.
                                                If Trim(moForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("DrawView").Value) = "" Then
                                                    ' A missing face count and a missing pass count
                                                    ' bring up the same combined message. The user has
                                                    ' to see for themselves which of the two is blank.
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 拉丝面数/拉丝次数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "风磨" Then
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "抛光" Then
                                                ' Polishing length is numeric, so 0 is treated as
                                                ' empty.
                                                If moForm.DataSources.UserDataSources.Item("Worklgth").Value = 0 Then
                                                    ' Worklgth is compared as a number. Both a blank
                                                    ' field and an explicit 0 end in this message,
                                                    ' provided the data source reports the blank as 0.
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 抛光长度！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            ElseIf Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "去靠位" Then
                                                ' ByBitNum is compared as trimmed text, so any
                                                ' non-blank entry satisfies 去靠位, including a typed
                                                ' 0.
                                                If Trim(moForm.DataSources.UserDataSources.Item("ByBitNum").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 靠位点数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                Else
                                                    Exit Select
                                                End If
                                            End If
                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZH01" Then
                                        ' ZH01 requires only DODCode, which is filled from the
                                        ' choose-from-list handled under et_CHOOSE_FROM_LIST.
                                        If Trim(moForm.DataSources.UserDataSources.Item("DODCode").Value) = "" Then
                                            ' DODCode is filled by typing or by the
                                            ' choose-from-list. RowUp and RowDown do not reload it
                                            ' from U_DODCode, so after a row change it still holds
                                            ' the value from the previous row until the user
                                            ' changes it.
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 难度等级代码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else

                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZP01" Then
                                        ' The ZP01 fields are checked one at a time, so each click
                                        ' reports only the first missing field among SecShape,
                                        ' PackLay and PackNorm.
                                        If Trim(moForm.DataSources.UserDataSources.Item("SecShape").Value) = "" Then
                                            ' Example: SecShape filled, PackLay empty and PackNorm
                                            ' empty report only PackLay. Once PackLay is filled,
                                            ' the next click reports PackNorm.
                                            SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 截面形状！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                            If Trim(moForm.DataSources.UserDataSources.Item("PackLay").Value) = "" Then
                                                SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装层数！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                            Else
                                                If Trim(moForm.DataSources.UserDataSources.Item("PackNorm").Value) = "" Then
                                                    SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装标准！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    ' This is the last ZP01 check. When all three
                                                    ' packing fields are filled, the click goes on to
                                                    ' the after-action pass with BubbleEvent unchanged.
                                                    BubbleEvent = False
                                                Else

                                                End If
                                            End If
                                        End If
                                    ElseIf Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZJ01" Then

                                    End If
                                Else
                                    '手工输入的检查
                                End If
                            End If
                        Else
                            '弹窗 检查工序行！
                            SboApplication.SetStatusBarMessage("字段 - 班组代码/工序代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            ' Cancelling here stops the after-action pass from writing an empty
                            ' TeamCode or ProCode into U_ToShift and U_ToOPCode of the parent row.
                            BubbleEvent = False
                        End If
                    ElseIf pVal.BeforeAction = False Then
                        ' These writes must stay before the EXEC string is built, because the
                        ' team, process, machine and difficulty codes passed to SJ_MMS_NormTime
                        ' are read back from this row, not from the form fields. RowNum is 1-based
                        ' and data source rows are 0-based, so RowNum 3 writes row index 2.
                        moDBDataSource.SetValue("U_ToShift", oRowNum - 1, moForm.DataSources.UserDataSources.Item("TeamCode").Value)
                        ' TeamCode and ProCode are stored as entered, without Trim. The EXEC trims
                        ' them again when it reads them back. DODCode and ItemArea, below, are
                        ' trimmed before they are stored.
                        moDBDataSource.SetValue("U_ToOPCode", oRowNum - 1, moForm.DataSources.UserDataSources.Item("ProCode").Value)
                        ' These are provisional values. Both are overwritten below with either the
                        ' computed or the manual times, so they remain only if the procedure call
                        ' throws.
                        moDBDataSource.SetValue("U_ToBaseTime", oRowNum - 1, CDbl(moForm.DataSources.UserDataSources.Item("NormTime").Value))
                        ' The machine code lands in U_ToWCRes whether or not McCode is visible for
                        ' this team. A hidden McCode still writes whatever the field holds.
                        moDBDataSource.SetValue("U_ToWCRes", oRowNum - 1, moForm.DataSources.UserDataSources.Item("McCode").Value)
                        ' For a moment U_ToPTime holds the theoretical run time. Further down it
                        ' is replaced by the computed PlanTime or the typed APlanTime, so the
                        ' column ends up holding a planned time.
                        moDBDataSource.SetValue("U_ToPTime", oRowNum - 1, CDbl(moForm.DataSources.UserDataSources.Item("PITTime").Value))
                        ' U_DODCode is read back as the difficulty code argument of the EXEC, so
                        ' the value the procedure sees is this trimmed one.
                        moDBDataSource.SetValue("U_DODCode", oRowNum - 1, Trim(moForm.DataSources.UserDataSources.Item("DODCode").Value))
                        '未链接单头的数据 暂时用@Sj_mmsprcv1代码 代替
                        moDBDataSource.SetValue("U_ItemArea", oRowNum - 1, Trim(moForm.DataSources.UserDataSources.Item("ItemArea").Value))


                        '拼接SQL1
                        SQL_str = "EXEC SJ_MMS_NormTime '" & SqlText(Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value)) & "','" &
                                                             IIf(Trim(moForm.DataSources.UserDataSources.Item("OPOrder").Value) = "", 0, SqlText(Trim(moForm.DataSources.UserDataSources.Item("OPOrder").Value))) & "','" &
                                                             SqlText(Trim(moDBDataSource.GetValue("U_ToOPCode", oRowNum - 1))) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("ProName").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("ProName").Value)) & "','" &
                                                             SqlText(Trim(moDBDataSource.GetValue("U_ToShift", oRowNum - 1))) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("TeamName").Value)) & "','" &
                                                             SqlText(Trim(moDBDataSource.GetValue("U_ToWCRes", oRowNum - 1))) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("McName").Value)) & "','" &
                                                             CDec(moForm.DataSources.UserDataSources.Item("PITTime").Value) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("ToolNum").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("ROUTNum").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("BendNum").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("BendSide").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("CutNum").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("JoinNum").Value)) & "','" &
                                                             CDec(moForm.DataSources.UserDataSources.Item("JoinLgth").Value) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("SowNum").Value)) & "','" &
                                                             CDec(moForm.DataSources.UserDataSources.Item("PolLgth").Value) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("PolNum").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("PuSdFace").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("DrawFace").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("DrawView").Value)) & "','" &
                                                             CDec(moForm.DataSources.UserDataSources.Item("Worklgth").Value) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("ByBitNum").Value)) & "','" &
                                                             SqlText(Trim(moDBDataSource.GetValue("U_DODCode", oRowNum - 1))) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("PackLay").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("SecShape").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("PackNorm").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("AcTimes").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("ScrView").Value)) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("RollView").Value)) & "','" &
                                                             CDec(moForm.DataSources.UserDataSources.Item("ItemArea").Value) & "','" &
                                                             SqlText(Trim(moForm.DataSources.UserDataSources.Item("Specoef").Value)) & "','" &
                                                             SqlText(Trim(moDBDataSource.GetValue("U_ItemCode", oRowNum - 1))) & "',''"


                        ' The EXEC above passes its arguments by position, so their order must
                        ' match the procedure's parameter list. ProName is sent twice, an empty
                        ' OPOrder goes as 0, every text value passes through SqlText, and the last
                        ' argument is always an empty string. The procedure must return at least
                        ' one row; an empty result makes arr_row(0) throw, and nothing in this
                        ' handler catches it.
                        Dim arr_row As System.Data.DataRow() = PublicFun.Get_DataRow(SQL_str, Connection, "")
                        ' The four results start at 0 and each is replaced from the single result
                        ' row. The base and planned times go to both the parent row and the
                        ' screen, the work and single-unit times to the screen only.
                        Dim NormTime As Double = 0
                        Dim PlanTime As Double = 0
                        Dim WKTime As Double = 0
                        Dim SGLUTime As Double = 0
                        ' Columns are read by position: standard time, planned time, work time,
                        ' single-unit time. If the procedure's output columns are reordered, each
                        ' time lands in the wrong field.
                        NormTime = CType(arr_row(0).Item(0), Double)
                        PlanTime = CType(arr_row(0).Item(1), Double)
                        WKTime = CType(arr_row(0).Item(2), Double)
                        SGLUTime = CType(arr_row(0).Item(3), Double)


                        '20230527 新增 当检查第0个SQL运算时，工字段非手工录入值时执行(手工录入的，后续更改了，所以不更新)
                        If moForm.DataSources.UserDataSources.Item("AssTime").Value = 0 Then
                            ' In automatic mode the parent row keeps only the base and planned
                            ' times. WorkTime and SGLUTime are set on the screen alone, so RowUp
                            ' and RowDown do not bring them back when the row is shown again.
                            moDBDataSource.SetValue("U_ToBaseTime", oRowNum - 1, NormTime)
                            moDBDataSource.SetValue("U_ToPTime", oRowNum - 1, PlanTime)
                            ' The screen's NormTime and PlanTime mirror what was just stored.
                            ' After the close reloads Mat1, the user sees the same figures in the
                            ' parent.
                            moForm.DataSources.UserDataSources.Item("NormTime").Value = NormTime
                            moForm.DataSources.UserDataSources.Item("PlanTime").Value = PlanTime
                            moForm.DataSources.UserDataSources.Item("WorkTime").Value = WKTime
                            moForm.DataSources.UserDataSources.Item("SGLUTime").Value = SGLUTime
                            ' With N, RowUp and RowDown clear AssTime and APlanTime when this row
                            ' is reloaded, so the next ComPut recalculates.
                            moDBDataSource.SetValue("U_IsAss", oRowNum - 1, "N")

                        Else
                            ' A non-zero AssTime marks the row as manual. The procedure result is
                            ' discarded, the typed AssTime and APlanTime become the stored base
                            ' and planned times, and work and single-unit times are zeroed.
                            moDBDataSource.SetValue("U_ToBaseTime", oRowNum - 1, CDbl(moForm.DataSources.UserDataSources.Item("AssTime").Value))
                            ' APlanTime is not checked in the before-action pass. A manual row
                            ' whose APlanTime was left at 0 stores a planned time of 0.
                            moDBDataSource.SetValue("U_ToPTime", oRowNum - 1, CDbl(moForm.DataSources.UserDataSources.Item("APlanTime").Value))
                            moForm.DataSources.UserDataSources.Item("NormTime").Value = CDbl(moForm.DataSources.UserDataSources.Item("AssTime").Value)
                            moForm.DataSources.UserDataSources.Item("PlanTime").Value = CDbl(moForm.DataSources.UserDataSources.Item("APlanTime").Value)
                            ' The work and single-unit times are zeroed only on the screen. The
                            ' parent row has no column for them among those written here.
                            moForm.DataSources.UserDataSources.Item("WorkTime").Value = 0
                            moForm.DataSources.UserDataSources.Item("SGLUTime").Value = 0
                            ' With Y, reloading this row in RowUp or RowDown copies the stored
                            ' base and planned times back into AssTime and APlanTime. The row
                            ' stays manual across navigation.
                            moDBDataSource.SetValue("U_IsAss", oRowNum - 1, "Y")
                        End If

                    End If
                ElseIf pVal.ItemUID = "Up" And pVal.BeforeAction = False Then
                    '----- Begin 调用行上浮
                    RowUp(FormUID, oRowNum, moDBDataSource, BubbleEvent)
                ElseIf pVal.ItemUID = "Down" And pVal.BeforeAction = False Then
                    '----- Begin 调用行下浮
                    RowDown(FormUID, oRowNum, moDBDataSource, BubbleEvent)
                End If
            ' Key presses are acted on only after the key has taken effect, and only three key
            ' codes do anything. Every other key passes through with BubbleEvent unchanged.
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

                ' RowNum is read for every key press, including the keys that are then ignored.
                ' The value is used only by the two arrow branches.
                oRowNum = moForm.DataSources.UserDataSources.Item("RowNum").Value
                ' CharPressed holds the key code: 38 is the up arrow, 40 the down arrow and 32 the
                ' space bar. Only the after-action event is handled.
                If pVal.CharPressed = "38" And pVal.BeforeAction = False Then '向上
                    ' The parent is looked up only for the arrow keys. The space-bar branch works
                    ' even on a screen that has no parent entry in Module_FormModuleHas.
                    moSubForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID)) '子窗口
                    ' The arrow keys move through @SJ_MMSPRCV1 of the parent form, like the Up and Down buttons.
                    moDBDataSource = moSubForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")
                    ' The up arrow shares RowUp with the Up button, so it wraps around the same
                    ' way: from row 1 it moves to the last row of the parent.
                    RowUp(FormUID, oRowNum, moDBDataSource, BubbleEvent)

                ElseIf pVal.CharPressed = "40" And pVal.BeforeAction = False Then '向下
                    moSubForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID)) '子窗口
                    moDBDataSource = moSubForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")
                    ' The down arrow shares RowDown with the Down button. From the last row it
                    ' wraps to row 1.
                    RowDown(FormUID, oRowNum, moDBDataSource, BubbleEvent)

                ElseIf pVal.CharPressed = "32" And pVal.BeforeAction = False Then '空格
                    '如果IsFocus there have started.
                    If Trim(moForm.DataSources.UserDataSources.Item("IsFocus").Value) = "Y" Then
                        'TeamCode 起作用
                        Dim uForm As SAPbouiCOM.Form
                        ' The picker opens only while McCode holds focus, tracked through IsFocus
                        ' by the focus handlers below.
                        Dim xml As System.IO.Stream
                        ' The layout is read from an embedded resource by its full name, so
                        ' renaming the XML file or the root namespace makes this stream Nothing.
                        xml = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("RENRILIO.机群选择清单.xml")
                        ' The new picker's UniqueID becomes the key in both dictionaries below, so
                        ' the picker has to be created before either registration.
                        uForm = PublicFun.FormCreate(SboApplication, xml, FormCount, sTitleKeyName)
                        ' Both directions are registered. Form_ModuleHas lets this form send the
                        ' user back to the picker, and Module_FormModuleHas lets the picker find
                        ' this form. Dictionary.Add throws if this form already has an entry.
                        Form_ModuleHas.Add(pVal.FormUID, uForm.UniqueID)
                        ' With both entries in place, the redirect at the top of this handler
                        ' catches every further event of this screen. A second space press brings
                        ' the picker forward instead of reaching these Add calls again.
                        Module_FormModuleHas.Add(uForm.UniqueID, pVal.FormUID)
                        ' The grid id Grid and the table id DataTable both come from the picker's
                        ' XML layout. Renaming either one there breaks the lookups in this branch.
                        Dim uGrid As SAPbouiCOM.Grid = uForm.Items.Item("Grid").Specific

                        ' This lists each machine group once for the current TeamCode, through the
                        ' work-order records whose U_UserField2 holds the team code. The Chinese
                        ' column aliases become the grid headers.
                        SQL_str = " SELECT Distinct Code 机群代码,Name 机群名称 From [@VALNOREX_MSET] " & Chr(10) &
                                           " WHERE U_PCode in (SELECT Code  " & Chr(10) &
                                           "                  FROM [@VALNOREX_WORDER]  " & Chr(10) &
                                           "                  WHERE U_UserField2 ='" & SqlText(Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) & "')"
                        Dim oDTable As SAPbouiCOM.DataTable = uForm.DataSources.DataTables.Item("DataTable")
                        ' The query fills DataTables.Item(0), and the grid is bound to the table
                        ' named DataTable. They must be the same table in the form XML, or the
                        ' grid shows an unfilled table.
                        uForm.DataSources.DataTables.Item(0).ExecuteQuery(SQL_str)
                        ' The grid is bound after the query has run. It takes its columns and
                        ' headers from the aliases of the SELECT above.
                        uGrid.DataTable = uForm.DataSources.DataTables.Item("DataTable")
                    End If
                End If

            ' Closing is handled once, in the before-action pass. The after-action close event
            ' reaches this case and does nothing.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' This runs before the close completes, while the parent can still be updated.
                If pVal.BeforeAction Then
                    ' Only a form registered with a parent updates that parent. A form opened on
                    ' its own closes without further work.
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        ' For a screen with a parent, moSubForm is that parent. Its Mat1 matrix is
                        ' the item whose display is refreshed from the data source that ComPut and
                        ' the row lookups wrote to.
                        moSubForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim sMatrix As SAPbouiCOM.Matrix
                        ' Specific is taken outside the Try below. If the parent has no item Mat1,
                        ' the exception leaves this branch before the mode switch and before the
                        ' mapping entries are removed.
                        sMatrix = moSubForm.Items.Item("Mat1").Specific
                        Try
                            ' Freezing keeps the parent from redrawing while the matrix reloads
                            ' all its rows in one step.
                            moSubForm.Freeze(True)
                            ' The row edits were written straight to the parent's data source, so
                            ' Mat1 is reloaded to show them. A failed reload is ignored so the
                            ' mode switch and the cleanup below still run.
                            sMatrix.LoadFromDataSource()
                        Catch ex As Exception
                        Finally
                            ' The unfreeze sits in Finally, so the parent does not stay frozen
                            ' when LoadFromDataSource throws and the empty Catch swallows the
                            ' error.
                            moSubForm.Freeze(False)
                        End Try

                        ' Switching an OK-mode parent to update mode makes it treat the edited
                        ' rows as unsaved changes.
                        If moSubForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            ' Only a parent in OK mode is switched. A parent in add or find mode
                            ' keeps its mode, and its rows are saved through that mode.
                            moSubForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                        ' Both mapping entries are removed, so the parent no longer redirects its
                        ' events here and can register a new screen later.
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                        ' This removal must come after the one above, because the key for
                        ' Form_ModuleHas is looked up through this entry. In the reverse order
                        ' that lookup would throw KeyNotFoundException.
                        Module_FormModuleHas.Remove(pVal.FormUID)
                    End If


                End If
            ' Any error while setting IsFocus is swallowed. Focus moves on, and IsFocus keeps
            ' whatever value it had.
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                Try
                    If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                        ' IsFocus is Y only while McCode has focus. The space-bar handler opens
                        ' the machine-group picker only in that state.
                        moForm.DataSources.UserDataSources.Item("IsFocus").Value = "Y"
                    End If
                Catch ex As Exception
                End Try
            ' Leaving McCode sets IsFocus back to N after the focus has moved. A space typed in
            ' any other field therefore does not open the picker.
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Try
                    If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                        moForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                    End If
                Catch ex As Exception
                End Try
            ' Only the DODCode choose-from-list is handled, and only after the user has made a
            ' choice. Other choose-from-lists on this screen pass with BubbleEvent unchanged.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.ItemUID = "DODCode" And pVal.BeforeAction = False Then
                    Try
                        ' This takes the Code column of the first chosen record. Any failure
                        ' leaves DODCode as it was.
                        moForm.DataSources.UserDataSources.Item("DODCode").Value = PublicFun.Get_CHOOSE_FROM_LIST_Value(moForm, pVal, "Code", 0)
                    Catch ex As Exception
                    End Try
                End If

            ' Combo selections reach this case and do nothing. The event continues with
            ' BubbleEvent as it came in.
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT


        End Select

    End Sub

    ''' <summary>
    ''' This screen has no menu handling, and BubbleEvent is left as passed in.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)


    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a T-SQL string literal: A'B becomes A''B. It
    ''' applies only to values placed between quotes.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        ' Every single quote is doubled and nothing else is changed. The callers still place the
        ' result between quotes themselves, as in WHERE Code = '...'.
        Return Replace(value, "'", "''")
    End Function

    '-----------------------------
    ' 行下浮 2022.07.22
    '-----------------------------
    Private Sub RowDown(ByVal FormUID As String, ByRef oRowNum As Integer, ByRef oFatherSubDBDataSource As SAPbouiCOM.DBDataSource, ByRef BubbleEvent As Boolean)
        Dim moForm As SAPbouiCOM.Form
        ' j is the 0-based index of the row to show next. At the end it is stored in RowNum as j +
        ' 1.
        Dim j As Integer
        ' arr_row receives the @SJ_MMSOPRE lookup. It is filled only when McCode or OPTeam is
        ' empty after the row has loaded.
        Dim arr_row As System.Data.DataRow()

        ' RowDown receives only the screen's id, so it resolves the screen itself. The parent rows
        ' arrive through oFatherSubDBDataSource.
        moForm = SboApplication.Forms.Item(FormUID)

        '判断行下浮的合法性
        If oRowNum = oFatherSubDBDataSource.Size - 1 Then '非法的
            ' With a single row the move always lands on that row, so no message is shown. The
            ' Else branch is empty.
            If oFatherSubDBDataSource.Size <> 1 Then
                ' Example: Size 5 and RowNum 4 move to index 4, the last row. This message tells
                ' the user where they have arrived.
                SboApplication.SetStatusBarMessage("最后一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Else
            End If
            ' Size minus 1 is the last 0-based index, which is also the value of RowNum in this
            ' case. The move is an ordinary step forward that happens to reach the end.
            j = oFatherSubDBDataSource.Size - 1
        ElseIf oRowNum = oFatherSubDBDataSource.Size Then '非法的
            ' Example: Size 5 and RowNum 5 wrap to index 0, which is row 1, and the first-row
            ' message is shown.
            If oFatherSubDBDataSource.Size <> 1 Then
                SboApplication.SetStatusBarMessage("第一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Else
            End If
            ' Index 0 is the wrap-around target from the last row, so repeated Down presses cycle
            ' through all the rows.
            j = 0
        Else
            ' Example: Size 5 and RowNum 2 give j 2, which is row 3. A 1-based RowNum already
            ' equals the next row's 0-based index.
            j = oRowNum
        End If
        Try
            ' Freeze holds redrawing while many fields change. The Finally unfreezes on every
            ' path, including the Exit Sub branches below.
            moForm.Freeze(True)
            ' TeamCode is taken from U_ToShift, the column ComPut writes. The @SJ_MMSOPRE lookup
            ' further down can replace it with the process master's U_Shift.
            moForm.DataSources.UserDataSources.Item("TeamCode").Value = oFatherSubDBDataSource.GetValue("U_ToShift", j)
            moForm.DataSources.UserDataSources.Item("ProCode").Value = oFatherSubDBDataSource.GetValue("U_ToOPCode", j)
            ' NormTime and PlanTime show what the row stores, whether those times came from the
            ' procedure or from manual entry.
            moForm.DataSources.UserDataSources.Item("NormTime").Value = oFatherSubDBDataSource.GetValue("U_ToBaseTime", j)
            moForm.DataSources.UserDataSources.Item("PlanTime").Value = oFatherSubDBDataSource.GetValue("U_ToPTime", j)
            ' A manual row (U_IsAss Y) gets its stored times back in AssTime and APlanTime, so
            ' ComPut keeps treating it as manual. Otherwise both are cleared so the next ComPut
            ' recalculates.
            If Trim(oFatherSubDBDataSource.GetValue("U_IsAss", j)) = "Y" Then
                ' For a manual row, AssTime and the NormTime shown above both come from
                ' U_ToBaseTime, so the two fields display the same number.
                moForm.DataSources.UserDataSources.Item("AssTime").Value = oFatherSubDBDataSource.GetValue("U_ToBaseTime", j)
                moForm.DataSources.UserDataSources.Item("APlanTime").Value = oFatherSubDBDataSource.GetValue("U_ToPTime", j)
            Else
                ' Resetting both to 0 is what makes ComPut run its required-field checks for this
                ' row and keep the procedure's result.
                moForm.DataSources.UserDataSources.Item("AssTime").Value = 0
                moForm.DataSources.UserDataSources.Item("APlanTime").Value = 0
            End If
            ' RowNum is kept 1-based; ComPut subtracts 1 to address the row.
            moForm.DataSources.UserDataSources.Item("RowNum").Value = j + 1
            ' McCode is reloaded from U_ToWCRes. McName, PITTime, ToolNum and the per-group inputs
            ' are not reloaded, so they keep what the screen last held until the user changes
            ' them.
            moForm.DataSources.UserDataSources.Item("McCode").Value = oFatherSubDBDataSource.GetValue("U_ToWCRes", j)
            ' IsFocus is cleared so that a space press right after moving does not open the
            ' machine-group picker until McCode gets focus again.
            moForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"

            '2023.02.08新增刷新插入值
            Try
                ' OPTeam is not loaded from the row. This test and the gate below see the value
                ' left by the previous row unless the lookup replaces it.
                If Trim(moForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                    Dim sql As String
                    ' The three column aliases are read back by name a few lines further on.
                    ' Renaming an alias here means those lookups no longer find their column.
                    sql = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & Chr(10) &
                    " From [@SJ_MMSOPRE] T0  " & Chr(10) &
                    " WHERE Code = '" & SqlText(Trim(moForm.DataSources.UserDataSources.Item("ProCode").Value)) &
                    "' "
                    ' The lookup refills TeamCode, TeamName and OPTeam from @SJ_MMSOPRE by ProCode
                    ' and writes them to U_Shift, U_TeamName and U_OPTeam, which are separate from
                    ' the U_ToShift read above. No match or a query error leaves all values as
                    ' they were.
                    arr_row = PublicFun.Get_DataRow(sql, Connection, "")
                    If arr_row.Length > 0 Then
                        ' isnull in the query turns NULL columns into empty strings, so these
                        ' assignments do not receive DBNull.
                        moForm.DataSources.UserDataSources.Item("TeamCode").Value = arr_row(0).Item("班组代码")
                        moForm.DataSources.UserDataSources.Item("TeamName").Value = arr_row(0).Item("班组名称")
                        moForm.DataSources.UserDataSources.Item("OPTeam").Value = arr_row(0).Item("工艺参数")
                        ' The lookup result is also written into the parent row. Simply moving to
                        ' a row can change its U_Shift, U_TeamName and U_OPTeam without any ComPut
                        ' click.
                        oFatherSubDBDataSource.SetValue("U_Shift", j, arr_row(0).Item("班组代码"))
                        oFatherSubDBDataSource.SetValue("U_TeamName", j, arr_row(0).Item("班组名称"))
                        oFatherSubDBDataSource.SetValue("U_OPTeam", j, arr_row(0).Item("工艺参数"))
                    End If
                End If
            Catch ex As Exception
            End Try

            '2023.02.08新增刷新插入值 End

            '补充未处理的:ZC01 ZL01 ZB01 ZD01 ZE01 ZF01 ZH01 ZP01 ZJ01 非初始代码范围的 处理
            If Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(moForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                ''新增行判断时，  ZF01 增加 T依工序Tab 下字段按工序取值时验证
                If ((Not ((Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZA01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZD01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZP01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZH01")) Or Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                    ' This is the same gate as ComPut: ZA01, ZD01, ZP01, ZH01 and ZF01 need
                    ' OPTeam. Failing it hides every input, sets IsOpen to N and cancels the
                    ' event. The Finally still unfreezes the form after Exit Sub.
                    moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '令所有的下拉列表都不可见
                    SetItemStatus(moForm, Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                    ' IsOpen records whether the inputs are open for the current row. It is N on
                    ' both failing paths and Y on the passing path.
                    moForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                    SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ' BubbleEvent is passed ByRef, so this value reaches the click or key-down
                    ' handler that called RowDown and becomes that event's result.
                    BubbleEvent = False
                    Exit Sub
                End If
                ' The WL_XL click closes any open dropdowns before the layout changes, as in
                ' ComPut's before-action pass.
                moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' This shows the inputs for the team. Team codes that SetItemStatus does not list,
                ' such as ZC01, leave the current visibility unchanged.
                SetItemStatus(moForm, Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value), True)
                ' Y is set only after SetItemStatus has opened the team's inputs. A layout error
                ' swallowed inside SetItemStatus still ends with Y.
                moForm.DataSources.UserDataSources.Item("IsOpen").Value = "Y"
            Else
                moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '令所有的下拉列表都不可见
                ' With ISOpen False, SetItemStatus does not look at TeamCode. The argument is
                ' passed only because the signature requires it.
                SetItemStatus(moForm, Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                moForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                ' This path is taken when the loaded row, after the lookup, still has no team code
                ' or no process code. Every input is hidden until the user moves to another row.
                SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                BubbleEvent = False
                Exit Sub
            End If

        Catch ex As Exception
        Finally
            moForm.Freeze(False)
        End Try

    End Sub

    '-----------------------------
    ' 行上浮 2022.07.22
    '-----------------------------
    Private Sub RowUp(ByVal FormUID As String, ByRef oRowNum As Integer, ByRef oFatherSubDBDataSource As SAPbouiCOM.DBDataSource, ByRef BubbleEvent As Boolean)
        Dim moForm As SAPbouiCOM.Form
        ' j is the 0-based index of the previous row. It is stored in RowNum as j + 1, as in
        ' RowDown.
        Dim j As Integer
        ' arr_row holds the @SJ_MMSOPRE lookup result, filled only under the same condition as in
        ' RowDown.
        Dim arr_row As System.Data.DataRow()

        ' Like RowDown, this method resolves the screen from its id and takes the parent rows from
        ' the data source passed in.
        moForm = SboApplication.Forms.Item(FormUID)

        '判断判行上浮的合法性
        ''oFatherSubDBDataSource.Size 当前数据源里面的数量【不止工序】; oRowNum 当前行
        If oRowNum = 1 Then '非法的
            ' Example: Size 5 and RowNum 1 wrap to index 4, the last row, and the message names
            ' it. With Size 1 the move stays on the only row without a message.
            If oFatherSubDBDataSource.Size <> 1 Then
                SboApplication.SetStatusBarMessage("最后一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Else
            End If
            ' Wrapping from row 1 to the last row means repeated Up presses cycle through all the
            ' rows.
            j = oFatherSubDBDataSource.Size - 1
        ElseIf oRowNum = 2 Then '非法的
            ' Example: Size 5 and RowNum 2 move to index 0, which is row 1, and the first-row
            ' message is shown.
            If oFatherSubDBDataSource.Size <> 1 Then
                SboApplication.SetStatusBarMessage("第一行记录!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Else
            End If
            ' Index 0 is row 1. RowNum 2 minus 2 gives 0, the same formula as the general case
            ' below.
            j = oRowNum - 2
        Else
            ' Example: RowNum 4 gives j 2, which is row 3. RowNum is 1-based, so the previous
            ' row's 0-based index is two less.
            j = oRowNum - 2
        End If
        Try
            moForm.Freeze(True)
            ' Loading and checks match RowDown; keep the two in step when either changes.
            moForm.DataSources.UserDataSources.Item("TeamCode").Value = oFatherSubDBDataSource.GetValue("U_ToShift", j)
            moForm.DataSources.UserDataSources.Item("ProCode").Value = oFatherSubDBDataSource.GetValue("U_ToOPCode", j)
            moForm.DataSources.UserDataSources.Item("NormTime").Value = oFatherSubDBDataSource.GetValue("U_ToBaseTime", j)
            moForm.DataSources.UserDataSources.Item("PlanTime").Value = oFatherSubDBDataSource.GetValue("U_ToPTime", j)
            ' U_IsAss is trimmed before the comparison, so a padded Y still marks a manual row.
            ' Any other value, including empty, counts as automatic.
            If Trim(oFatherSubDBDataSource.GetValue("U_IsAss", j)) = "Y" Then
                moForm.DataSources.UserDataSources.Item("AssTime").Value = oFatherSubDBDataSource.GetValue("U_ToBaseTime", j)
                moForm.DataSources.UserDataSources.Item("APlanTime").Value = oFatherSubDBDataSource.GetValue("U_ToPTime", j)
            Else
                moForm.DataSources.UserDataSources.Item("AssTime").Value = 0
                moForm.DataSources.UserDataSources.Item("APlanTime").Value = 0
            End If
            ' Example: j 2 stores RowNum 3, and the next ComPut writes to index 2 of the parent.
            moForm.DataSources.UserDataSources.Item("RowNum").Value = j + 1
            moForm.DataSources.UserDataSources.Item("McCode").Value = oFatherSubDBDataSource.GetValue("U_ToWCRes", j)
            ' Clearing IsFocus after a move means a space press reopens the picker only once
            ' McCode gets focus again.
            moForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"

            '2023.02.08新增刷新插入值
            Try
                ' The lookup runs when McCode or OPTeam is empty. OPTeam here may still be the
                ' previous row's value, because no row column is loaded into it.
                If Trim(moForm.DataSources.UserDataSources.Item("McCode").Value) = "" Or Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                    Dim sql As String
                    sql = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & Chr(10) &
                    " From [@SJ_MMSOPRE] T0  " & Chr(10) &
                    " WHERE Code = '" & SqlText(Trim(moForm.DataSources.UserDataSources.Item("ProCode").Value)) &
                    "' "
                    ' Errors from this query are swallowed by the surrounding Try. The row is then
                    ' judged only with the values already on the screen.
                    arr_row = PublicFun.Get_DataRow(sql, Connection, "")
                    If arr_row.Length > 0 Then
                        moForm.DataSources.UserDataSources.Item("TeamCode").Value = arr_row(0).Item("班组代码")
                        moForm.DataSources.UserDataSources.Item("TeamName").Value = arr_row(0).Item("班组名称")
                        moForm.DataSources.UserDataSources.Item("OPTeam").Value = arr_row(0).Item("工艺参数")
                        ' As in RowDown, merely moving to a row can change the parent's U_Shift,
                        ' U_TeamName and U_OPTeam.
                        oFatherSubDBDataSource.SetValue("U_Shift", j, arr_row(0).Item("班组代码"))
                        oFatherSubDBDataSource.SetValue("U_TeamName", j, arr_row(0).Item("班组名称"))
                        oFatherSubDBDataSource.SetValue("U_OPTeam", j, arr_row(0).Item("工艺参数"))
                    End If
                End If
            Catch ex As Exception
            End Try

            '2023.02.08新增刷新插入值 End

            '补充未处理的:ZC01 ZL01 ZB01 ZD01 ZE01 ZF01 ZH01 ZP01 ZJ01 非初始代码范围的 处理
            If Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(moForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                ''新增行判断时，  ZF01 增加 T依工序Tab 下字段按工序取值时验证
                If ((Not ((Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZA01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZD01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZP01" And (Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value)) <> "ZH01")) Or Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Trim(moForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                    ' This is the same OPTeam gate as in ComPut and RowDown. Failing it hides
                    ' every input and cancels the event, and the Finally still runs.
                    moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '令所有的下拉列表都不可见
                    ' The row fails the OPTeam gate, so every input is hidden, whatever TeamCode
                    ' holds.
                    SetItemStatus(moForm, Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                    moForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                    SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ' This value goes back ByRef to the Up button or up-arrow handler that called
                    ' RowUp.
                    BubbleEvent = False
                    Exit Sub
                End If
                moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' The previous row's layout is replaced only when the team is one that
                ' SetItemStatus lists. For other codes the inputs stay as they were.
                SetItemStatus(moForm, Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value), True)
                moForm.DataSources.UserDataSources.Item("IsOpen").Value = "Y"
            Else
                moForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '令所有的下拉列表都不可见
                ' Hiding every input on this path keeps the user from entering times for a row
                ' that has no team code or no process code.
                SetItemStatus(moForm, Trim(moForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                moForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                BubbleEvent = False
                Exit Sub
            End If

        Catch ex As Exception
        Finally
            moForm.Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' RowUp and RowDown call this after loading a row. ISOpen is True when the row passes its
    ''' checks and False otherwise. TeamCode is compared exactly and case-sensitively, so both
    ''' callers pass it trimmed.
    ''' </summary>
    Sub SetItemStatus(ByVal uForm As SAPbouiCOM.Form, ByVal TeamCode As String, ByVal ISOpen As Boolean)
        ' Each input and its label, the same name with a T prefix, are switched together. With
        ' ISOpen True only the listed team codes change anything; with False every input is
        ' hidden. An item missing from the form stops the remaining switches without a message,
        ' because the exception is swallowed.
        Try
            ' Each team branch sets the visibility of every input pair, so the layout shown
            ' depends only on TeamCode and not on the team of the previous row.
            If ISOpen Then '显示/隐藏
                ' ZA01 hides every input. Its only requirement, OPTeam, is checked in ComPut and
                ' is not one of these items.
                If TeamCode = "ZA01" Then
                    ' ZA01 needs only OPTeam, which none of these items covers, so no input is
                    ' shown for it.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    ' The weld, sowing, polishing, drawing, positioning and pass-count inputs make
                    ' up the per-group block that only ZF01 shows.
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    ' UpMold and LowMold are shown only for ZE01. Every other branch hides them.
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZL01" Then
                    ' ZL01 shows the machine code, machine name and theoretical run time, which
                    ' are the inputs its ComPut check needs, and hides all the rest.
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    ' ToolNum is hidden for ZL01 and shown only for ZB01. ZB01 is the only team
                    ' whose ComPut check requires it.
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZB01" Then
                    ' ZB01 hides the unused inputs first and shows its machine inputs at the end.
                    ' Each item is set once, so the order does not change the final layout.
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    ' McCode is visible for ZB01. The space-bar picker can open here, and it lists
                    ' machine groups for the current TeamCode.
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    uForm.Items.Item("ToolNum").Visible = True
                    uForm.Items.Item("TToolNum").Visible = True
                ElseIf TeamCode = "ZD01" Then '冲压折弯 整行可见
                    ' ZD01 shows the machine fields and ROUTNum. OPTeam, which ComPut also
                    ' requires, is not switched here.
                    uForm.Items.Item("PITTime").Visible = False
                    ' PITTime is hidden for ZD01, but the EXEC still sends it to SJ_MMS_NormTime,
                    ' with whatever value the field holds.
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    ' McCode is visible for ZD01, so the space-bar machine-group picker is
                    ' reachable for this team.
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    ' ROUTNum is shown only for ZD01, the only team whose ComPut check requires
                    ' it.
                    uForm.Items.Item("ROUTNum").Visible = True
                    uForm.Items.Item("TROUTNum").Visible = True

                ElseIf TeamCode = "ZE01" Then '折弯整行可见
                    ' ZE01 is the only team that shows UpMold, LowMold, Specoef and BendSide.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    ' McCode, BendNum, CutNum, Specoef and BendSide shown here are exactly the
                    ' ZE01 inputs that ComPut requires.
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("BendNum").Visible = True
                    uForm.Items.Item("TBendNum").Visible = True
                    uForm.Items.Item("CutNum").Visible = True
                    uForm.Items.Item("TCutNum").Visible = True

                    uForm.Items.Item("UpMold").Visible = True
                    uForm.Items.Item("TUpMold").Visible = True
                    uForm.Items.Item("LowMold").Visible = True
                    uForm.Items.Item("TLowMold").Visible = True
                    uForm.Items.Item("Specoef").Visible = True
                    uForm.Items.Item("TSpecoef").Visible = True
                    uForm.Items.Item("TBendSide").Visible = True
                    uForm.Items.Item("BendSide").Visible = True

                ElseIf TeamCode = "ZF01" Then '焊接 显示 JoinNum TJoinNum JoinLgth TJoinLgth TSowNum SowNum PolLgth TPolLgth PolNum TPolNum PuSdFace TPuSdFace DrawFace TDrawFace DrawView TDrawView Worklgth TWorklgth
                    ' ByBitNum TByBitNum 
                    uForm.Items.Item("McCode").Visible = False
                    ' ZF01 hides the machine, bending, difficulty and packing inputs. None of them
                    ' is among the fields its ComPut checks read.
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    ' DODCode is hidden for ZF01, yet U_DODCode is still written by ComPut with
                    ' whatever DODCode holds.
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False

                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False

                    ' ZF01 shows every per-group input at once. Which of them is required depends
                    ' on OPTeam and is checked in ComPut.
                    uForm.Items.Item("RollView").Visible = True
                    uForm.Items.Item("TRollView").Visible = True

                    ' The welding, sowing and polishing inputs open together. Which of them must
                    ' be filled depends on OPTeam in ComPut, not on this layout.
                    uForm.Items.Item("JoinNum").Visible = True
                    uForm.Items.Item("TJoinNum").Visible = True
                    uForm.Items.Item("JoinLgth").Visible = True
                    uForm.Items.Item("TJoinLgth").Visible = True
                    uForm.Items.Item("TSowNum").Visible = True
                    uForm.Items.Item("SowNum").Visible = True
                    uForm.Items.Item("PolLgth").Visible = True
                    uForm.Items.Item("TPolLgth").Visible = True
                    uForm.Items.Item("PolNum").Visible = True
                    uForm.Items.Item("TPolNum").Visible = True
                    uForm.Items.Item("PuSdFace").Visible = True
                    uForm.Items.Item("TPuSdFace").Visible = True
                    uForm.Items.Item("DrawFace").Visible = True
                    uForm.Items.Item("TDrawFace").Visible = True
                    uForm.Items.Item("DrawView").Visible = True
                    uForm.Items.Item("TDrawView").Visible = True
                    uForm.Items.Item("Worklgth").Visible = True
                    uForm.Items.Item("TWorklgth").Visible = True
                    uForm.Items.Item("ByBitNum").Visible = True
                    uForm.Items.Item("TByBitNum").Visible = True
                    '20230613 新增 工序群=种钉时，可输入种钉次数，种钉数量。
                    uForm.Items.Item("AcTimes").Visible = True
                    ' AcTimes is shown only for ZF01. ComPut requires it only when OPTeam is 种钉.
                    uForm.Items.Item("TAcTimes").Visible = True
                    '20230613 新增END
                    uForm.Items.Item("TItemArea").Visible = True
                    ' ItemArea is also stored in U_ItemArea by ComPut and passed to
                    ' SJ_MMS_NormTime for every team, whether visible or not.
                    uForm.Items.Item("ItemArea").Visible = True
                ElseIf TeamCode = "ZH01" Then '后处理 显示 DODCode、TDODCode
                    ' ZH01 hides the machine inputs and every per-group input. The user fills only
                    ' DODCode, normally through its choose-from-list.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False

                    ' ZH01 shows DODCode, the only field ComPut requires for it, plus ItemArea.
                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True
                    ' DODCode is visible only for ZH01, so the choose-from-list handled in
                    ' ItemEvent can be used only while a ZH01 row is shown.
                    uForm.Items.Item("DODCode").Visible = True
                    uForm.Items.Item("TDODCode").Visible = True

                ElseIf TeamCode = "ZP01" Then '包装
                    ' ZP01 sets McCode, McName and RollView after the per-group block. Each is
                    ' still set once, so the final layout is the same as if they were set first.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    ' McCode is hidden for ZP01, so the space-bar picker, which needs McCode
                    ' focus, is not reachable for this team.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False

                    ' ZP01 shows only the three packing fields ComPut requires.
                    uForm.Items.Item("PackLay").Visible = True
                    uForm.Items.Item("TPackLay").Visible = True
                    uForm.Items.Item("SecShape").Visible = True
                    uForm.Items.Item("TSecShape").Visible = True
                    uForm.Items.Item("PackNorm").Visible = True
                    uForm.Items.Item("TPackNorm").Visible = True
                ElseIf TeamCode = "ZJ01" Then '继续沿用原有代码结构，额外增加“T依工序” 2022.05.24
                    ' ZJ01 hides every input except ScrView. ComPut has an empty ZJ01 branch, so
                    ' ScrView goes to SJ_MMS_NormTime without any check.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False

                    ' The machine inputs are hidden for ZJ01, as for ZF01, ZH01 and ZP01.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    ' ZJ01 shows only ScrView. ComPut has no required fields for this team.
                    uForm.Items.Item("TScrView").Visible = True
                    uForm.Items.Item("ScrView").Visible = True
                ElseIf TeamCode = "ZK01" Then '质检 整行不可见
                    ' ZK01 hides every input, like ZA01.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    ' DODCode is hidden for ZK01 as for every team except ZH01.
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                End If
            Else '任何工序都不可见
                ' ISOpen False hides every input regardless of TeamCode. RowUp and RowDown use
                ' this when a row fails its checks.
                uForm.Items.Item("McCode").Visible = False
                ' The labels are switched along with their inputs, so no orphaned caption stays on
                ' the screen for a hidden field.
                uForm.Items.Item("TMcCode").Visible = False
                uForm.Items.Item("McName").Visible = False
                uForm.Items.Item("TMcName").Visible = False
                uForm.Items.Item("PITTime").Visible = False
                uForm.Items.Item("TPITTime").Visible = False
                uForm.Items.Item("ToolNum").Visible = False
                uForm.Items.Item("TToolNum").Visible = False
                uForm.Items.Item("ROUTNum").Visible = False
                uForm.Items.Item("TROUTNum").Visible = False
                uForm.Items.Item("BendNum").Visible = False
                uForm.Items.Item("TBendNum").Visible = False
                uForm.Items.Item("CutNum").Visible = False
                uForm.Items.Item("TCutNum").Visible = False

                ' The same per-group block is hidden here as in the ZA01 and ZK01 branches. This
                ' branch and those two leave no input visible.
                uForm.Items.Item("JoinNum").Visible = False
                uForm.Items.Item("TJoinNum").Visible = False
                uForm.Items.Item("JoinLgth").Visible = False
                uForm.Items.Item("TJoinLgth").Visible = False
                uForm.Items.Item("TSowNum").Visible = False
                uForm.Items.Item("SowNum").Visible = False
                uForm.Items.Item("PolLgth").Visible = False
                uForm.Items.Item("TPolLgth").Visible = False
                uForm.Items.Item("PolNum").Visible = False
                uForm.Items.Item("TPolNum").Visible = False
                uForm.Items.Item("PuSdFace").Visible = False
                uForm.Items.Item("TPuSdFace").Visible = False
                uForm.Items.Item("DrawFace").Visible = False
                uForm.Items.Item("TDrawFace").Visible = False
                uForm.Items.Item("DrawView").Visible = False
                uForm.Items.Item("TDrawView").Visible = False
                uForm.Items.Item("Worklgth").Visible = False
                uForm.Items.Item("TWorklgth").Visible = False
                uForm.Items.Item("ByBitNum").Visible = False
                uForm.Items.Item("TByBitNum").Visible = False
                uForm.Items.Item("DODCode").Visible = False
                uForm.Items.Item("TDODCode").Visible = False
                uForm.Items.Item("RollView").Visible = False
                uForm.Items.Item("TRollView").Visible = False
                uForm.Items.Item("PackLay").Visible = False
                uForm.Items.Item("TPackLay").Visible = False
                uForm.Items.Item("SecShape").Visible = False
                uForm.Items.Item("TSecShape").Visible = False
                uForm.Items.Item("PackNorm").Visible = False
                uForm.Items.Item("TPackNorm").Visible = False
                uForm.Items.Item("AcTimes").Visible = False
                uForm.Items.Item("TAcTimes").Visible = False

                ' UpMold, LowMold, Specoef and BendSide are hidden here like everything else. Only
                ' the ZE01 branch turns them back on.
                uForm.Items.Item("UpMold").Visible = False
                uForm.Items.Item("TUpMold").Visible = False
                uForm.Items.Item("LowMold").Visible = False
                uForm.Items.Item("TLowMold").Visible = False
                uForm.Items.Item("Specoef").Visible = False
                uForm.Items.Item("TSpecoef").Visible = False
                uForm.Items.Item("TScrView").Visible = False
                uForm.Items.Item("ScrView").Visible = False
                uForm.Items.Item("TBendSide").Visible = False
                uForm.Items.Item("BendSide").Visible = False
                uForm.Items.Item("TItemArea").Visible = False
                ' ItemArea is the last item switched. An exception on any earlier item leaves it,
                ' and every item after the failing one, in its previous state.
                uForm.Items.Item("ItemArea").Visible = False
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
