' Drives a SAP Business One form that traces one sales order through its order lines, production
' plan lines and production orders. ItemEvent passes every click to Item_Click. Before the click
' is handled, the link items hl1 to hl5 switch the visible pane. After it, BTN_QRY picks a sales
' order number, either typed directly or looked up from a production order, and hands it to the
' query functions in turn. Each query clears its data source and matrix, reads rows through
' PublicClass.PublicFun.Get_DataRow, copies them in and reloads the matrix. MenuEvent_FormCreate
' builds the form from an embedded resource and sets its modes from the user's rights before
' showing it.
Imports System.Reflection

Namespace MMS
Public Class MMS_TRAC
    Inherits BaseForm
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Only click events are handled, and both the before and the after phase of a click reach
        ' Item_Click.
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
        End Select
    End Sub

    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            ' The Catch at the end covers the query functions as well. An exception thrown in one
            ' of them stops the remaining queries, so later matrices keep their old rows.
            Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
            Dim SORID As SAPbouiCOM.EditText
            Dim ITEMID As SAPbouiCOM.EditText
            Dim SO As SAPbouiCOM.OptionBtn
            Dim ITEM As SAPbouiCOM.OptionBtn
            Dim sSJ_Order_DocEntry As String

            ' Pane switching runs in the before phase, and the query runs in the after phase of
            ' the button click.
            If pVal.BeforeAction = True Then
                Select Case pVal.ItemUID

                    Case "hl1", "hl2", "hl3", "hl4", "hl5"
                        ' The last character of the item ID becomes the pane number through
                        ' implicit conversion. For example, "hl3" gives "3", and PaneLevel is set
                        ' to 3.
                        oForm.PaneLevel = Microsoft.VisualBasic.Right(pVal.ItemUID, 1)

                End Select
            Else
                Select Case pVal.ItemUID

                    Case "BTN_QRY"
                        SORID = oForm.Items.Item("SJ_SDOC").Specific
                        ITEMID = oForm.Items.Item("SJ_WDOC").Specific
                        SO = oForm.Items.Item("Item1").Specific
                        ITEM = oForm.Items.Item("Item2").Specific

                        ' With option Item1 selected, the typed sales order number is used as is.
                        ' Otherwise the typed value is treated as a production order DocNum.
                        If SO.Selected = True Then
                            sSJ_Order_DocEntry = SORID.String
                        Else
                            sSJ_Order_DocEntry = ITEMID.String
                            '根据生产单DocNum 查原始销售单号
                            Dim sSQL As String
                            ' Quotes in the input are doubled so the value stays inside the SQL
                            ' string literal.
                            sSQL = "SELECT  [OriginNum]  FROM [dbo].[OWOR] " & _
                                     " where  [DocNum]='" & Replace(sSJ_Order_DocEntry, "'", "''") & "'"
                            ' The result is kept in the shared GlobalObject.RecordSet, not in a
                            ' local variable.
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, GlobalObject.Connection, "")
                            ' The OriginNum of the production order becomes the sales order number
                            ' used by every query below. If no row comes back, the exception lands
                            ' in the Catch, which shows it on the status bar, and no tab is refreshed.
                            sSJ_Order_DocEntry = GlobalObject.RecordSet(0)(0)
                        End If

                        ' All four queries get the same sales order number and run in this order,
                        ' each filling its own matrix.
                        Call Query_SalesOrder(sSJ_Order_DocEntry, oForm)
                        Call Query_PlanProduct(sSJ_Order_DocEntry, oForm)
                        Call Query_Production(sSJ_Order_DocEntry, oForm)
                        Call Query_PurchaseOrder(sSJ_Order_DocEntry, oForm)


                End Select
            End If

        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills Matrix1 from the RDR1 data source with the lines of the sales order whose DocNum
    ''' matches. Returning Nothing from a Boolean function yields False, and the caller ignores the
    ''' result.
    ''' </summary>
    Private Function Query_SalesOrder(ByVal SJ_S_DocEntry As String, ByVal oForm As SAPbouiCOM.Form) As Boolean

    Dim sSQL As String

    sSQL = "SELECT dbo.RDR1.DocEntry  as DocEntry,[DocNum],[LineNum] ,[DocStatus],[ItemCode] ,[Dscription] ,[Quantity] ,[ShipDate] " & _
		  ",[UnitMsr],isnull([OpenCreQty],0) ,isnull([U_LEAD],0) , CardCode, isnull(NumAtCard,'')" & _
	" from dbo.ORDR INNER JOIN dbo.RDR1" & _
			" ON dbo.ORDR.DocEntry = dbo.RDR1.DocEntry" &
	" where  dbo.ORDR.DocNum=' " & Replace(SJ_S_DocEntry, "'", "''") & " '"

    Dim oRS As DataRow()

    oRS = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

    '先清除数据
    Dim oDBDS As SAPbouiCOM.DBDataSource
    ' The data source and the matrix are cleared before any row is read. Because of this, an empty
    ' result or a declined prompt leaves an empty matrix rather than the rows of the previous
    ' query.
    oDBDS = oForm.DataSources.DBDataSources.Item("RDR1")
    oDBDS.Clear()
    Dim oMtx As SAPbouiCOM.Matrix
    oMtx = oForm.Items.Item("Matrix1").Specific
    oMtx.Clear()

    '给变量赋值
    If (oRS.Length = 0) Then
        GlobalObject.SboApplication.SetStatusBarMessage("销售订单，没有符合条件的记录", SAPbouiCOM.BoMessageTime.bmt_Short, False)
    Else
            ' MessageBox returns 1 for the first button, "是". Any other answer jumps to ExitQuery,
            ' which leaves the already cleared matrix empty.
            If oRS.Length > 150 Then
                If GlobalObject.SboApplication.MessageBox("可能是选择条件有误，记录超过150行，显示这些记录将需很长时间，是否继续", 1, "是", "否", "") <> 1 Then
                    GoTo ExitQuery
                End If
            End If
            ' Result rows are 0-based, while i runs from 1, so every index uses i - 1. Column
            ' positions follow the SELECT order: 0 is DocEntry, 11 is CardCode and 12 is
            ' NumAtCard.
            Dim i As Integer

            ' A failure on any row ends the loop silently. Rows inserted before it stay in the
            ' data source and are still loaded into the matrix.
            Try
                For i = 1 To oRS.Length
                    '添加行数
                    oDBDS.InsertRecord(i - 1)


                    oDBDS.SetValue("DocEntry", i - 1, oRS(i - 1)(0))
                    ' User data sources hold one value, not one per row, so each row overwrites
                    ' it. With 3 rows, DocNum, DocStatus, NumAt and Card end up showing row 3.
                    oForm.DataSources.UserDataSources.Item("DocNum").Value = oRS(i - 1)(1)
                    oDBDS.SetValue("LineNum", i - 1, oRS(i - 1)(2))
                    oForm.DataSources.UserDataSources.Item("DocStatus").Value = oRS(i - 1)(3)
                    oDBDS.SetValue("ItemCode", i - 1, oRS(i - 1)(4))
                    oDBDS.SetValue("Dscription", i - 1, oRS(i - 1)(5))
                    oDBDS.SetValue("Quantity", i - 1, oRS(i - 1)(6))
                    oDBDS.SetValue("ShipDate", i - 1, oRS(i - 1)(7))
                    oDBDS.SetValue("UnitMsr", i - 1, oRS(i - 1)(8))
                    ' The isnull in the query turns a null open quantity or lead value into 0
                    ' before it reaches SetValue.
                    oDBDS.SetValue("OpenCreQty", i - 1, oRS(i - 1)(9))
                    oDBDS.SetValue("U_LEAD", i - 1, oRS(i - 1)(10))
                    oForm.DataSources.UserDataSources.Item("NumAt").Value = oRS(i - 1)(12)
                    oForm.DataSources.UserDataSources.Item("Card").Value = oRS(i - 1)(11)


                Next i
            Catch ex As Exception
            End Try

            '添加行数
            oMtx.LoadFromDataSource()
    End If

ExitQuery:

    Return Nothing
    End Function

    Private Function Query_PlanProduct(ByVal SJ_S_DocEntry As String, ByVal oForm As SAPbouiCOM.Form) As Boolean

        Dim sSQL As String

        sSQL = "SELECT [DocEntry] ,[U_LINE],[U_STAT],[U_ITEM],[U_INAM],[U_QTY],[U_NDT],[U_PSDT],isnull([U_LMEM],'')" & _
        " , [U_SDOC], [U_CUST], [U_SID]  FROM [dbo].[@SJ_PLAN1] " & _
                        " where  [U_SNum]='" & Replace(SJ_S_DocEntry, "'", "''") & "'"

        Dim oRS As DataRow()
        Dim i As Integer

        oRS = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

        '先清除数据
        Dim oDBDS As SAPbouiCOM.DBDataSource
        ' The DocEntry of each plan row (column 0) is written into the U_ID field of the data
        ' source.
        oDBDS = oForm.DataSources.DBDataSources.Item("@SJ_PLAN1")
        oDBDS.Clear()
        Dim oMtx As SAPbouiCOM.Matrix
        oMtx = oForm.Items.Item("Matrix2").Specific
        oMtx.Clear()

        If (oRS.Length = 0) Then
            GlobalObject.SboApplication.SetStatusBarMessage("排产单，没有符合条件的记录", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Else
            If oRS.Length > 150 Then
                If GlobalObject.SboApplication.MessageBox("可能是选择条件有误，记录超过150行，显示这些记录将需很长时间，是否继续", 1, "是", "否", "") <> 1 Then
                    ' Declining the prompt returns True here, while the other queries return by
                    ' falling through. Either way the matrix stays cleared, and the caller does
                    ' not read the result.
                    Return True
                End If
            End If


            ' This loop has no local Try. A bad row therefore reaches the Catch in Item_Click, and
            ' Query_Production and Query_PurchaseOrder are skipped for that click.
            For i = 1 To oRS.Length
                '添加行数
                oDBDS.InsertRecord(i - 1)

                oDBDS.SetValue("U_ID", i - 1, oRS(i - 1)(0))
                oDBDS.SetValue("U_LINE", i - 1, oRS(i - 1)(1))
                oDBDS.SetValue("U_ITEM", i - 1, oRS(i - 1)(3))
                oDBDS.SetValue("U_INAM", i - 1, oRS(i - 1)(4))
                oDBDS.SetValue("U_QTY", i - 1, oRS(i - 1)(5))
                oDBDS.SetValue("U_NDT", i - 1, oRS(i - 1)(6))
                oDBDS.SetValue("U_PSDT", i - 1, oRS(i - 1)(7))
                oDBDS.SetValue("U_LMEM", i - 1, oRS(i - 1)(8))
                oDBDS.SetValue("U_SDOC", i - 1, oRS(i - 1)(9))
                oDBDS.SetValue("U_CUST", i - 1, oRS(i - 1)(10))
                ' NumAt1 is a single value, so after the loop it holds U_SID from the last plan
                ' row.
                oForm.DataSources.UserDataSources.Item("NumAt1").Value = oRS(i - 1)(11)
            Next i

            '添加行数
            oMtx.LoadFromDataSource()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills Matrix3 with the production orders whose OriginNum is the sales order number, which is
    ''' the same link Item_Click follows in reverse for a production order lookup.
    ''' </summary>
    Private Function Query_Production(ByVal SJ_S_DocEntry As String, ByVal oForm As SAPbouiCOM.Form) As Boolean

        Dim sSQL As String

        ' The left join keeps production orders that have no @SJ_PLAN4 row. DISTINCT removes only
        ' rows that are identical in every selected column.
        sSQL = "SELECT distinct t1.[DocEntry],t1.[ItemCode],[Status],t1.[Type],t1.[PlannedQty], t1.[CmpltQty]  " & _
            ",t1.[RjctQty] ,t1.[PostDate],t1.[DueDate], t1.[Warehouse],t1.[OriginNum],t2.u_SJ_sdoc, t2.u_SJ_sid, t2.u_SJ_line  " & _
                      " FROM [dbo].[OWOR] t1" & _
                    " left join [@SJ_PLAN4] t2 on t1.docentry = t2.u_SJ_pdoc  " & _
                      "  where  T1.[OriginNum]='" & Replace(SJ_S_DocEntry, "'", "''") & "'"

        Dim oRS As DataRow()
        Dim i As Integer

        oRS = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
        '先清除数据
        Dim oDBDS As SAPbouiCOM.DBDataSource
        oDBDS = oForm.DataSources.DBDataSources.Item("OWOR")
        oDBDS.Clear()
        Dim oMtx As SAPbouiCOM.Matrix
        oMtx = oForm.Items.Item("Matrix3").Specific
        oMtx.Clear()


        If (oRS.Length = 0) Then
            GlobalObject.SboApplication.SetStatusBarMessage("生产单，没有符合条件的记录", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Else
            If oRS.Length > 150 Then
                If GlobalObject.SboApplication.MessageBox("可能是选择条件有误，记录超过150行，显示这些记录将需很长时间，是否继续", 1, "是", "否", "") <> 1 Then
                    GoTo ExitQuery
                End If
            End If

            For i = 1 To oRS.Length
                '添加行数
                oDBDS.InsertRecord(i - 1)


                oDBDS.SetValue("DocEntry", i - 1, oRS(i - 1)(0))
                oDBDS.SetValue("ItemCode", i - 1, oRS(i - 1)(1))
                oDBDS.SetValue("Status", i - 1, oRS(i - 1)(2))
                oDBDS.SetValue("Type", i - 1, oRS(i - 1)(3))
                oDBDS.SetValue("PlannedQty", i - 1, oRS(i - 1)(4))
                oDBDS.SetValue("CmpltQty", i - 1, oRS(i - 1)(5))
                oDBDS.SetValue("RjctQty", i - 1, oRS(i - 1)(6))
                oDBDS.SetValue("PostDate", i - 1, oRS(i - 1)(7))
                oDBDS.SetValue("DueDate", i - 1, oRS(i - 1)(8))
                oDBDS.SetValue("Warehouse", i - 1, oRS(i - 1)(9))
                oDBDS.SetValue("OriginNum", i - 1, oRS(i - 1)(10))
            Next i
            '添加行数
            oMtx.LoadFromDataSource()
        End If

ExitQuery:

        Return Nothing

    End Function
    Private Function Query_PurchaseOrder(ByVal Docentry As String, ByVal oForm As SAPbouiCOM.Form) As Boolean

        Dim sSQL As String
        sSQL = "Select docentry from [@SJ_gdod1] where u_SJ_lbk7='" & Docentry & "'"

        Return Nothing

    End Function

#Region "TPLVDS_FormCreate"
    ''' <summary>
    ''' Runs only in the before phase of the menu event. The form XML is read from the embedded
    ''' resource named by docFormXml, and FormCount is passed to the creating helper.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)

            '权限
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                '非超级用户
                If PublicClass.PublicFun.Get_FormRight("MMS_TRAC", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    '状态正常
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)
                Else
                    '状态只读
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' Adds 4 to the supported-mode flags after limiting them to view mode.
                    oForm.SupportedModes += 4
                End If
            Else
                '是超级用户是走默认权限
                Call Set_FormData(oForm)
            End If


            ' The form is shown only after the mode and rights setup, so the user never sees it in
            ' its unrestricted state.
            oForm.Visible = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sets the starting state for a fresh form: pane 1 and option Item1, so by default BTN_QRY
    ''' reads the sales order number field.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)


        '读取图形化界面
        oForm.PaneLevel = 1
        oForm.Items.Item("Item1").Specific.selected = True

    End Sub
End Class
End Namespace
