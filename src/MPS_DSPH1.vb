Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MMS
Imports PublicClass

Namespace MMS
Public Class MPS_DSPH1
    Inherits BaseForm
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' T-SQL literal. For example,
    ''' O'Brien becomes O''Brien. Only text arguments go through it; numeric arguments are passed
    ''' through CDec instead.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As String) As String
        ' Callers trim the text before passing it in, so the quoted value has no leading or
        ' trailing spaces.
        Return Replace(Value, "'", "''")
    End Function
    ''' <summary>
    ''' Dispatches on pVal.EventType. The whole body sits inside a Try whose Catch does nothing, so
    ''' any exception ends the handler quietly with BubbleEvent left as it was. BubbleEvent is set
    ''' to False only where a validation check fails, which cancels the before-action ComPut click.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim TeamCode, OPCode, OPName, OPDesc, Shift, TeamName As String
        Dim Sql, WCRes, WCResName As String
        Dim oForm As SAPbouiCOM.Form = Nothing
        Dim oRS As SAPbobsCOM.Recordset = Nothing
        Dim X, Y, Z As Integer
        Try
            ' oForm is this form. Every UserDataSources read and write in the handler goes through
            ' it, while the persisted values live on the parent's data source.
            oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
            ' If this form has a child form of its own open, the event is cancelled and focus goes
            ' to that child. The Select below still runs for this event.
            If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
                BubbleEvent = False
                ' Form_ModuleHas maps this form's UID to the UID of the form that should take
                ' focus in its place.
                GlobalObject.SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            End If
            ' Event types with no matching Case fall through and do nothing.
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    Dim j, T As Integer
                    Dim SourceForm, Form As SAPbouiCOM.Form
                    Dim MaxCode, LineNumStr As String
                    Dim MatrixObj As SAPbouiCOM.Matrix
                    Dim MatrixSourceObj As SAPbouiCOM.Matrix
                    Dim SourceOFPT As SAPbouiCOM.DBDataSource
                    Dim OFPT As SAPbouiCOM.DBDataSource
                    Dim NormTime() As DataRow
                    Dim NormTime1, PTime As Double
                    Dim SourceFormUID, OITM, ITM1, T1, T2, T3, BOMCount As String
                    Dim OITMT, ITEMT As DataTable
                    Dim OITMD, ITM1D As DataRow
                    Dim Qty As Double
                    Dim TreeType As String
                    ' Form is the parent form found through Module_FormModuleHas. All reads and
                    ' writes on OFPT use row 0 of the parent's data source.
                    Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                    ' This lookup runs for every click on the form, before the ItemUID test. The
                    ' procedure reads U_OPOrder, U_OPCode, U_ItemCode and related fields from this
                    ' row, and the computed times are written back to it.
                    OFPT = Form.DataSources.DBDataSources.Item("@SJ_MMSDSPH")
                    ' Only the ComPut item triggers validation and computation. A click on any
                    ' other item does nothing after the parent is resolved.
                    If pVal.ItemUID = "ComPut" Then
                        ' In the before-action pass, setting BubbleEvent to False stops the click,
                        ' so the after-action computation below never runs for input that failed
                        ' validation.
                        If pVal.BeforeAction = True Then
                            ''检查 依工序班组
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            ' TeamCode and ProCode must both be non-blank after trimming.
                            ' Otherwise the message at the end is shown and the click is cancelled.
                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" Then
                                ' For these five teams, a blank OPTeam blocks the click before any
                                ' other check, including the AssTime override below.
                                If (Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZA01" Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZD01" Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZP01" Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZH01" _
                                Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01") And Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                    ' ZA01 needs no check beyond this one. Its branch in the chain
                                    ' below is empty because OPTeam, its only required field, has
                                    ' already passed here.
                                    GlobalObject.SboApplication.SetStatusBarMessage("字段 - 工艺参数不能为空!", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    ' Exit Sub returns at once. Branches further down that only
                                    ' set BubbleEvent have the same effect, because nothing in the
                                    ' before-action path runs after the If chain.
                                    Exit Sub
                                Else

                                    ' A nonzero AssTime skips every team check, because the manual
                                    ' time replaces the calculated one. Text that will not convert
                                    ' to Double raises an exception. The outer Catch then ends the
                                    ' handler with BubbleEvent left as it was.
                                    If CType(oForm.DataSources.UserDataSources.Item("AssTime").Value, Double) <> 0 Then

                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZA01" Then
                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZL01" Then


                                        ' ZL01 is not in the team list above, so OPTeam is not required
                                        ' here. PITTime must be numeric and nonzero.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" _
                                        Or CType(oForm.DataSources.UserDataSources.Item("PITTime").Value, Double) = 0 Then

                                            ' The click is cancelled when McCode is blank or
                                            ' PITTime is 0. For example, McCode filled and PITTime
                                            ' "0" is blocked, while PITTime "1.5" passes.
                                            GlobalObject.SboApplication.SetStatusBarMessage("字段 - 机台代码 理论运行时间不能为空!", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If
                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZB01" Then

                                        ' For ZB01, PITTime only has to be non-blank, so "0"
                                        ' passes, unlike the nonzero test for ZL01.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PITTime").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ToolNum").Value) = "" Then
                                            ' Unlike ZL01, ZB01 also requires ToolNum.
                                            GlobalObject.SboApplication.SetStatusBarMessage("字段 - 机台代码、理论运行时间、刀具数 不能为空!", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If
                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZD01" Then

                                        ' ZD01 requires McCode, OPTeam and ROUTNum. The test
                                        ' compares text only, so ROUTNum "0" counts as filled.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ROUTNum").Value) = "" Then

                                            ' Cancels the click. No Exit Sub is needed because the
                                            ' chain ends after this branch.
                                            GlobalObject.SboApplication.SetStatusBarMessage("字段 - 机台代码、工艺参数、工艺数量 不能为空!", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If

                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZE01" Then

                                        ' For ZE01, all five fields must be non-blank.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("McCode").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("BendNum").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("CutNum").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("Specoef").Value) = "" _
                                        Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("BendSide").Value) = "" Then

                                            ' Cancels the click when any one of McCode, BendNum,
                                            ' CutNum, Specoef or BendSide is blank.
                                            GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息 -字段 机台代码、并模次数、刀数、折弯特殊系数、折弯边长  不能为空!", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If

                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZF01" Then


                                        ' ZF01 checks further fields according to OPTeam, compared
                                        ' exactly after trimming. An OPTeam value that matches no
                                        ' branch passes with no further check, and so does a value
                                        ' whose branch is empty.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 工序群！", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "氩弧焊" Then

                                            ' Either JoinNum or JoinLgth is enough. The click is
                                            ' blocked only when JoinNum is blank and JoinLgth is
                                            ' zero.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And CType(oForm.DataSources.UserDataSources.Item("JoinLgth").Value, Double) = 0 Then
                                                ' Every ZF01 failure below ends the handler with
                                                ' Exit Sub right after cancelling, so only one
                                                ' message is shown.
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "保护焊" Then
                                            ' Same rule as the branch above. VB's And evaluates
                                            ' both sides, so JoinLgth is converted even when
                                            ' JoinNum is filled. A blank or non-numeric JoinLgth
                                            ' therefore raises, and the handler ends through the
                                            ' outer Catch.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" And CType(oForm.DataSources.UserDataSources.Item("JoinLgth").Value, Double) = 0 Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数\焊线长度 不能同时为空！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "碰焊" Then
                                            ' This OPTeam needs only JoinNum. JoinLgth is neither
                                            ' read nor converted here.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 焊点数！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工卷圆" Then
                                            ' Only RollView is required for this OPTeam.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("RollView").Value) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 卷圆次数！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "种钉" Then

                                            ' AcTimes and SowNum are both required.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("AcTimes").Value) = "" Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("SowNum").Value) = "" Then
                                                ' The click is blocked if either field is blank. For
                                                ' example, AcTimes "2" with SowNum blank is still
                                                ' cancelled.
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 种钉次数/种钉数量！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "焊后打磨" Then


                                            ' Either PolLgth or PolNum is enough. The click is
                                            ' blocked only when both are missing.
                                            If CType(oForm.DataSources.UserDataSources.Item("PolLgth").Value, Double) = 0 And Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PolNum").Value) = "" Then
                                                ' For example, PolLgth 0 with PolNum blank is
                                                ' cancelled, while PolLgth 12.5 passes whatever
                                                ' PolNum holds. PolLgth is converted on every pass,
                                                ' so a blank value raises before PolNum is tested.
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 打磨长度/打磨点数 不能同时为空！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "毛刺节点打磨" Then

                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉边" Then

                                            ' Only PuSdFace is required for this OPTeam.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PuSdFace").Value) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉边面数！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "研磨" Then
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "手工拉丝" Then
                                            ' This OPTeam needs only DrawFace. The next branch
                                            ' needs DrawView as well.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 拉丝面数！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "拉丝" Then
                                            ' The click is blocked if either DrawFace or DrawView
                                            ' is blank.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value) = "" Or Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DrawView").Value) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，检查字段 - 拉丝面数/拉丝次数！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "风磨" Then

                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "抛光" Then
                                            ' Worklgth must be nonzero. A blank or non-numeric
                                            ' value fails the Double conversion.
                                            If CType(oForm.DataSources.UserDataSources.Item("Worklgth").Value, Double) = 0 Then
                                                ' Cancels the click when the length converts to
                                                ' exactly 0.
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 抛光长度！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value) = "去靠位" Then
                                            ' Only ByBitNum is required for this OPTeam.
                                            If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ByBitNum").Value) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 靠位点数！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        End If
                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZH01" Then
                                        ' DODCode is normally filled by the choose-from-list
                                        ' handler at the end of this method. ZH01 also passed the
                                        ' OPTeam check at the top.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DODCode").Value) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 难度等级代码！", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If
                                    ElseIf Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("TeamCode").Value) = "ZP01" Then
                                        ' The fields are checked in order, and only the first
                                        ' missing one is reported.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("SecShape").Value) = "" Then
                                            ' Example: SecShape filled and PackLay blank shows
                                            ' only the PackLay message, and PackNorm is never
                                            ' tested.
                                            GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 截面形状！", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PackLay").Value) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装层数！", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' Last ZP01 check. No Exit Sub follows because nothing
                                        ' after it runs in the before-action pass.
                                        If Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PackNorm").Value) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("缺少字段信息，字段 - 包装标准！", BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                        Else
                                        End If
                                    Else
                                    End If

                                    ''检查
                                End If
                            Else
                                ' Shown when TeamCode or ProCode is blank after trimming, before
                                ' any team-specific rule is looked at.
                                GlobalObject.SboApplication.SetStatusBarMessage("字段 - 班组代码/工序代码不能为空!", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                            End If
                        ElseIf pVal.BeforeAction = False Then
                            ' Runs after the click has passed the checks. A manual AssTime replaces the
                            ' procedure, so the procedure runs only when AssTime is 0.
                            Dim WorkTime, SGLUTime As Double
                            ' The same AssTime test controls the write-back below. When the
                            ' procedure is skipped, NormTime1, PTime, WorkTime and SGLUTime keep
                            ' their default 0, and the write-back takes its other branch.
                            If CType(oForm.DataSources.UserDataSources.Item("AssTime").Value, Double) = 0 Then
                                ' The arguments are positional, so their order must match the parameter
                                ' list of SJ_MMS_NormTime. Text values are trimmed and quote-doubled.
                                ' PITTime, JoinLgth, PolLgth, Worklgth and ItemArea go through CDec, so a
                                ' blank or non-numeric value raises before the query runs.
                                Sql = "EXEC SJ_MMS_NormTime '" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("OPTeam").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_OPOrder", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_OPCode", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_OPName", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_OPDesc", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_Shift", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_TeamName", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_WCRes", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_WCResName", 0))) & "','" & CDec(oForm.DataSources.UserDataSources.Item("PITTime").Value) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ToolNum").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ROUTNum").Value)) & "','" _
                                           & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("BendNum").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("BendSide").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("CutNum").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("JoinNum").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("JoinLgth").Value) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("SowNum").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("PolLgth").Value) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PolNum").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PuSdFace").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DrawFace").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DrawView").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("Worklgth").Value) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ByBitNum").Value)) _
                                            & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("DODCode").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PackLay").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("SecShape").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("PackNorm").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("AcTimes").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("ScrView").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("RollView").Value)) & "','" & CDec(oForm.DataSources.UserDataSources.Item("ItemArea").Value) & "','" & SqlText(Microsoft.VisualBasic.Trim(oForm.DataSources.UserDataSources.Item("Specoef").Value)) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_ItemCode", 0))) & "','" & SqlText(Microsoft.VisualBasic.Trim(OFPT.GetValue("U_ItemName", 0))) & "'"
                                ' Only the first returned row is used. Columns 0 to 3 are read as
                                ' standard, planned, working and single-unit time. An empty result
                                ' makes NormTime(0) raise, and the outer Catch leaves every field
                                ' unchanged.
                                NormTime = PublicClass.PublicFun.Get_DataRow(Sql, GlobalObject.Connection, "")
                                ' The columns come back as Object and are converted to Double on
                                ' assignment. A DBNull in any of the four columns raises, and then
                                ' nothing is written.
                                NormTime1 = NormTime(0).Item(0)
                                ' Column 1 is the planned time. It goes to U_PTime and PlanTime
                                ' below.
                                PTime = NormTime(0).Item(1)

                                ' Column 2 is only shown on this form. It is not written to the
                                ' parent.
                                WorkTime = NormTime(0).Item(2)
                                ' Column 3 is also display-only, the same as WorkTime.
                                SGLUTime = NormTime(0).Item(3)
                            End If

                            ' With no manual time, the procedure results go to both the parent
                            ' data source (U_BaseTime, U_PTime) and this form's display fields.
                            If CType(oForm.DataSources.UserDataSources.Item("AssTime").Value, Double) = 0 Then
                                ' AssTime is unchanged since the test above, so this branch runs
                                ' exactly when the procedure ran and all four values are set. Row
                                ' 0 is the only parent row ever written.
                                OFPT.SetValue("U_BaseTime", 0, NormTime1)
                                OFPT.SetValue("U_PTime", 0, PTime)

                                ' The display copies match what was stored on the parent, so the
                                ' user sees the values that will be saved.
                                oForm.DataSources.UserDataSources.Item("NormTime").Value = NormTime1
                                oForm.DataSources.UserDataSources.Item("PlanTime").Value = PTime

                                ' WorkTime and SGLUTime go only to this form's display fields.
                                oForm.DataSources.UserDataSources.Item("WorkTime").Value = WorkTime
                                oForm.DataSources.UserDataSources.Item("SGLUTime").Value = SGLUTime
                            Else
                                ' A manual time overrides the procedure. AssTime becomes the base
                                ' time and APlanTime becomes the planned time. WorkTime and
                                ' SGLUTime are shown as 0 because they have no manual counterpart.
                                OFPT.SetValue("U_BaseTime", 0, CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value))
                                ' APlanTime is converted only here. If it is blank or non-numeric,
                                ' U_BaseTime has already been written when this raises, so U_PTime
                                ' and the display fields keep their old values.
                                OFPT.SetValue("U_PTime", 0, CDbl(oForm.DataSources.UserDataSources.Item("APlanTime").Value))

                                ' Shows the same values that were just stored on the parent.
                                oForm.DataSources.UserDataSources.Item("NormTime").Value = CDbl(oForm.DataSources.UserDataSources.Item("AssTime").Value)
                                oForm.DataSources.UserDataSources.Item("PlanTime").Value = CDbl(oForm.DataSources.UserDataSources.Item("APlanTime").Value)

                                ' WorkTime and SGLUTime are reset, so values left from an earlier
                                ' computed run do not stay on screen next to a manual time.
                                oForm.DataSources.UserDataSources.Item("WorkTime").Value = 0
                                oForm.DataSources.UserDataSources.Item("SGLUTime").Value = 0
                            End If
                        End If
                    Else
                    End If
                ' Closing the form hands control back to the parent and removes both entries that
                ' link the two forms.
                Case BoEventTypes.et_FORM_CLOSE
                    Dim form As SAPbouiCOM.Form

                    ' Runs only before the close, while the mapping to the parent still exists.
                    If pVal.BeforeAction = True Then
                        ' Only a form still registered as a child has a parent to update.
                        ' Otherwise the close goes ahead with no other action.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            ' form is the parent whose @SJ_MMSDSPH row this form edited.
                            form = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Puts the parent in update mode so it treats the values written into
                            ' @SJ_MMSDSPH as unsaved changes.
                            If form.Mode = BoFormMode.fm_OK_MODE Then
                                ' Only fm_OK_MODE is switched. A parent already in add or update
                                ' mode keeps its mode.
                                form.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                            ' This lookup goes through Module_FormModuleHas, so it must run before
                            ' that entry is removed on the next line.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            ' After both removals, a later event for this FormUID no longer
                            ' redirects focus or finds a parent.
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                ' Any error in this Case is handled by its own Try, so it cannot reach the outer
                ' Catch.
                Case BoEventTypes.et_GOT_FOCUS
                    Try
                        ' IsFocus records whether McCode currently has focus. It is set only after
                        ' the event, and errors are ignored so focus changes never fail the form.
                        If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                            ' Written only after the event, so a cancelled focus change leaves the
                            ' flag as it was.
                            oForm.DataSources.UserDataSources.Item("IsFocus").Value = "Y"
                        End If
                    Catch ex As Exception

                    End Try
                ' Counterpart of GOT_FOCUS. Between the two events, IsFocus is "Y" while McCode
                ' has focus and "N" once it loses it.
                Case BoEventTypes.et_LOST_FOCUS
                    Try
                        If pVal.ItemUID = "McCode" And pVal.BeforeAction = False Then
                            ' Reset after the event, in the same way as the GOT_FOCUS case.
                            oForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                        End If
                    Catch ex As Exception

                    End Try
                ' Only the DODCode item is handled. Selections from other lists are ignored here.
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    ' DODCode takes the Code column of the first row picked in the
                    ' choose-from-list. A failed read leaves the previous value in place.
                    If pVal.ItemUID = "DODCode" And pVal.BeforeAction = False Then
                        Try
                            ' The value goes into the DODCode user data source, which the ZH01
                            ' check above reads.
                            oForm.DataSources.UserDataSources.Item("DODCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception

                        End Try
                    End If
                ' Combo selections are handled as a Case but do nothing.
                Case BoEventTypes.et_COMBO_SELECT


            End Select

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This form handles no menu events.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
