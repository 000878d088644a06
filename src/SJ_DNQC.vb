' Drives an SAP Business One UI form whose header and lines are bound to @SJ_DNQC and @SJ_DNQC1,
' where each line carries an item, a checked quantity, an in-quantity and warehouses, and turns
' selected, inspected lines into a stock transfer or a delivery through the DI API. ItemEvent
' handles choose-from-list picks, tab panes that fill query grids, opening a prefilled inspection
' record form (@SJ_DNJL) from a line double-click, save validation and the Create button.
' MenuEvent handles record navigation, add, find, row and cancel menus. Child forms opened from
' here are recorded in Form_ModuleHas and Module_FormModuleHas, and while such a child is
' registered the parent's events are cancelled. The Create button's enabled state comes from the
' user's OUSR.U_PurStor value, and after each posting the form reloads the document so the
' refreshed line flags are shown.
Imports SAPbouiCOM
Imports System.Text.RegularExpressions
Namespace MMS
Public Class SJ_DNQC : Inherits BaseForm
    Public Shared sProCode As String
    ''' <summary>
    ''' Runs its work only after the data action (BeforeAction = False), once the record is on the
    ''' form. It recomputes whether Create may be pressed and which matrix lines stay editable, so
    ''' that lines already turned into documents cannot be changed. Any error is swallowed, and the
    ''' form is still unfrozen in Finally.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' The line data source is read by 0-based offset, while the matrix uses 1-based row
        ' numbers, hence the i - 1 below.
        Dim oDBDataSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
        If BusinessObjectInfo.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                ' Moves focus to WL_XL before items are enabled or disabled; the UI API refuses to
                ' disable the item that currently has focus, so the Create button could otherwise
                ' fail to change state.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Dim sQuery As String = ""
                ' The user's U_PurStor flag from OUSR acts as the permission for posting: 'N' or
                ' NULL disables Create, and any other value enables it. If no OUSR row matches
                ' sSysUserName, the button keeps whatever state it already had.
                sQuery = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlStr(Trim(sSysUserName)) & "' "
                RecordSet = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                If RecordSet.Length > 0 Then
                    If Trim(RecordSet(0).Item(0)) = "N" Then
                        oForm.Items.Item("Create").Enabled = False
                    Else
                        oForm.Items.Item("Create").Enabled = True
                    End If
                End If
                ' Walks every visible line. A line whose U_IsCreate is 'Y' is locked as a whole;
                ' any other line gets columns 1, 10, 14 and 15 made editable by index, so
                ' reordering the matrix columns in the form XML changes which fields this unlocks.
                If oMatrix.VisualRowCount > 0 Then
                    Dim iRowCount As Integer = oMatrix.VisualRowCount
                    For i As Integer = 1 To iRowCount
                        If Trim(oDBDataSource.GetValue("U_IsCreate", i - 1)) = "Y" Then
                            oMatrix.CommonSetting.SetRowEditable(i, False)
                        Else
                            oMatrix.CommonSetting.SetCellEditable(i, 1, True)
                            oMatrix.CommonSetting.SetCellEditable(i, 10, True)
                            oMatrix.CommonSetting.SetCellEditable(i, 14, True)
                            oMatrix.CommonSetting.SetCellEditable(i, 15, True)
                        End If
                    Next
                End If
            Catch ex As Exception
            Finally
                ' Unfreezing sits in Finally so the form is never left frozen, even when a step
                ' above throws and the exception is discarded.
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Dispatches item events by type. A single outer Try reports any uncaught exception on the
    ''' status bar with its full text, so the inner empty Catch blocks only shield individual value
    ''' assignments.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent form UID to the UID of a child form opened from it (added
        ' at the double-click and CopyFrom branches). While such an entry exists, the event is
        ' cancelled and the child is brought to the front, which keeps the user working in the
        ' child first.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Dim oMatrix As SAPbouiCOM.Matrix
            Select Case pVal.EventType
                ' After a choose-from-list selection, the chosen row's value is copied into the
                ' field that opened the list; each copy is wrapped on its own so that a cancelled
                ' or empty selection does not stop the others.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "TWarehouse" Then
                                Try
                                    ' For the TWarehouse column the WhsCode of the first selected
                                    ' row is written into the cell of the row that opened the
                                    ' list.
                                    oMatrix.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception
                                End Try
                            ElseIf pVal.ColUID = "CheckUser" Then
                                Try
                                    oMatrix.Columns.Item("CheckUser").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                ' Choosing a customer code fills CardCode from the list, then
                                ' looks the name up separately through Get_CardName using the code
                                ' just written.
                                oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CardName(oForm.Items.Item("CardCode").Specific.string, Connection)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                ' Choosing from the name field takes both CardCode and CardName
                                ' from the same selected row, so no second lookup is made.
                                oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If
                        ' A value set by code does not by itself switch a loaded document to
                        ' update mode, so the mode is raised here to let the user save the change
                        ' with the main button.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                ' Double-clicking the item code or name of a filled line opens a new inspection
                ' record form prefilled from that line, its header and the sampling rules.
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If oMatrix.VisualRowCount > 0 Then
                            If pVal.ColUID = "ItemCode" OrElse pVal.ColUID = "ItemName" Then
                                If pVal.Row > 0 AndAlso pVal.Row <= oMatrix.VisualRowCount Then
                                    If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                        ' The record links back by the saved DocEntry and LineId,
                                        ' so this only proceeds in OK mode, when the document is
                                        ' stored and unchanged.
                                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        Else
                                            Dim sPurDoc As String = ""
                                            Dim sPurLine As String = ""
                                            Dim sItemCode As String = ""
                                            Dim sItemName As String = ""
                                            Dim dChkQty As Double
                                            Dim sCardCode As String = ""
                                            Dim sCardName As String = ""
                                            Dim sChkPDoc As String = ""
                                            Dim sChkPLine As String = ""
                                            sPurDoc = Trim(oMatrix.Columns.Item("BaseEntry").Cells.Item(pVal.Row).Specific.string)
                                            sPurLine = Trim(oMatrix.Columns.Item("BaseLine").Cells.Item(pVal.Row).Specific.string)
                                            sItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                                            sItemName = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                                            ' The cell string is converted implicitly to Double;
                                            ' an empty or non-numeric quantity raises a conversion
                                            ' error that ends in the outer Catch and its status
                                            ' bar message.
                                            dChkQty = oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.string
                                            sCardCode = Trim(oForm.Items.Item("CardCode").Specific.string)
                                            sCardName = Trim(oForm.Items.Item("CardName").Specific.string)
                                            sChkPDoc = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                            sChkPLine = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)
                                            Dim sBatchNo As String = Trim(oMatrix.Columns.Item("BatchNo").Cells.Item(pVal.Row).Specific.string)
                                            Dim sTWhsCode As String = Trim(oMatrix.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.string)
                                            Dim frmFM As SAPbouiCOM.Form
                                            ' The record form comes from an XML resource embedded
                                            ' in this assembly. Registering the pair in both maps
                                            ' is what makes the parent refuse events until the
                                            ' child is dealt with.
                                            frmFM = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.出库检验记录.xml"), FormCount, "")
                                            Form_ModuleHas.Add(pVal.FormUID, frmFM.UniqueID)
                                            Module_FormModuleHas.Add(frmFM.UniqueID, pVal.FormUID)
                                            ' From here on oForm refers to the new record form,
                                            ' not this document, so every item and data source
                                            ' access in this branch targets the record form.
                                            oForm = frmFM
                                            oForm.Freeze(True)
                                            oForm.ReportType = "A001"
                                            Dim oDbHead As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNJL")
                                            Dim oDbData As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNJL1")
                                            ' Header fields of @SJ_DNJL are written straight into
                                            ' offset 0 of the data source, the single header
                                            ' record of a new form.
                                            oDbHead.SetValue("U_ItemCode", 0, sItemCode)
                                            oDbHead.SetValue("U_ItemName", 0, sItemName)
                                            oDbHead.SetValue("U_PurDoc", 0, sPurDoc)
                                            oDbHead.SetValue("U_PurLine", 0, sPurLine)
                                            oDbHead.SetValue("U_ChkQty", 0, dChkQty)
                                            oDbHead.SetValue("U_WhsCode", 0, sTWhsCode)
                                            ' Computes the sample quantity for the checked
                                            ' quantity. The first @SJ_PUCJ rule with U_From < qty
                                            ' <= U_To gives U_Lower when positive, else U_PRT
                                            ' percent of qty; a rule flagged U_IsLower gives a
                                            ' floor the same way; the larger wins, and 0 means no
                                            ' rule. Example: qty 200, rule 100-500 with U_PRT 5
                                            ' gives 10, floor rule with U_Lower 20 gives 20, so 20
                                            ' is returned.
                                            Dim sQuery As String = "declare @cjQty as numeric(18,6),  
		@lower as numeric(18,6),   
		@planQty as numeric(18,6)   
  
set @cjQty = " & dChkQty & "   
   
select top 1 @planQty = case when isnull(U_Lower,0) >0 then  isnull(U_Lower,0) else isnull(U_PRT,0)*@cjQty/100.00 end  
from [@SJ_PUCJ] t0    
where t0.U_From < @cjQty and t0.U_To >= @cjQty   
   
select top 1 @lower = case when isnull(U_Lower,0) >0 then  isnull(U_Lower,0) else isnull(U_PRT,0)*@cjQty/100.00 end  
from [@SJ_PUCJ] t0   
where U_IsLower = 'Y'   
   
if isnull(@planQty,0) >= isnull(@lower,0)   
select isnull(@planQty,0)   
else   
select isnull(@lower,0)  "
                                            Dim dsData2 As DataRow() = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                                            If dsData2.Length > 0 Then
                                                ' A result of 0 means no sampling rule applied, so
                                                ' the whole checked quantity becomes both the sample
                                                ' and the good quantity.
                                                If dsData2(0).Item(0) = 0 Then
                                                    SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", , False)
                                                    oDbHead.SetValue("U_SQty", 0, dChkQty)
                                                    oDbHead.SetValue("U_GoodQty", 0, dChkQty)
                                                Else
                                                    ' The sample is capped at the checked quantity: with
                                                    ' qty 8 and a rule result of 20 the sample is 8;
                                                    ' with qty 200 and result 20 it is 20. U_GoodQty
                                                    ' starts equal to the sample, so a new record
                                                    ' assumes every sampled unit passes until edited.
                                                    If dChkQty < CDbl(dsData2(0).Item(0)) Then
                                                        oDbHead.SetValue("U_SQty", 0, dChkQty)
                                                        oDbHead.SetValue("U_GoodQty", 0, dChkQty)
                                                    Else
                                                        oDbHead.SetValue("U_SQty", 0, CDbl(dsData2(0).Item(0)))
                                                        oDbHead.SetValue("U_GoodQty", 0, CDbl(dsData2(0).Item(0)))
                                                    End If
                                                End If
                                            Else
                                                SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", , False)
                                                oDbHead.SetValue("U_SQty", 0, dChkQty)
                                                oDbHead.SetValue("U_GoodQty", 0, dChkQty)
                                            End If
                                            ' With good quantity equal to the sample, the pass
                                            ' rate starts at 100.
                                            oDbHead.SetValue("U_PassRate", 0, 100)
                                            oDbHead.SetValue("U_CardCode", 0, sCardCode)
                                            oDbHead.SetValue("U_CardName", 0, sCardName)
                                            oDbHead.SetValue("U_ChkPDoc", 0, sChkPDoc)
                                            ' U_ChkPDoc and U_ChkPLine hold this document's
                                            ' DocEntry and line LineId; the F2 pane lists records
                                            ' by U_ChkPDoc.
                                            oDbHead.SetValue("U_ChkPLine", 0, sChkPLine)
                                            '添加批次
                                            oDbHead.SetValue("U_BatchNo", 0, sBatchNo)
                                            oDbHead.SetValue("U_ComQty", 0, dChkQty)
                                            Try
                                                ' Wrapped on its own so that a failing write of the
                                                ' row number does not abandon the rest of the
                                                ' prefill.
                                                oDbHead.SetValue("U_PvalRow", 0, pVal.Row)
                                            Catch ex As Exception
                                            End Try
                                            '获取当前日期
                                            Dim sToDate As String = PublicClass.PublicFun.Get_NowDate(Connection)
                                            Dim sUserName As String = SboApplication.Company.UserName
                                            ' Set_ItemValue_DBS writes the server date and the
                                            ' current user into @SJ_DNJL, naming WL_XL as its last
                                            ' argument as elsewhere in this class.
                                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, sToDate, "@SJ_DNJL", "WL_XL")
                                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_DNJL", "WL_XL")
                                            Dim sFH As String = ""
                                            Dim sFM As String = ""
                                            ' Builds the check time as HHmm with zero padding: at
                                            ' 9:05 the hour gives "09", the minute "05", and
                                            ' U_ChkTime becomes "0905".
                                            If Len(CStr(Now.Hour)) = 1 Then
                                                sFH = "0" & CStr(Now.Hour)
                                            Else
                                                sFH = CStr(Now.Hour)
                                            End If
                                            If Len(CStr(Now.Minute)) = 1 Then
                                                sFM = "0" & CStr(Now.Minute)
                                            Else
                                                sFM = CStr(Now.Minute)
                                            End If
                                            oDbHead.SetValue("U_ChkTime", 0, sFH + sFM)
                                            '获取收货日期
                                            RecordSet = PublicClass.PublicFun.Get_DataRow("SELECT DocDate FROM OPDN  WHERE DocEntry  = '" & SqlStr(sPurDoc) & "'", Connection, "")
                                            If RecordSet.Length > 0 Then
                                                oDbHead.SetValue("U_ChkDate", 0, CDate(RecordSet(0).Item(0)).ToString("yyyyMMdd"))
                                                oDbHead.SetValue("U_ItemInDt", 0, CDate(RecordSet(0).Item(0)).ToString("yyyyMMdd"))
                                            End If
                                            oMatrix = oForm.Items.Item("Mat1").Specific
                                            ' Picks the inspection template in three tiers: a
                                            ' @SJ_QC0 header for this exact item; else one
                                            ' matching the item's group and U_CateA category; else
                                            ' one matching the group with category N'全部'. Only the
                                            ' first matching header's @SJ_QC01 lines are returned,
                                            ' under the column aliases read below. When no tier
                                            ' matches, no rows come back.
                                            Dim sQry As String = "IF EXISTS(SELECT TOP 1 1 FROM [@SJ_QC0] WHERE U_ItemCode = '" & SqlStr(sItemCode) & "') 
	SELECT	ISNULL(t2.U_DetePro,'') 检验代码,
			ISNULL(t2.U_DeteType,'') 检验类别,
			ISNULL(t2.U_DeteName,'') 检验内容,
			ISNULL(t2.U_DeteDesc,'') 技术要求,
			ISNULL(t2.U_FieldType,'') 结果确认方式 ,   
			ISNULL(t2.U_Default,'') AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry 
	WHERE T2.DocEntry = (SELECT TOP 1 DocEntry FROM [@SJ_QC0] WHERE U_ItemCode  = N'" & SqlStr(sItemCode) & "') 
ELSE IF EXISTS(	SELECT TOP 1 1 
				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = T1.U_CateA 
				WHERE T1.ItemCode  = '" & SqlStr(sItemCode) & "')
	SELECT	ISNULL(t2.U_DetePro,'')   AS 检验代码,
			ISNULL(t2.U_DeteType,'')  AS 检验类别,
			ISNULL(t2.U_DeteName,'')  AS 检验内容,
			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,
			ISNULL(t2.U_FieldType,'') AS 结果确认方式,   
			ISNULL(t2.U_Default,'') AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  
	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   
							FROM [@SJ_QC0] T1  
							WHERE ISNULL(T1.U_ItemType,'') = (SELECT U_CateA FROM OITM WHERE ItemCode = '" & SqlStr(sItemCode) & "')  
								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & SqlStr(sItemCode) & "' )  
								AND  ISNULL(T1.U_ItemType,'') <> ''  
								AND  ISNULL(T1.U_InspeGrop,'') <> '' )  
ELSE IF EXISTS(	SELECT TOP 1 1   
				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = N'全部'   
				WHERE T1.ItemCode  = '" & SqlStr(sItemCode) & "')  
	SELECT 	ISNULL(t2.U_DetePro,'')   AS 检验代码,  
			ISNULL(t2.U_DeteType,'')  AS 检验类别,  
			ISNULL(t2.U_DeteName,'')  AS 检验内容,  
			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,  
			ISNULL(t2.U_FieldType,'') AS 结果确认方式,   
			ISNULL(t2.U_Default,'') AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  
	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   
							FROM [@SJ_QC0] T1  
							WHERE ISNULL(T1.U_ItemType,'') = N'全部'  
								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & SqlStr(sItemCode) & "' )  
								AND  ISNULL(T1.U_ItemType,'') <> ''  
								AND  ISNULL(T1.U_InspeGrop,'') <> '' ) "
                                            Dim dsData1 As DataRow() = PublicClass.PublicFun.Get_DataRow(sQry, Connection, "")
                                            ' When template lines exist, the record matrix and its
                                            ' line source are emptied and refilled in query order,
                                            ' with the default value placed in U_Data; otherwise
                                            ' the matrix is loaded from whatever the line source
                                            ' already holds.
                                            If dsData1.Length > 0 Then
                                                oMatrix = oForm.Items.Item("Mat1").Specific
                                                oMatrix.Clear()
                                                oDbData.Clear()
                                                For i As Integer = 0 To dsData1.Length - 1
                                                    oDbData.InsertRecord(i)
                                                    oDbData.SetValue("U_DetePro", i, Trim(dsData1(i)("检验代码")))
                                                    oDbData.SetValue("U_DeteName", i, Trim(dsData1(i)("检验内容")))
                                                    oDbData.SetValue("U_DeteType", i, Trim(dsData1(i)("检验类别")))
                                                    oDbData.SetValue("U_DeteDesc", i, Trim(dsData1(i)("技术要求")))
                                                    oDbData.SetValue("U_FieldType", i, Trim(dsData1(i)("结果确认方式")))
                                                    oDbData.SetValue("U_Data", i, Trim(dsData1(i)("默认值")))
                                                Next
                                                ' An extra empty record is appended after the
                                                ' template lines so the user has a blank row for
                                                ' entry.
                                                oDbData.InsertRecord(oDbData.Size)
                                            End If
                                            oMatrix.LoadFromDataSource()
                                            oForm.Freeze(False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' When the header DocDate or DocTime is changed and validated, both values are
                ' pushed into ClaimDate and ClaimTime of every matrix row, keeping line dates in
                ' step with the header.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And pVal.BeforeAction = False And pVal.ItemChanged Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        SboApplication.SetStatusBarMessage("开始刷新!", , False)
                        oForm.Freeze(True)
                        Try
                            ' Uses RowCount, so every matrix row is overwritten, not only visible
                            ' ones; Finally unfreezes even if a cell write fails.
                            For r As Integer = 1 To oMatrix.RowCount
                                oMatrix.Columns.Item("ClaimDate").Cells.Item(r).Specific.string = oForm.Items.Item("DocDate").Specific.string
                                oMatrix.Columns.Item("ClaimTime").Cells.Item(r).Specific.string = oForm.Items.Item("DocTime").Specific.string
                            Next
                        Finally
                            oForm.Freeze(False)
                        End Try
                        SboApplication.SetStatusBarMessage("刷新结束!", , False)
                    End If
                ' A link arrow in the SGrid record-number column opens that inspection record form
                ' by its number; a value of 0 marks an empty grid cell and is ignored.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("SGrid").Specific
                        If pVal.ColUID = "检验记录单号" And pVal.ItemUID = "SGrid" Then
                            If oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)) <> 0 Then
                                ' FormCreate_Mgs receives the grid value together with the field
                                ' name DocNum, which it uses to locate the record.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.出库检验记录.xml"), oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, "", "DocNum")
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                ' Gives the opened record an editable line: a new first row when
                                ' the matrix is empty, otherwise an added row keyed on the DetePro
                                ' column.
                                If oMatrix.RowCount = 0 Then
                                    PublicClass.PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
                                Else
                                    PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_DNJL1", "Mat1", oForm, "DetePro", "")
                                End If
                                oForm.Visible = True
                                oMatrix.AutoResizeColumns()
                            End If
                        End If
                    End If
                ' Handles clicks on CopyFrom, the pane tabs F1 to F4, Create and the matrix, then,
                ' before the action, validates a save by button 1.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "CopyFrom" Then
                        ' Copying from other data is only allowed while a new document is being
                        ' added, and a customer must be chosen first because the loader form is
                        ' opened with that CardCode.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", , True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Dim sCardCode As String = ""
                            If oForm.Items.Item("CardCode").Specific.string <> "" Then
                                sCardCode = oForm.Items.Item("CardCode").Specific.string
                            Else
                                SboApplication.SetStatusBarMessage("请选择供应商!", , True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            Dim frmFM As SAPbouiCOM.Form
                            ' Opens the loader form as a child of this form, so this form is
                            ' blocked through Form_ModuleHas until the loader is closed, and
                            ' passes the customer code to it.
                            frmFM = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.出库检验_加载.xml"), FormCount, "")
                            Form_ModuleHas.Add(pVal.FormUID, frmFM.UniqueID)
                            Module_FormModuleHas.Add(frmFM.UniqueID, pVal.FormUID)
                            oForm = frmFM
                            oForm.Items.Item("CardCode").Specific.string = sCardCode
                        End If
                    ElseIf pVal.ItemUID = "F1" Then
                        ' F1 only switches the pane; F2, F3 and F4 also refresh their grids from
                        ' the database each time they are clicked.
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F2" Then
                        oForm.PaneLevel = 2
                        ' Lists every inspection record whose U_ChkPDoc equals this document's
                        ' DocEntry, ordered by line, item and record number. The grid is sortable
                        ' and read-only, and record numbers link to the record form.
                        Dim sQuery As String = "select t0.U_ChkPLine 送检单行号,t0.DocNum 检验记录单号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料描述,t3.U_ItemGG 规格型号,t0.U_BatchNo 批次号,t0.U_ChkQty 送检数量,
	                                t0.U_SQty 抽检数量,t0.U_GoodQty 合格数,t0.U_GoodQty2 让步合格,t0.U_LQty 不合格数,t0.U_ComQty 收货数量,t0.U_PassRate 合格率,t0.U_ChkDate 检验日期,
	                                t0.U_ChkTime 检验时间,t0.U_FResult 检验结论,t0.U_BResult 备注
                                from [@SJ_DNJL] t0 left join OITM t3 on t0.U_ItemCode=t3.ItemCode
                                where t0.U_ChkPDoc='" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "'
                                order by t0.U_ChkPLine,t0.U_ItemCode,t0.DocNum" & vbLf
                        ' The query is run once to test for rows and again through the form
                        ' DataTable that the grid shows; the bare lookup of "DataTable" raises an
                        ' error if the form has no table by that name.
                        Dim dsData As DataRow() = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                        If dsData.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("SGrid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sQuery)
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Record numbers and item codes become link columns, and every column
                            ' is sortable and read-only.
                            oGrid1.Columns.Item("检验记录单号").LinkedObjectType = "SJ_DNJL"
                            oGrid1.Columns.Item("物料编号").LinkedObjectType = "4"
                            For i As Integer = 0 To oGrid1.Columns.Count - 1
                                oGrid1.Columns.Item(i).TitleObject.Sortable = True
                                oGrid1.Columns.Item(i).Editable = False
                            Next
                            oForm.Freeze(False)
                        Else
                            ' With no rows, the grid is still bound and cleared so that results
                            ' from a previously shown document do not remain.
                            SboApplication.SetStatusBarMessage("当前查询无数据!", , False)
                            Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("SGrid").Specific
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid1.DataTable.Clear()
                        End If
                    ElseIf pVal.ItemUID = "F3" Then
                        oForm.Freeze(True)
                        oForm.PaneLevel = 3
                        ' Per line of this document, sums U_InQty as the shipped quantity and
                        ' joins the batch quantities already allocated in SJ_BatchSelect for
                        ' DocType 'SJ_DNQC', the same DocEntry, LineId and item. The difference
                        ' column is shipped minus allocated: 100 shipped with 60 allocated shows
                        ' 40; a line with no batches shows 0 allocated.
                        Dim sQuery As String = "
                                select t1.LineId 行号,t1.U_ItemCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 出货数量,Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_InQty)  U_Qty
	                                from  [@SJ_DNQC] t1 left join [@SJ_DNQC1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "' 
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_DNQC' and DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode
								left join OITM t3 on t1.U_ItemCode=t3.ItemCode "
                        Dim dsData As DataRow() = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                        If dsData.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("SGrid3").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sQuery)
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid1.Columns.Item("物料代码").LinkedObjectType = "4"
                            For i As Integer = 0 To oGrid1.Columns.Count - 1
                                oGrid1.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无查询数据!", , False)
                            Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("SGrid3").Specific
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid1.DataTable.Clear()
                        End If
                        oForm.Freeze(False)
                    ElseIf pVal.ItemUID = "F4" Then
                        oForm.Freeze(True)
                        oForm.PaneLevel = 4
                        ' Lists each batch allocation of this document with the quantity and the
                        ' target warehouse of its line, joined to OWHS for the warehouse name.
                        Dim sQuery As String = "
                                 select t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_TWarehouse 仓库代码,t3.WhsName 仓库名称
                                    from SJ_BatchSelect t1 left join [@SJ_DNQC1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId  
                                    left join OWHS t3 on t3.WhsCode =t2.U_TWarehouse 
								    left join OITM t4 on t1.ItemCode=t4.ItemCode 
	                                where t1.DocType='SJ_DNQC' and t2.DocEntry =  '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "' "
                        Dim dsData As DataRow() = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                        If dsData.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("SGrid4").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sQuery)
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid1.Columns.Item("物料编号").LinkedObjectType = "4"
                            oGrid1.Columns.Item("仓库代码").LinkedObjectType = "64"
                            For i As Integer = 0 To oGrid1.Columns.Count - 1
                                oGrid1.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无查询数据!", , False)
                            Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("SGrid4").Specific
                            oGrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid1.DataTable.Clear()
                        End If
                        oForm.Freeze(False)
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Create" Then
                        If oForm.Items.Item("Create").Enabled Then
                            Dim sQuery As String = ""
                            Dim sDocEntry As String = ""
                            Dim sLineNums As String = ""
                            Dim sCardCode As String = ""
                            Dim sDNDoc As String = ""
                            Dim bSTPost As Boolean = False
                            Dim dsData As DataRow()
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("客户编码不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    ' A document whose U_Status is 'C' cannot post.
                                    sQuery = "select DocEntry from  [@SJ_DNQC] where " &
                                   "  DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND " &
                                   " ISNULL(U_Status,'') = 'C' "
                                    dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                                    If dsData.Length > 0 Then
                                        SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' U_Status 'Y' means every line has already been posted, so
                                    ' nothing is left to create.
                                    sQuery = "select DocEntry from  [@SJ_DNQC] where " &
                                    "  DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND " &
                                    " ISNULL(U_Status,'') = 'Y' "
                                    dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                                    If dsData.Length > 0 Then
                                        SboApplication.SetStatusBarMessage("当前单据内容已全部创建交货，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    '判断单据合格或部分合格或不合格时，内容是否有选中未检验行
                                    sQuery = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_DNQC1] where " &
                                   "  DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND " &
                                   " ISNULL(U_IsCheck,'N') <> 'Y' AND " &
                                   "ISNULL(U_Choose,'N') = 'Y' ORDER BY VisOrder "
                                    dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                                    If dsData.Length > 0 Then
                                        SboApplication.SetStatusBarMessage("行 - [" & Trim(dsData(0).Item(0)) & "] 对应物料 - [" & Trim(dsData(0).Item(1)) & "] 还未检验完成，请先检验完成或取消选中此行物料再执行此操作，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' At least one chosen line must be both checked and not yet
                                    ' created; otherwise there is nothing to post.
                                    sQuery = "select TOP 1 1 VisOrder from  [@SJ_DNQC1] where " &
                                   "  DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND " &
                                   " ISNULL(U_IsCheck,'N') = 'Y' AND " &
                                   "ISNULL(U_Choose,'N') = 'Y' AND " &
                                   "ISNULL(U_IsCreate,'N') <> 'Y'  "
                                    dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                                    If dsData.Length <= 0 Then
                                        SboApplication.SetStatusBarMessage("未选中有效的未交货行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' DocType 'B' builds a stock transfer and DocType 'A' builds a
                                    ' delivery; other values post nothing.
                                    If Trim(oForm.Items.Item("DocType").Specific.selected.value) = "B" Then
                                        ' Chosen, uncreated lines with an in-quantity of 0 trigger
                                        ' a warning prompt; the user may still go on, or cancel.
                                        sQuery = "select DocEntry from  [@SJ_DNQC1] where " &
                                       "  DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND " &
                                       " ISNULL(U_InQty,0) = 0 AND " &
                                       "ISNULL(U_Choose,'N') = 'Y' AND " &
                                       "ISNULL(U_IsCreate,'N') <> 'Y' "
                                        dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                                        If dsData.Length > 0 Then
                                            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "有出货数量为0的物料行", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                            Else
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        Else
                                            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认检验结果，并执行出库操作?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                            Else
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        End If
                                        bSTPost = True
                                        ' SetCompany is called to make sure SboCompany is
                                        ' connected; the branch disconnects it again after
                                        ' posting, so each Create reconnects.
                                        Call PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany) '校验SboCompany是否连上 
                                        Dim oDataSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
                                        ' One transfer document collects every qualifying line.
                                        ' The header warehouses both use MMS_INIT.whsCodeForTest,
                                        ' and each line then sets its own from and to warehouses.
                                        Dim oTransfer As SAPbobsCOM.StockTransfer = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                                        Dim oRecordSet As SAPbobsCOM.Recordset = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                        Try
                                            SboCompany.StartTransaction()
                                            If bSTPost Then
                                                '库存转储单创建        
                                                oTransfer.CardCode = oForm.Items.Item("CardCode").Specific.string
                                                oTransfer.DocDate = Now.ToString("yyyy-MM-dd")
                                                oTransfer.TaxDate = Now.ToString("yyyy-MM-dd")
                                                oTransfer.FromWarehouse = MMS_INIT.whsCodeForTest
                                                oTransfer.ToWarehouse = MMS_INIT.whsCodeForTest
                                            End If

                                            oMatrix = oForm.Items.Item("Mat1").Specific
                                            ' Loops over every line record by 0-based offset. A
                                            ' line qualifies only with an item code, U_ChkQty > 0,
                                            ' U_IsCreate not 'Y' and U_Choose = 'Y'.
                                            For i As Integer = 0 To oDataSource.Size - 1
                                                If bSTPost Then
                                                    '库存转储单行创建         
                                                    If Trim(oDataSource.GetValue("U_ItemCode", i)) <> "" AndAlso
                                                            oDataSource.GetValue("U_ChkQty", i) > 0 AndAlso
                                                            Trim(oDataSource.GetValue("U_IsCreate", i)) <> "Y" AndAlso
                                                            Trim(oDataSource.GetValue("U_Choose", i)) = "Y" Then
                                                        ' A qualifying line may split into two transfer
                                                        ' lines: the in-quantity (when 0 < U_InQty <=
                                                        ' U_ChkQty) goes from U_FWarehouse to U_TWarehouse,
                                                        ' and any remainder goes to U_MWarehouse. Example:
                                                        ' ChkQty 100 and InQty 80 give 80 to the target and
                                                        ' 20 to the other warehouse; InQty 0 gives one line
                                                        ' of 100; InQty 100 gives one line of 100 to the
                                                        ' target.
                                                        If oDataSource.GetValue("U_InQty", i) > 0 AndAlso CDbl(oDataSource.GetValue("U_InQty", i)) <= CDbl(oDataSource.GetValue("U_ChkQty", i)) Then
                                                            SboApplication.SetStatusBarMessage("正在转储第 " & i + 1 & " 行", , False)
                                                            oTransfer.Lines.ItemCode = Trim(oDataSource.GetValue("U_ItemCode", i))
                                                            oTransfer.Lines.Quantity = IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i))
                                                            oTransfer.Lines.FromWarehouseCode = Trim(oDataSource.GetValue("U_FWarehouse", i))
                                                            oTransfer.Lines.WarehouseCode = Trim(oDataSource.GetValue("U_TWarehouse", i))
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocNum").Specific.String)
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDataSource.GetValue("LineId", i))
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_DNQC"
                                                            ' For a batch-managed item, the whole line quantity
                                                            ' is booked to the single batch U_BatchNo as the
                                                            ' line's first batch row.
                                                            If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDataSource.GetValue("U_ItemCode", i)) = True, 0, oDataSource.GetValue("U_ItemCode", i)))) = True Then
                                                                '批次
                                                                '第一个
                                                                oTransfer.Lines.BatchNumbers.SetCurrentLine(0)
                                                                oTransfer.Lines.BatchNumbers.BatchNumber = Trim(oDataSource.GetValue("U_BatchNo", i))
                                                                oTransfer.Lines.BatchNumbers.Quantity = IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i))
                                                                oTransfer.Lines.BatchNumbers.Add()

                                                                ' Bin allocation is added only when the target
                                                                ' warehouse has bins active. BaseLine 0 ties it to
                                                                ' the first batch row, and the bin is resolved from
                                                                ' U_TLocation with the same quantity as the line.
                                                                If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDataSource.GetValue("U_TWarehouse", i)), "") Then
                                                                    oTransfer.Lines.BinAllocations.SetCurrentLine(0)    '第一个                  
                                                                    oTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                                    oTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                                    oTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0    '第一个
                                                                    oTransfer.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDataSource.GetValue("U_TLocation", i)), "")  '同入库
                                                                    oTransfer.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i))
                                                                    oTransfer.Lines.BinAllocations.Add()
                                                                End If
                                                            Else
                                                                If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDataSource.GetValue("U_TWarehouse", i)), "") Then
                                                                    oTransfer.Lines.BinAllocations.SetCurrentLine(0)    '第一个                  
                                                                    oTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                                    oTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                                    oTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0    '第一个
                                                                    oTransfer.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDataSource.GetValue("U_TLocation", i)), "")  '同入库
                                                                    oTransfer.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i))
                                                                    oTransfer.Lines.BinAllocations.Add()
                                                                End If
                                                            End If
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocNum").Specific.String)
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDataSource.GetValue("LineId", i))
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_DNQC"
                                                            '记录到更新字符串
                                                            sLineNums = sLineNums & Trim(oDataSource.GetValue("LineId", i)) & ","
                                                            oTransfer.Lines.Add()
                                                        End If
                                                        ' The remainder U_ChkQty - U_InQty is booked to
                                                        ' U_MWarehouse, with its bin taken from U_MLocation
                                                        ' when that warehouse uses bins.
                                                        If CDbl(oDataSource.GetValue("U_InQty", i)) < CDbl(oDataSource.GetValue("U_ChkQty", i)) Then
                                                            oTransfer.Lines.ItemCode = Trim(oDataSource.GetValue("U_ItemCode", i))
                                                            oTransfer.Lines.Quantity = CDbl(IIf(IsDBNull(oDataSource.GetValue("U_ChkQty", i)) = True, 0, oDataSource.GetValue("U_ChkQty", i))) - CDbl(IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i)))
                                                            oTransfer.Lines.FromWarehouseCode = Trim(oDataSource.GetValue("U_FWarehouse", i))
                                                            oTransfer.Lines.WarehouseCode = Trim(oDataSource.GetValue("U_MWarehouse", i))
                                                            If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDataSource.GetValue("U_ItemCode", i)) = True, 0, oDataSource.GetValue("U_ItemCode", i)))) = True Then
                                                                '批次
                                                                '第一个
                                                                oTransfer.Lines.BatchNumbers.SetCurrentLine(0)
                                                                oTransfer.Lines.BatchNumbers.BatchNumber = Trim(oDataSource.GetValue("U_BatchNo", i))
                                                                oTransfer.Lines.BatchNumbers.Quantity = CDbl(IIf(IsDBNull(oDataSource.GetValue("U_ChkQty", i)) = True, 0, oDataSource.GetValue("U_ChkQty", i))) - CDbl(IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i)))
                                                                oTransfer.Lines.BatchNumbers.Add()

                                                                If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDataSource.GetValue("U_MWarehouse", i)), "") Then
                                                                    oTransfer.Lines.BinAllocations.SetCurrentLine(0)    '第一个                  
                                                                    oTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                                    oTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                                    oTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0    '第一个
                                                                    oTransfer.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDataSource.GetValue("U_MLocation", i)), "")  '第二仓库的货位编号
                                                                    oTransfer.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDataSource.GetValue("U_ChkQty", i)) = True, 0, oDataSource.GetValue("U_ChkQty", i))) - CDbl(IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i)))
                                                                    oTransfer.Lines.BinAllocations.Add()
                                                                End If
                                                            Else
                                                                If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDataSource.GetValue("U_MWarehouse", i)), "") Then
                                                                    oTransfer.Lines.BinAllocations.SetCurrentLine(0)    '第一个                  
                                                                    oTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                                    oTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                                    oTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0    '第一个
                                                                    oTransfer.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDataSource.GetValue("U_MLocation", i)), "")  '第二仓库的货位编号
                                                                    oTransfer.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDataSource.GetValue("U_ChkQty", i)) = True, 0, oDataSource.GetValue("U_ChkQty", i))) - CDbl(IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i)))
                                                                    oTransfer.Lines.BinAllocations.Add()
                                                                End If
                                                            End If
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocNum").Specific.String)
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDataSource.GetValue("LineId", i))
                                                            oTransfer.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_DNQC"
                                                            '记录到更新字符串
                                                            sLineNums = sLineNums & Trim(oDataSource.GetValue("LineId", i)) & ","
                                                            oTransfer.Lines.Add()
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            ' The list is closed with an empty literal, e.g.
                                            ' "(3,3,5,'')", so the IN clause stays syntactically
                                            ' valid even when no line was collected.
                                            sLineNums = "(" & sLineNums & "'')"

                                            If bSTPost Then
                                                Dim ErrCode As Integer
                                                Dim ErrMsg As String
                                                Dim str As String
                                                ' If the DI Add fails, the last DI error is shown,
                                                ' the transaction is rolled back if still open, and
                                                ' the handler exits without reloading the form.
                                                If oTransfer.Add() <> 0 Then
                                                    ErrMsg = ""
                                                    SboCompany.GetLastError(ErrCode, ErrMsg)
                                                    str = ""
                                                    If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & ErrMsg, 1, "Ok", "", "")
                                                    Exit Sub
                                                Else
                                                    Dim sQry1 As String = ""
                                                    Dim sQry2 As String = ""
                                                    ' GetNewObjectCode returns the key of the transfer
                                                    ' just added; it is stored in U_STDoc on each posted
                                                    ' line.
                                                    SboCompany.GetNewObjectCode(sDNDoc)
                                                    ' Marks the posted LineIds as created. The second
                                                    ' batch ends by setting the header U_Status to 'Y'
                                                    ' once no line remains with U_IsCreate NULL or 'N',
                                                    ' so a partly posted document stays open.
                                                    sQry1 = " update [@SJ_DNQC1] set u_iscreate = N'Y',U_STDoc = '" & sDNDoc & "' where " &
                                                                  "  docentry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & sLineNums & " "
                                                    sQry2 = sQry2 & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_DNQC1] WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' )  " & vbLf &
                                                                        "SELECT 'TRUE'  " & vbLf &
                                                                        "ELSE  " & vbLf &
                                                                        "SELECT 'FALSE' "
                                                    sQry2 = sQry2 & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_DNQC1] WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N' ) " & vbLf &
                                                    "UPDATE [@SJ_DNQC] SET U_Status = 'Y' WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "
                                                    ' Both statements run through the DI recordset on
                                                    ' SboCompany, inside the same transaction that
                                                    ' Commit ends next.
                                                    oRecordSet.DoQuery(sQry1 & sQry2)
                                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                                    SboApplication.SetStatusBarMessage("添加库存转储单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' Any exception while building or adding rolls the DI
                                            ' transaction back and stops before the reload below.
                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            SboApplication.MessageBox("添加库存转储单 失败！" & ex.Message, 1, "Ok", "", "")
                                            Exit Sub
                                        End Try
                                        ' The DI connection is dropped and released after each
                                        ' posting; the next Create reconnects through SetCompany.
                                        If SboCompany.Connected Then SboCompany.Disconnect()
                                        SboCompany = Nothing
                                        GC.Collect()
                                        Try
                                            oForm.Freeze(True)
                                            ' Reloads the same document: keep DocNum, switch to
                                            ' Find mode, enter the number into the briefly enabled
                                            ' DocNum field, then press button 1 so the document is
                                            ' read back with its new U_IsCreate flags and status.
                                            Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                            oForm.Items.Item("DocNum").Enabled = True
                                            oForm.Items.Item("DocNum").Specific.string = sDocNum
                                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            oForm.Items.Item("DocNum").Enabled = False
                                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        Catch ex As Exception
                                        Finally
                                            oForm.Freeze(False)
                                        End Try
                                    ElseIf oForm.Items.Item("DocType").Specific.selected.value = "A" Then
                                        '创建销售货交货 
                                        Dim bDNPost As Boolean = False
                                        '弹出提示
                                        If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认检验结果，并执行交货操作?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                        Else
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        bDNPost = True
                                        Call PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany) '校验SboCompany是否连上 
                                        Dim oDelivery As SAPbobsCOM.Documents = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                        Dim oDataSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
                                        Try
                                            SboCompany.StartTransaction()
                                            If bDNPost Then
                                                oDelivery.CardCode = oForm.Items.Item("CardCode").Specific.string
                                                oDelivery.DocDate = Now.ToString("yyyy-MM-dd")
                                                oDelivery.TaxDate = Now.ToString("yyyy-MM-dd")
                                                oDelivery.DocDueDate = Now.ToString("yyyy-MM-dd")
                                            End If

                                            oMatrix = oForm.Items.Item("Mat1").Specific
                                            For i As Integer = 0 To oDataSource.Size - 1
                                                If bDNPost Then
                                                    If Trim(oDataSource.GetValue("U_ItemCode", i)) <> "" AndAlso
                                                        oDataSource.GetValue("U_ChkQty", i) > 0 AndAlso
                                                            Trim(oDataSource.GetValue("U_IsCreate", i)) <> "Y" AndAlso
                                                            Trim(oDataSource.GetValue("U_Choose", i)) = "Y" Then
                                                        ' Here the line qualifies on U_GoodQty (0 < GoodQty
                                                        ' <= ChkQty), while the quantity sent is U_InQty.
                                                        ' The delivery line is based on the line's U_PurDoc
                                                        ' and U_PurLine with base type "17".
                                                        If oDataSource.GetValue("U_GoodQty", i) > 0 AndAlso CDbl(oDataSource.GetValue("U_GoodQty", i)) <= CDbl(oDataSource.GetValue("U_ChkQty", i)) Then
                                                            SboApplication.SetStatusBarMessage("正在交货第 " & i + 1 & " 行", , False)
                                                            oDelivery.Lines.BaseEntry = Trim(oDataSource.GetValue("U_PurDoc", i))
                                                            oDelivery.Lines.BaseLine = Trim(oDataSource.GetValue("U_PurLine", i))
                                                            oDelivery.Lines.BaseType = "17"
                                                            oDelivery.Lines.ItemCode = Trim(oDataSource.GetValue("U_ItemCode", i))
                                                            oDelivery.Lines.Quantity = IIf(IsDBNull(oDataSource.GetValue("U_InQty", i)) = True, 0, oDataSource.GetValue("U_InQty", i))
                                                            oDelivery.Lines.WarehouseCode = Trim(oDataSource.GetValue("U_TWarehouse", i))
                                                            ' Both U_BaseEntry and U_BaseNum receive the DocNum
                                                            ' text here, while U_BaseLine holds the LineId.
                                                            oDelivery.Lines.UserFields.Fields.Item("U_BaseEntry").Value = oForm.Items.Item("DocNum").Specific.string  '来源单号
                                                            oDelivery.Lines.UserFields.Fields.Item("U_BaseNum").Value = oForm.Items.Item("DocNum").Specific.string  '来源单号
                                                            oDelivery.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDataSource.GetValue("LineId", i))
                                                            oDelivery.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_DNQC"
                                                            '判断是否批次物料
                                                            If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDataSource.GetValue("U_ItemCode", i)) = True, 0, oDataSource.GetValue("U_ItemCode", i)))) = True Then
                                                                Dim sQry As String = ""
                                                                sQry = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                                            where DocEntry='" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                            and LineId='" & SqlStr(Trim(oDataSource.GetValue("LineId", i))) & "' 
                                                            and DocType='SJ_DNQC'
                                                            and ItemCode='" & SqlStr(Trim(oDataSource.GetValue("U_ItemCode", i))) & "'  "
                                                                Dim dsData1 As DataRow() = PublicClass.PublicFun.Get_DataRow(sQry, Connection, "")
                                                                If dsData1.Length > 0 Then
                                                                    For Z As Integer = 0 To dsData1.Length - 1
                                                                        ' Each Add appends a fresh batch row, so the loop
                                                                        ' needs no SetCurrentLine; every batch gets the
                                                                        ' current time as its admission date.
                                                                        oDelivery.Lines.BatchNumbers.AddmisionDate = Now
                                                                        oDelivery.Lines.BatchNumbers.BatchNumber = dsData1(Z)("批次编号")
                                                                        oDelivery.Lines.BatchNumbers.Quantity = dsData1(Z)("批次数量")
                                                                        oDelivery.Lines.BatchNumbers.Add()
                                                                    Next
                                                                End If
                                                            End If
                                                            '记录到更新字符串
                                                            sLineNums = sLineNums & Trim(oDataSource.GetValue("LineId", i)) & ","
                                                            oDelivery.Lines.Add()
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            sLineNums = "(" & sLineNums & "'')"

                                            If bDNPost Then
                                                Dim dsData2 As DataRow()
                                                Dim ErrCode As Integer
                                                Dim ErrMsg As String
                                                Dim str As String
                                                If oDelivery.Add() <> 0 Then
                                                    ErrMsg = ""
                                                    SboCompany.GetLastError(ErrCode, ErrMsg)
                                                    str = ""
                                                    If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                    SboApplication.MessageBox("添加销售交货单 失败！" & ErrMsg, 1, "Ok", "", "")
                                                    Exit Sub
                                                Else
                                                    Dim sQry1 As String = ""
                                                    SboCompany.GetNewObjectCode(sDNDoc)
                                                    ' Marks the posted LineIds as created with U_DNDoc
                                                    ' set to the new delivery key.
                                                    sQry1 = " update [@SJ_DNQC1] set u_iscreate = N'Y',U_DNDoc = '" & sDNDoc & "' where " &
                                                                 "  docentry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & sLineNums & " "
                                                    ' After a delivery, the header is marked 'Y'
                                                    ' only when no line is left uncreated.
                                                    sQry1 = sQry1 & " IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_DNQC1] WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N' ) " & vbLf &
                                                    " UPDATE [@SJ_DNQC] SET U_Status = 'Y' WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "
                                                    ' This update runs through the add-on's own
                                                    ' Connection via Get_DataRow, not through the DI
                                                    ' recordset used in the transfer branch.
                                                    dsData2 = PublicClass.PublicFun.Get_DataRow(sQry1, Connection, "")
                                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                                    SboApplication.SetStatusBarMessage("添加销售交货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                End If
                                            End If
                                        Catch ex As Exception
                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            SboApplication.MessageBox("添加销售交货单 失败！" & ex.Message, 1, "Ok", "", "")
                                            Exit Sub
                                        End Try
                                        If SboCompany.Connected Then SboCompany.Disconnect()
                                        SboCompany = Nothing
                                        GC.Collect()
                                        Try
                                            oForm.Freeze(True)
                                            Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                            oForm.Items.Item("DocNum").Enabled = True
                                            oForm.Items.Item("DocNum").Specific.string = sDocNum
                                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            oForm.Items.Item("DocNum").Enabled = False
                                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        Catch ex As Exception
                                        Finally
                                            oForm.Freeze(False)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Mat1" Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                            Call PublicClass.PublicFun.Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                        End If
                    End If
                    ' Before button 1 saves in Add or Update mode, a document with U_Status 'Y' is
                    ' refused outright.
                    If pVal.BeforeAction Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim oDataSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC")
                            If Trim(oDataSource.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' Rows without U_ItemCode are removed through Menu_Del_MatErrRow
                                ' first; afterwards every visible row must have an item code and a
                                ' target warehouse, and the first failing row is reported with its
                                ' number.
                                Call PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_DNQC1", oForm, "U_ItemCode", "", "", "")
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                If oMatrix.VisualRowCount > 0 Then
                                    For i As Integer = 1 To oMatrix.VisualRowCount
                                        If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        Else
                                            If Trim(oMatrix.Columns.Item("TWarehouse").Cells.Item(i).Specific.String) = "" Then
                                                SboApplication.SetStatusBarMessage("第[" & i & "]行目标仓不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        End If
                                    Next
                                Else
                                    ' A document with no rows left after the cleanup cannot be
                                    ' saved either.
                                    SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add the form is back in Add mode for the next document,
                    ' so Set_FormData refills the defaults.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Call Set_FormData(oForm)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Try
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            Dim oDataSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
                            oForm.Freeze(True)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Dim sQuery As String = ""
                            sQuery = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlStr(Trim(sSysUserName)) & "' "
                            RecordSet = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0).Item(0)) = "N" Then
                                    oForm.Items.Item("Create").Enabled = False
                                Else
                                    oForm.Items.Item("Create").Enabled = True
                                End If
                            End If
                            If oMatrix.VisualRowCount > 0 Then
                                Dim iRowCount As Integer = oMatrix.VisualRowCount
                                For i As Integer = 1 To iRowCount
                                    If Trim(oDataSource.GetValue("U_IsCreate", i - 1)) = "Y" Then
                                        oMatrix.CommonSetting.SetRowEditable(i, False)
                                    Else
                                        oMatrix.CommonSetting.SetCellEditable(i, 1, True)
                                        oMatrix.CommonSetting.SetCellEditable(i, 10, True)
                                    End If
                                Next
                            End If
                        Catch ex As Exception

                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Handles menus for the active form. Most branches act after the menu has run (BeforeAction =
    ''' False); row deletion, cancel and close ask for confirmation before it, and declining sets
    ''' BubbleEvent to False.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.ActiveForm()
        ' Before menu 6913 opens, Hide_UFormItem is called for the form.
        If pVal.MenuUID = "6913" Then
            If pVal.BeforeAction = True Then
                PublicClass.PublicFun.Hide_UFormItem(SboApplication, oForm)
            End If
        End If
        ' After menus 1288 to 1291 both menus 1282 and 1281 are enabled again; in OK mode DocNum,
        ' Status and PrtDate are locked, and the first pane is shown.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
                oForm.PaneLevel = 1
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Call Set_FormData(oForm)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = True
                    oForm.Items.Item("Status").Enabled = True
                    oForm.Items.Item("PrtDate").Enabled = True
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = SboApplication.Forms.ActiveForm()
            ' Adds a matrix row through Menu_Add_MatrixRow, keyed on the DetePro column, with no
            ' data source name.
            Call PublicClass.PublicFun.Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro", "")
            '删除行 
        ElseIf pVal.MenuUID = "1293" Then
            ' After a row is deleted, a stored document is saved at once by pressing button 1; in
            ' Add mode nothing is saved.
            If pVal.BeforeAction = False Then
                '保存
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction = True Then
                ' Before deletion the user must confirm; confirmation moves a stored document to
                ' Update mode so the change can be saved.
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    BubbleEvent = False
                End If
            End If
        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then  '取消
            ' Cancelling the document requires confirmation, after which Menu_Cancel runs its
            ' checks and updates within this same before-action pass.
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                Call Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
            End If
        ElseIf pVal.MenuUID = "1299" And pVal.BeforeAction = True Then  '关闭
            ' Closing lines only asks for confirmation here; declining cancels the menu action.
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要关闭选中的单据行?", "Do you want to Close document line?", "是", "否", "Yes", "No") Then
            Else
                BubbleEvent = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Follows the same checks and database updates as Menu_Cancel and ends by setting the whole
    ''' header to 'C'. It reads the first selected matrix row into id, and only acts before the menu
    ''' runs.
    ''' </summary>
    Private Sub Menu_CloseLine(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDataSource As SAPbouiCOM.DBDataSource
        Dim oDataSource2 As SAPbouiCOM.DBDataSource
        Dim sQuery As String = ""
        Dim sQuery1 As String = ""
        Dim sQuery2 As String = ""
        Dim dsData As DataRow()
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim bSaveZ As Boolean = False

        oForm = SboApplication.Forms.ActiveForm()
        oDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC")
        oDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' Unless the event is raised internally, the system's own handling of the menu is stopped
        ' and this method does the work.
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If
        Dim id As Integer = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDataSource.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDataSource.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已清 不允许取消行数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' The created-line test here adds the condition lineid = ''; if any row matches, the
            ' operation stops.
            sQuery = "SELECT top 1 1 FROM [@SJ_DNQC1] WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and isnull(U_IsCreate,'N') = 'Y' and lineid = '' "
            dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
            If dsData.Length > 0 Then
                SboApplication.SetStatusBarMessage("已经基于当前单据生成收货，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            ' The same two updates as in Menu_Cancel: recompute receipt-line U_ChkQty from the
            ' other open documents, then zero U_ChkQty on POR1 lines no longer referenced.
            sQuery1 = "update t1   
set U_ChkQty = t2.U_ChkQty     
from PDN1 t1       
	inner join OPDN t0 on t0.DocEntry = t1.DocEntry      
	right  join (	select	cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30)) Doc ,   
                        	sum(	case when iat0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' then 0   
											else case when iat1.U_Status = N'C' then 0   
												else   
												case when iat0.U_IsCreate = 'Y'   
														AND ((iat0.U_FResult = 'Y' AND iat0.U_IsReturn = 'Y' AND iat0.U_LQty > 0)  
														or (iat0.U_FResult = 'N' AND iat0.U_IsReturn = 'Y' ))  
														then isnull(iat0.U_InQty,0)   
														else isnull(iat0.U_ChkQty,0) end   
												end  
										end) U_ChkQty       
					from [@SJ_DNQC1] iat0     
						inner join [@SJ_DNQC] iat1 on iat0.DocEntry = iat1.DocEntry    
					where cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))     
						in (	select cast(ict0.U_PurDoc as nvarchar(30)) + '*' + cast(ict0.U_PurLine as nvarchar(30))     
                       		from [@SJ_DNQC1] ict0     
                        		where ict0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'     
                        			and ict0.U_PurDoc is not null     
                        			and ict0.U_PurLine is not null)    
						and iat1.U_Status <> N'C'  
					group by cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))    
					) T2 on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc   
    
 update  t1 set U_ChkQty = 0    
		from por1 t1    
			left join ( select CasT(t0.U_PurDoc as nvarchar(10)) + '*' + CasT(t0.U_PurLine as nvarchar(10)) Doc     
						from [@SJ_DNQC1] t0 inner join [@SJ_DNQC] t1 on t0.DocEntry = t1.DocEntry   
						where isnull(t0.U_PurDoc,'') <> '' and isnull(t0.U_PurLine,'') <> ''   
						and t1.U_Status <> 'C'   
						) t2 on CasT(t1.DocEntry  as nvarchar(10)) + '*' + CasT(t1.LineNum  as nvarchar(10)) = t2.Doc   
		where t2.Doc is null "
            If sQuery1 <> "" Then
                Try
                    oForm.Freeze(True)
                    ' The header status change is appended to the same batch, so all three
                    ' statements are sent in one call.
                    sQuery1 = sQuery1 & " UPDATE [@SJ_DNQC] SET U_Status = 'C' WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                    PublicClass.PublicFun.RecordSet(sQuery1, Connection, "")
                    SboApplication.ActivateMenuItem("1304")
                    SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Catch ex As Exception
                Finally
                    oForm.Freeze(False)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Cancels the whole document: rejects it outside OK mode, when it is already 'C' or 'Y', or
    ''' when any line was created, then rebuilds the checked quantities on the linked documents and
    ''' marks the header 'C'.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDataSource As SAPbouiCOM.DBDataSource
        Dim oDataSource2 As SAPbouiCOM.DBDataSource
        Dim sQuery As String = ""
        Dim sQuery1 As String = ""
        Dim sQuery2 As String = ""
        Dim dsData As DataRow()
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim bSaveZ As Boolean = False

        oForm = SboApplication.Forms.ActiveForm()
        oDataSource = oForm.DataSources.DBDataSources.Item("@SJ_DNQC")
        oDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
        oMatrix = oForm.Items.Item("Mat1").Specific
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If
        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDataSource.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDataSource.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已清不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' Any line with U_IsCreate = 'Y' blocks cancelling, because posted documents already
            ' depend on it.
            sQuery = "SELECT top 1 1 FROM [@SJ_DNQC1] WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and isnull(U_IsCreate,'N') = 'Y' "
            dsData = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
            If dsData.Length > 0 Then
                SboApplication.SetStatusBarMessage("已经基于当前单据生成收货，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            ' For every receipt line (PDN1) referenced by this document, U_ChkQty becomes the sum
            ' over non-cancelled documents referencing it, with this document counting 0; created,
            ' returned lines count U_InQty, others U_ChkQty. Example: this document checks 30 and
            ' another open one 20, so the line becomes 20. The second statement sets U_ChkQty to 0
            ' on any POR1 line no longer referenced by a non-cancelled document line.
            sQuery1 = "update t1   
set U_ChkQty = t2.U_ChkQty     
from PDN1 t1       
	inner join OPDN t0 on t0.DocEntry = t1.DocEntry      
	right  join (	select	cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30)) Doc ,   
                        	sum(	case when iat0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' then 0   
											else case when iat1.U_Status = N'C' then 0   
												else   
												case when iat0.U_IsCreate = 'Y'   
														AND ((iat0.U_FResult = 'Y' AND iat0.U_IsReturn = 'Y' AND iat0.U_LQty > 0)  
														or (iat0.U_FResult = 'N' AND iat0.U_IsReturn = 'Y' ))  
														then isnull(iat0.U_InQty,0)   
														else isnull(iat0.U_ChkQty,0) end   
												end  
										end) U_ChkQty       
					from [@SJ_DNQC1] iat0     
						inner join [@SJ_DNQC] iat1 on iat0.DocEntry = iat1.DocEntry    
					where cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))     
						in (	select cast(ict0.U_PurDoc as nvarchar(30)) + '*' + cast(ict0.U_PurLine as nvarchar(30))     
                       		from [@SJ_DNQC1] ict0     
                        		where ict0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'     
                        			and ict0.U_PurDoc is not null     
                        			and ict0.U_PurLine is not null)    
						and iat1.U_Status <> N'C'  
					group by cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))    
					) T2 on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc   
    
 update  t1 set U_ChkQty = 0    
		from por1 t1    
			left join ( select CasT(t0.U_PurDoc as nvarchar(10)) + '*' + CasT(t0.U_PurLine as nvarchar(10)) Doc     
						from [@SJ_DNQC1] t0 inner join [@SJ_DNQC] t1 on t0.DocEntry = t1.DocEntry   
						where isnull(t0.U_PurDoc,'') <> '' and isnull(t0.U_PurLine,'') <> ''   
						and t1.U_Status <> 'C'   
						) t2 on CasT(t1.DocEntry  as nvarchar(10)) + '*' + CasT(t1.LineNum  as nvarchar(10)) = t2.Doc   
		where t2.Doc is null "
            If sQuery1 <> "" Then
                Try
                    oForm.Freeze(True)
                    ' The status change to 'C' comes after both updates in the batch, so while
                    ' they run this document still counts as not cancelled in their U_Status
                    ' filters.
                    sQuery1 = sQuery1 & " UPDATE [@SJ_DNQC] SET U_Status = 'C' WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                    PublicClass.PublicFun.RecordSet(sQuery1, Connection, "")
                    ' After the batch succeeds, menu 1304 is activated, then success is reported;
                    ' a failure reports the exception text instead.
                    SboApplication.ActivateMenuItem("1304")
                    SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage("单据取消失败!" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Finally
                    oForm.Freeze(False)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses the document's DocEntry as the layout key, so a printed layout is bound to the record
    ''' on the active form.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
    ''' <summary>
    ''' Creates the document form from the named XML resource before the menu action runs. For users
    ''' who are not superusers, a form right other than "F" on SJ_DNQC restricts the form to viewing
    ''' and finding, starting in OK mode; superusers keep the form's default modes.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        If pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("SJ_DNQC", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The mode flags are added together, so the form supports both View and Find.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            End If
            Call Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Fills defaults for a new document: the database date as U_PrtDate, the current user as
    ''' U_DocUser, the first pane, the Create state from U_PurStor and the CadsGroup choices. Errors
    ''' are swallowed and the form is unfrozen in Finally.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As Form)
        '获取当前日期
        Dim sToDate As String = PublicClass.PublicFun.Get_NowDate(Connection)
        Dim sUserName As String = SboApplication.Company.UserName
        Dim sQuery As String = ""
        Dim sQuery1 As String = ""
        Try
            oForm.Freeze(True)
            ' The F1 click selects the first pane, the same pane the navigation menus return to.
            oForm.ReportType = "A100"
            Dim dsData1 As DataRow()
            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, sToDate, "@SJ_DNQC", "WL_XL")
            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_DNQC", "WL_XL")
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            sQuery1 = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlStr(Trim(sSysUserName)) & "' "
            RecordSet = PublicClass.PublicFun.Get_DataRow(sQuery1, Connection, "")
            If RecordSet.Length > 0 Then
                If Trim(RecordSet(0).Item(0)) = "N" Then
                    oForm.Items.Item("Create").Enabled = False
                Else
                    oForm.Items.Item("Create").Enabled = True
                End If
            End If
            ' The CadsGroup combo is rebuilt from OCRG groups of type 'S', with GroupCode as value
            ' and GroupName as description.
            sQuery = "SELECT GroupCode,GroupName FROM OCRG WHERE GroupType = 'S' "
            dsData1 = PublicClass.PublicFun.Get_DataRow(sQuery, Connection, "")
            If dsData1.Length > 0 Then
                Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("CadsGroup").Specific
                ' Removing index 0 Count times empties the list whatever its length: with 3
                ' values, three removals at index 0 leave none. The loop bound is fixed at the
                ' start, so shrinking the list does not cut it short.
                For i As Integer = 0 To oCombo.ValidValues.Count - 1
                    oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
                For i As Integer = 0 To dsData1.Length - 1
                    oCombo.ValidValues.Add(dsData1(i)(0), dsData1(i)(1))
                Next
                ' The first group is selected; when OCRG returns no rows the combo keeps its
                ' previous values and selection.
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal: O'Neil becomes
    ''' O''Neil, and the quote no longer ends the literal.
    ''' </summary>
    Private Function SqlStr(ByVal sValue As Object) As String
        Return Replace(CStr(sValue), "'", "''")
    End Function
End Class
End Namespace
