' Shows or hides a form's detail fields depending on a team code, so each team sees only the
' fields for its own process. All the work happens in one method. When the open flag is False it
' hides every field. When the flag is True it compares the team code with a fixed set of codes and
' runs the matching branch, which sets every field to hidden or shown. Fields come in pairs: an
' item ID and the same ID with a T prefix, and each branch sets both together. Nothing is kept
' between calls; the form items themselves hold the result.
Imports Microsoft.VisualBasic
Imports SAPbouiCOM
Namespace MMS
Partial Public Class MPS_WOPA
    Inherits BaseForm

#Region "ItemSetting"

    ''' <summary>
    ''' Sets Visible on the same fixed set of item pairs on uForm, from the McCode group through
    ''' ItemArea/TItemArea. Every branch that matches writes every pair, so the final layout depends
    ''' only on TeamCode and ISOpen, not on what an earlier call left behind. A TeamCode that
    ''' matches no branch changes nothing and the form keeps the previous layout. That includes
    ''' Nothing, because VB compares a Nothing string as empty. A new field must therefore be added
    ''' to every branch and to the Else block, or it keeps whatever visibility it had before.
    ''' </summary>
    Public Sub SetItemStatus(ByVal uForm As Form, ByVal TeamCode As String, ByVal ISOpen As Boolean)

        ' The empty Catch swallows any exception from inside, such as a failed item lookup, and
        ' the method just returns. The assignments run top to bottom, so all lines before the
        ' failing one take effect and none after it do. For example, if TSowNum could not be found
        ' during a ZF01 call, RollView, JoinNum and JoinLgth would already be shown, while SowNum,
        ' PolLgth and the later pairs would keep their earlier state with no sign of the failure.
        ' The ID strings must match the form exactly.
        Try
            ' The open flag decides between the team-specific layouts and the Else block, which
            ' hides every pair and never reads TeamCode. With ISOpen False, even a known code such
            ' as "ZF01" gets the all-hidden layout.
            If ISOpen Then
                ' The codes are tested in order, but each one is distinct, so at most one branch
                ' can match. The order only changes how many string comparisons run before a
                ' match. ZA01 ends with no visible pair at all, the same end state as ZK01 and as
                ' a call with ISOpen False.
                If TeamCode = "ZA01" Then
                    ' The McCode group is two pairs, McCode/TMcCode and McName/TMcName. Every
                    ' branch sets all four items to the same value, so the group is always either
                    ' fully shown or fully hidden. The same holds for each other pair: every
                    ' branch sets both halves together and never leaves one shown without the
                    ' other.
                    uForm.Items.Item("McCode").Visible = False '작업장
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False '준비시간
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    ' In every branch TSowNum comes before SowNum, and TScrView, TBendSide and
                    ' TItemArea also come before their partners. The other pairs list the plain ID
                    ' first. Within a pair the order has no effect on the result unless a lookup
                    ' fails between the two lines.
                    uForm.Items.Item("TSowNum").Visible = False '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                ElseIf TeamCode = "ZL01" Then

                    '이형, 시트기 = 작업장, 준비시간
                    uForm.Items.Item("McCode").Visible = True        '작업장
                    ' ZL01 shows only the two McCode-group pairs and PITTime, and hides everything
                    ' else. Compared with ZB01, the only difference in the end state is the
                    ' ToolNum pair: ZB01 shows it and ZL01 hides it. So switching between these
                    ' two codes toggles just that one pair.
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True       '준비시간
                    uForm.Items.Item("TPITTime").Visible = True
                    ' From here on, ZL01 lists its hidden pairs in the same order as the ZA01
                    ' branch, so the two blocks can be compared line by line when a field is added
                    ' or moved. Later branches use a different order, so compare them by ID, not
                    ' by position.
                    uForm.Items.Item("ToolNum").Visible = False '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                ElseIf TeamCode = "ZB01" Then
                    '사출 = 준비시간, 작업장, 툴

                    '사출팀 비표시
                    uForm.Items.Item("ROUTNum").Visible = False  '라우팅
                    ' ZB01 hides its unused pairs first and shows its own pairs at the end. Each
                    ' pair appears only once in the branch, so this split only matters when an
                    ' exception stops the branch partway. In that case the pairs meant to be shown
                    ' are never reached and keep whatever visibility they had before the call.
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                    '사출팀 보이기
                    uForm.Items.Item("McCode").Visible = True        '작업장
                    ' Example: calling with "ZB01" after "ZF01" swaps the visible set. ZF01 left
                    ' RollView, JoinNum, JoinLgth and its other pairs shown and the McCode group
                    ' hidden. The hide list above turns all of those off, and the lines here turn
                    ' on the McCode group, PITTime and ToolNum. Nothing from the earlier layout
                    ' remains.
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True       '준비시간
                    uForm.Items.Item("TPITTime").Visible = True
                    ' ZB01 is the only code that makes the ToolNum pair visible. PITTime is
                    ' visible only here and under ZL01, so these two pairs mark the ZB01 and ZL01
                    ' layouts apart from every other team.
                    uForm.Items.Item("ToolNum").Visible = True   '툴
                    uForm.Items.Item("TToolNum").Visible = True

                ElseIf TeamCode = "ZD01" Then
                    '밴딩 = 작업장, 라우팅 

                    '밴딩팀 비표시
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    ' ZD01 ends with exactly three pairs visible: McCode, McName and ROUTNum. The
                    ' hide list here starts with PITTime, ToolNum and AcTimes instead of following
                    ' the ZA01 order. Check which pairs a branch covers by ID rather than by line
                    ' position.
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                    '밴딩팀 보이기
                    uForm.Items.Item("McCode").Visible = True        '작업장
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    ' No other branch shows the ROUTNum pair, so ZD01 is the only way to get it on
                    ' screen. The McCode group shown just above is also shown by ZL01, ZB01 and
                    ' ZE01, so moving between any of those four codes keeps the McCode group
                    ' visible the whole time.
                    uForm.Items.Item("ROUTNum").Visible = True   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = True

                ElseIf TeamCode = "ZE01" Then
                    '조건팀

                    '조건팀 비표시
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    ' ZE01 shows eight pairs, more than any branch except ZF01: the two
                    ' McCode-group pairs plus BendNum, CutNum, UpMold, LowMold, Specoef and
                    ' BendSide. Its hide list leaves out those eight, and nothing else, so the two
                    ' lists together cover the full set.
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                    '조건팀 보이기
                    uForm.Items.Item("McCode").Visible = True        '작업장
                    ' BendNum, CutNum, UpMold, LowMold, Specoef and BendSide are shown only by
                    ' this branch; every other code hides them. A call with ZD01 after ZE01
                    ' therefore hides BendNum again, even though both codes keep the McCode group
                    ' visible.
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("BendNum").Visible = True  '밴딩
                    uForm.Items.Item("TBendNum").Visible = True
                    uForm.Items.Item("CutNum").Visible = True  '컷팅
                    uForm.Items.Item("TCutNum").Visible = True
                    uForm.Items.Item("UpMold").Visible = True  '상형
                    uForm.Items.Item("TUpMold").Visible = True
                    uForm.Items.Item("LowMold").Visible = True  '하형
                    uForm.Items.Item("TLowMold").Visible = True
                    uForm.Items.Item("Specoef").Visible = True  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = True
                    uForm.Items.Item("TBendSide").Visible = True  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = True

                ElseIf TeamCode = "ZF01" Then
                    '압출팀 탭

                    '압출팀 비표시
                    uForm.Items.Item("McCode").Visible = False        '작업장
                    ' ZF01 hides every pair that ZB01, ZD01 or ZE01 shows, including the McCode
                    ' group. It then shows thirteen pairs of its own, the largest visible set of
                    ' any branch. Because of this, moving from any of those three codes to ZF01
                    ' leaves none of their fields on the form.
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False

                    '압출팀 보이기
                    '로딩형, 조인, 폴리 = 권취방향, 조인개수, 조인길이, 파종기, 폴리길이, 폴딩기,
                    '압착면, 인발면, 인발방향, 작업길이, 결절기, 금형세팅시간
                    uForm.Items.Item("RollView").Visible = True  '권취방향
                    ' RollView, JoinNum, JoinLgth, SowNum, PolLgth, PolNum, PuSdFace, DrawFace,
                    ' DrawView, Worklgth, ByBitNum and AcTimes are visible only under ZF01.
                    ' ItemArea, set last in this branch, is the one pair ZF01 shares with another
                    ' code, ZH01. Adding a field to this group means setting it False in every
                    ' other branch as well.
                    uForm.Items.Item("TRollView").Visible = True
                    uForm.Items.Item("JoinNum").Visible = True '조인
                    uForm.Items.Item("TJoinNum").Visible = True
                    uForm.Items.Item("JoinLgth").Visible = True '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = True
                    uForm.Items.Item("TSowNum").Visible = True  '파종기
                    uForm.Items.Item("SowNum").Visible = True
                    uForm.Items.Item("PolLgth").Visible = True  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = True
                    uForm.Items.Item("PolNum").Visible = True  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = True
                    uForm.Items.Item("PuSdFace").Visible = True  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = True
                    uForm.Items.Item("DrawFace").Visible = True  '인발면
                    uForm.Items.Item("TDrawFace").Visible = True
                    uForm.Items.Item("DrawView").Visible = True  '인발방향
                    uForm.Items.Item("TDrawView").Visible = True
                    uForm.Items.Item("Worklgth").Visible = True  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = True
                    uForm.Items.Item("ByBitNum").Visible = True   '열결기
                    uForm.Items.Item("TByBitNum").Visible = True
                    uForm.Items.Item("AcTimes").Visible = True '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = True
                    uForm.Items.Item("TItemArea").Visible = True '아이템영역
                    uForm.Items.Item("ItemArea").Visible = True

                ElseIf TeamCode = "ZH01" Then
                    '인쇄팀 

                    '인쇄팀 비표시
                    uForm.Items.Item("McCode").Visible = False        '작업장
                    ' ZH01 hides all pairs except two, ItemArea and DODCode. No other branch shows
                    ' DODCode, so any layout that needs it has to come through this code. Of the
                    ' two shown pairs, ItemArea is also shown by ZF01.
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False

                    '인쇄팀 보이기 = 아이템영역, 금형번호
                    uForm.Items.Item("TItemArea").Visible = True '아이템영역
                    ' These two show lines come last in the branch, so they run only if every
                    ' lookup above succeeds. If an earlier lookup fails, neither ItemArea nor
                    ' DODCode changes from what the previous call left.
                    uForm.Items.Item("ItemArea").Visible = True
                    uForm.Items.Item("DODCode").Visible = True  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = True

                ElseIf TeamCode = "ZP01" Then
                    '포장팀 

                    '포장팀 비표시
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    ' ZP01 spreads its hidden pairs across both blocks. The McCode group and
                    ' RollView are set False under the show heading instead of the hide heading.
                    ' The end result is the same: three pairs visible, PackLay, SecShape and
                    ' PackNorm, and no other branch shows any of them.
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                    '포장팀 보이기 = 포장적단스타일
                    uForm.Items.Item("McCode").Visible = False        '작업장
                    ' These False assignments are needed even though they sit under the show
                    ' heading. Without them, a ZP01 call made after ZB01, ZD01 or ZE01 would leave
                    ' the McCode group visible, and one made after ZF01 would leave RollView
                    ' visible, because nothing else in this branch touches those pairs.
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = True  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = True
                    uForm.Items.Item("SecShape").Visible = True  '단면모양
                    uForm.Items.Item("TSecShape").Visible = True
                    uForm.Items.Item("PackNorm").Visible = True  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = True
                ElseIf TeamCode = "ZJ01" Then
                    '후공정팀 

                    '후공정팀 비표시
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    ' ZJ01 shows a single pair, ScrView, and hides all the others. No other branch
                    ' shows ScrView. As in ZP01, eight of the hidden pairs are set in the second
                    ' block, after the heading that names what is shown, so read the whole branch
                    ' before assuming a pair is left out.
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False

                    '후공정 보이기 = 압축
                    uForm.Items.Item("McCode").Visible = False        '작업장
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False   '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False
                    ' The ScrView pair is set by the last two lines of the branch, so it is
                    ' reached only if every lookup above succeeds. If one fails first, ScrView
                    ' keeps the visibility from the previous call, for example hidden after a ZF01
                    ' call.
                    uForm.Items.Item("TScrView").Visible = True  '압축
                    uForm.Items.Item("ScrView").Visible = True

                ElseIf TeamCode = "ZK01" Then

                    ' ZK01 has no heading and hides every pair, giving the same layout as ZA01 and
                    ' as ISOpen False. It still needs its own branch. Without it, ZK01 would match
                    ' nothing, and the fields from the previous team's layout would stay on
                    ' screen.
                    uForm.Items.Item("McCode").Visible = False  '작업장
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False  '준비시간
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False   '툴
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False  '밴딩
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False  '컷팅
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False '조인
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False '조인길이
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False  '파종기
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False  '폴딩기
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False  '압착면
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False  '인발면
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False  '인발방향
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False  '작업길이
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False   '열결기
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False  '취출로봇
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False  '권취방향
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False  '단면모양
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False  '포장기준
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False  '상형
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False  '하형
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False  '사출계수
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False  '압축
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False '아이템영역
                    uForm.Items.Item("ItemArea").Visible = False

                End If
            Else
                ' This block runs whenever ISOpen is False, whatever TeamCode holds, including
                ' Nothing. Example: a call with ISOpen True and "ZE01" shows eight pairs; a
                ' following call with ISOpen False and the same "ZE01" hides all of them, and a
                ' third call with ISOpen True and "ZE01" brings the same eight back.
                uForm.Items.Item("McCode").Visible = False  '작업장
                uForm.Items.Item("TMcCode").Visible = False
                uForm.Items.Item("McName").Visible = False
                uForm.Items.Item("TMcName").Visible = False
                uForm.Items.Item("PITTime").Visible = False  '준비시간
                uForm.Items.Item("TPITTime").Visible = False
                uForm.Items.Item("ToolNum").Visible = False   '툴
                uForm.Items.Item("TToolNum").Visible = False
                uForm.Items.Item("ROUTNum").Visible = False   '라우팅
                uForm.Items.Item("TROUTNum").Visible = False
                uForm.Items.Item("BendNum").Visible = False  '밴딩
                uForm.Items.Item("TBendNum").Visible = False
                uForm.Items.Item("CutNum").Visible = False  '컷팅
                uForm.Items.Item("TCutNum").Visible = False
                uForm.Items.Item("JoinNum").Visible = False '조인
                uForm.Items.Item("TJoinNum").Visible = False
                uForm.Items.Item("JoinLgth").Visible = False '조인길이
                uForm.Items.Item("TJoinLgth").Visible = False
                uForm.Items.Item("TSowNum").Visible = False  '파종기
                uForm.Items.Item("SowNum").Visible = False
                uForm.Items.Item("PolLgth").Visible = False  '폴리길이
                uForm.Items.Item("TPolLgth").Visible = False
                uForm.Items.Item("PolNum").Visible = False  '폴딩기
                uForm.Items.Item("TPolNum").Visible = False
                uForm.Items.Item("PuSdFace").Visible = False  '압착면
                uForm.Items.Item("TPuSdFace").Visible = False
                uForm.Items.Item("DrawFace").Visible = False  '인발면
                uForm.Items.Item("TDrawFace").Visible = False
                uForm.Items.Item("DrawView").Visible = False  '인발방향
                uForm.Items.Item("TDrawView").Visible = False
                uForm.Items.Item("Worklgth").Visible = False  '작업길이
                uForm.Items.Item("TWorklgth").Visible = False
                uForm.Items.Item("ByBitNum").Visible = False   '열결기
                uForm.Items.Item("TByBitNum").Visible = False
                uForm.Items.Item("DODCode").Visible = False  '취출로봇
                uForm.Items.Item("TDODCode").Visible = False
                uForm.Items.Item("RollView").Visible = False  '권취방향
                uForm.Items.Item("TRollView").Visible = False
                uForm.Items.Item("PackLay").Visible = False  '포장적단스타일
                uForm.Items.Item("TPackLay").Visible = False
                uForm.Items.Item("SecShape").Visible = False  '단면모양
                uForm.Items.Item("TSecShape").Visible = False
                uForm.Items.Item("PackNorm").Visible = False  '포장기준
                uForm.Items.Item("TPackNorm").Visible = False
                uForm.Items.Item("AcTimes").Visible = False '금형세팅시간
                uForm.Items.Item("TAcTimes").Visible = False
                uForm.Items.Item("UpMold").Visible = False  '상형
                uForm.Items.Item("TUpMold").Visible = False
                uForm.Items.Item("LowMold").Visible = False  '하형
                uForm.Items.Item("TLowMold").Visible = False
                uForm.Items.Item("Specoef").Visible = False  '사출계수
                uForm.Items.Item("TSpecoef").Visible = False
                uForm.Items.Item("TScrView").Visible = False  '압축
                uForm.Items.Item("ScrView").Visible = False
                uForm.Items.Item("TBendSide").Visible = False  '벤딩사이드
                uForm.Items.Item("BendSide").Visible = False
                uForm.Items.Item("TItemArea").Visible = False '아이템영역
                uForm.Items.Item("ItemArea").Visible = False
            End If

        Catch ex As Exception

        End Try


    End Sub

#End Region


End Class
End Namespace
