' Lists open purchase-order lines that still have unallocated quantity, lets the user tick rows
' and enter a requested date and quantity, and records each ticked row as an allocation in the
' user tables @SJ_ORDR (one header per PO line) and @SJ_ORDR1 (one row per allocation). ItemEvent
' sends clicks on the Find button to Find_data_ and clicks on the Lock button to Lock. Lock writes
' the ticked rows one at a time and then calls Find_data_ so the grid is rebuilt from the
' database. The shared state is the form's grid bound to the "DataTable" data table: Find_data_
' fills it, and Lock reads it by the column aliases that query defines, so Lock only works after a
' search has bound the grid. MenuEvent_FormCreate builds the form from an embedded XML resource
' and limits its modes by the user's rights.
Imports System.Xml
Imports System.Globalization
Namespace MMS
Public Class SJ_ORDRL : Inherits BaseForm

    ''' <summary>
    ''' Builds one SQL filter from eight header fields and binds the result to the grid. Each
    ''' non-empty field appends its own AND clause, and single quotes are doubled first. For
    ''' example, ItemCode A'1 becomes "And t1.ItemCode like '%A''1%'". When every field is empty,
    ''' all open lines with unallocated quantity are listed.
    ''' </summary>
    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        Dim searchsql As String = ""
        Dim cdt() As DataRow
        Dim oGrid As SAPbouiCOM.Grid
        Dim oDS_PO As SAPbouiCOM.DBDataSource

        Dim strSQL As String = ""

        ' The fields are read late-bound through Specific.string, so each of these item UIDs must
        ' exist on the form and hold a text control, or this line throws.
        Dim PO As String = oForm.Items.Item("PO").Specific.string.trim
        Dim ItemGG As String = oForm.Items.Item("ItemGG").Specific.string.trim
        Dim ItemCode As String = oForm.Items.Item("ItemCode").Specific.string.trim
        Dim ItemName As String = oForm.Items.Item("ItemName").Specific.string.trim
        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.string.trim
        Dim CardName As String = oForm.Items.Item("CardName").Specific.string.trim
        Dim StaDate As String = oForm.Items.Item("StaDate").Specific.string.trim
        Dim EndDate As String = oForm.Items.Item("EndDate").Specific.string.trim


        ' PO is matched exactly against DocEntry, while the item, spec and business-partner fields
        ' below are substring LIKE matches.
        If PO <> "" Then
            searchsql = searchsql & " and  t0.DocEntry = '" & PO.Replace("'", "''") & "'  "
        End If

        If ItemGG <> "" Then
            searchsql = searchsql & " And t2.U_ItemGG like '%" & ItemGG.Replace("'", "''") & "%'  "
        End If

        If ItemCode <> "" Then
            searchsql = searchsql & " And t1.ItemCode like '%" & ItemCode.Replace("'", "''") & "%'  "
        End If

        If ItemName <> "" Then
            searchsql = searchsql & " And t1.Dscription like '%" & ItemName.Replace("'", "''") & "%'  "
        End If

        If CardCode <> "" Then
            searchsql = searchsql & " And t0.CardCode like '%" & CardCode.Replace("'", "''") & "%'  "
        End If
        If CardName <> "" Then
            searchsql = searchsql & " And t0.CardName like '%" & CardName.Replace("'", "''") & "%'  "
        End If
        ' The date texts are inserted into the SQL as typed, so the server's conversion of that
        ' text decides which DocDate values fall inside the range.
        If StaDate <> "" Then
            searchsql = searchsql & " and  t0.DocDate >= '" & StaDate.Replace("'", "''") & "'  "
        End If
        If EndDate <> "" Then
            searchsql = searchsql & " and  t0.DocDate <='" & EndDate.Replace("'", "''") & "'  "
        End If

        ' The WHERE conditions on t1 drop PO headers that have no matching line, and only open
        ' lines (LineStatus 'O') with Quantity minus U_FPQty above zero remain. For example,
        ' Quantity 100 and U_FPQty 30 give 未分配数量 70, and 本次分配数量 starts at the same 70. 本次要求交期
        ' starts as the line's ShipDate, and 选择 starts as an empty string.
        strSQL = "	select '' 选择,t0.DocEntry 采购单号,t1.LineNum 行,t0.CardCode 供应商编码,t0.CardName 供应商名称,t0.DocDate 订单日期,
	                        t1.ItemCode 物料代码,t1.Dscription 物料描述,t2.U_ItemGG 规格,t2.BuyUnitMsr 采购单位,t2.InvntryUom 库存单位,
	                        t1.ShipDate 采购订单交期,t1.Quantity 订单数量,t1.Quantity-isnull(t1.U_FPQty,0) 未分配数量,t1.ShipDate 本次要求交期,
	                        t1.Quantity-isnull(t1.U_FPQty,0) 本次分配数量,'' 备注
                        from OPOR t0 left join POR1 t1 on t0.DocEntry=t1.DocEntry
                        left join OITM t2 on t1.ItemCode=t2.ItemCode
                        where t1.LineStatus='O' and t1.Quantity-isnull(t1.U_FPQty,0)>0  " & searchsql & " order by t1.DocEntry,t1.LineNum "
        ' This first run of the query only decides whether any rows exist. The grid is then filled
        ' by running the same SQL a second time through ExecuteQuery.
        cdt = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

        If cdt.Length > 0 Then
            ' Freeze stops redrawing while the columns are reconfigured and is released after the
            ' last column setting.
            oForm.Freeze(True)
            oGrid = oForm.Items.Item("Grid").Specific
            oDS_PO = oForm.DataSources.DataTables.Item("DataTable")

            ' ExecuteQuery rebuilds the data table's columns from the query's aliases, which is
            ' why every column below, and every GetValue in Lock, is addressed by those aliases.
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

            oGrid.Columns.Item(0).Editable = True

            ' As a checkbox, the column holds "Y" when ticked, which is the value Lock tests and
            ' the one it resets to "N".
            oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox

            oGrid.Columns.Item("采购单号").LinkedObjectType = "22"
            oGrid.Columns.Item("供应商编码").LinkedObjectType = "2"
            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"

            ' Every column except 选择, 本次要求交期 and 本次分配数量 is set read-only here. Those three are the
            ' inputs Lock reads.
            oGrid.Columns.Item("采购单号").Editable = False
            oGrid.Columns.Item("行").Editable = False
            oGrid.Columns.Item("供应商编码").Editable = False
            oGrid.Columns.Item("供应商名称").Editable = False
            oGrid.Columns.Item("订单日期").Editable = False
            oGrid.Columns.Item("物料代码").Editable = False
            oGrid.Columns.Item("物料描述").Editable = False
            oGrid.Columns.Item("规格").Editable = False
            oGrid.Columns.Item("采购单位").Editable = False
            oGrid.Columns.Item("库存单位").Editable = False
            oGrid.Columns.Item("采购订单交期").Editable = False
            oGrid.Columns.Item("订单数量").Editable = False
            oGrid.Columns.Item("未分配数量").Editable = False
            oGrid.Columns.Item("备注").Editable = False
            oForm.Freeze(False)
        Else
            ' With no rows, the table is cleared so rows from an earlier search do not stay
            ' visible, and a later Lock then loops over nothing.
            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            oGrid = oForm.Items.Item("Grid").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.DataTable.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Checks and writes the ticked rows in grid order. The first ticked row that fails a check
    ''' stops the whole method with a status-bar message. A row that passes gets its allocation
    ''' line, together with the matching POR1 update, sent as one batch before the next row is
    ''' examined.
    ''' </summary>
    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)
        Dim strsql As String = ""
        Dim strsql_Item As String = ""
        Dim strsql_Check As String = ""
        Dim dr_Item() As DataRow
        Dim dr_Check() As DataRow
        Dim docnum As String = ""
        Dim objectid As String = ""
        ' The server date is fetched once and stored as U_Date on every header created during this
        ' click.
        Dim NowDate As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim UserName As String = GlobalObject.SboApplication.Company.UserName

        Dim oGrid As SAPbouiCOM.Grid
        Dim bCheck As Boolean = True
        oGrid = oForm.Items.Item("Grid").Specific
        ' Unticked rows fail every condition below and are skipped.
        For i As Integer = 0 To oGrid.Rows.Count - 1 Step +1

            ' These two columns are read as Double, fractions kept, for the over-allocation check.
            Dim UnRequestQty As Double = Trim(oGrid.DataTable.GetValue("未分配数量", i))
            Dim RequestQty As Double = Trim(oGrid.DataTable.GetValue("本次分配数量", i))

            ' The row number in the message is i + 1, so the first grid row is reported as row 1.
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("本次要求交期", i)) = "" Then
                bCheck = False
                GlobalObject.SboApplication.SetStatusBarMessage("第" & i + 1 & "行的采购订单【" & Trim(oGrid.DataTable.GetValue("采购单号", i)) & "】-行【" & Trim(oGrid.DataTable.GetValue("行", i)) & "】请填写本次要求交期!", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                ' Exit Sub returns without refreshing the grid. Rows already written earlier in
                ' this loop stay saved and are no longer selected, so the next click skips them.
                Exit Sub
            End If
            ' An empty or zero 本次分配数量 on a ticked row is rejected here, before any write for that
            ' row.
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And (Trim(oGrid.DataTable.GetValue("本次分配数量", i)) = "" Or oGrid.DataTable.GetValue("本次分配数量", i) = 0) Then
                bCheck = False
                GlobalObject.SboApplication.SetStatusBarMessage("第" & i + 1 & "行的采购订单【" & Trim(oGrid.DataTable.GetValue("采购单号", i)) & "】-行【" & Trim(oGrid.DataTable.GetValue("行", i)) & "】请填写本次分配数量!", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            ' Example: with 未分配数量 70, entering 80 is rejected and entering 70 is accepted, which
            ' uses up the line.
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And RequestQty > 0 And RequestQty > UnRequestQty Then
                bCheck = False
                GlobalObject.SboApplication.SetStatusBarMessage("第" & i + 1 & "行的采购订单【" & Trim(oGrid.DataTable.GetValue("采购单号", i)) & "】-行【" & Trim(oGrid.DataTable.GetValue("行", i)) & "】本次分配数量大于未分配数量!", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            ' A ticked row only reaches this point after passing the three checks above, so this
            ' condition holds for it.
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("本次要求交期", i)) <> "" And oGrid.DataTable.GetValue("本次分配数量", i) <> 0 Then

                ' Each PO line has at most one header, looked up by U_DocEntry and U_LineID. If a
                ' header exists, a line is appended to it; otherwise a header and its first line
                ' are created together.
                strsql_Item = "select DocNum from [@SJ_ORDR] where U_DocEntry = '" & Trim(oGrid.DataTable.GetValue("采购单号", i)).Replace("'", "''") & "' and U_LineID = '" & Trim(oGrid.DataTable.GetValue("行", i)).Replace("'", "''") & "' "

                dr_Item = PublicClass.PublicFun.Get_DataRow(strsql_Item, GlobalObject.Connection, "")

                If dr_Item.Length > 0 Then
                    docnum = dr_Item(0).Item(0)
                    ' The header's DocNum is used as the DocEntry of its lines. This matches
                    ' because headers are inserted with the same value in DocEntry and DocNum.
                    strsql_Check = "select max(LineId) from [@SJ_ORDR1] t0 where t0.DocEntry=" & docnum & " "
                    dr_Check = PublicClass.PublicFun.Get_DataRow(strsql_Check, GlobalObject.Connection, "")
                    If dr_Check.Length > 0 Then
                        objectid = dr_Check(0).Item(0)
                    End If
                    ' The new LineId and VisOrder are computed in SQL as the current maximum plus
                    ' one; a maximum of 3 gives 4. U_ShipDate takes the requested date, and
                    ' U_DocDate takes the PO line's own delivery date.
                    strsql = "INSERT INTO [dbo].[@SJ_ORDR1]
                                       ([DocEntry]
                                       ,[LineId]
                                       ,[VisOrder]
                                       ,[Object]
                                       ,[U_Qty]
                                       ,[U_ShipDate]
                                       ,[U_DocDate]
                                       ,[U_desc])
                                 VALUES
                                        (" & docnum & "
                                        ," & objectid & "+1
                                        ," & objectid & "+1
                                        ,'SJ_ORDR'
                                        ,'" & Trim(oGrid.DataTable.GetValue("本次分配数量", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("本次要求交期", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("采购订单交期", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("备注", i)).Replace("'", "''") & "')"
                Else
                    ' The new header key is the current maximum DocEntry plus one, with isnull
                    ' turning an empty table into 0, so the first header ever written gets 1.
                    strsql_Check = "select isnull(max(DocEntry),0) from [@SJ_ORDR] "
                    dr_Check = PublicClass.PublicFun.Get_DataRow(strsql_Check, GlobalObject.Connection, "")
                    If dr_Check.Length > 0 Then
                        docnum = dr_Check(0).Item(0)
                    End If
                    ' The header stores the full order quantity as U_Qty, while the allocated
                    ' amount goes into the first @SJ_ORDR1 line, whose LineId is fixed at 1.
                    strsql = "INSERT INTO [dbo].[@SJ_ORDR]
                                        ([DocEntry]
                                       ,[DocNum]
                                       ,[Object]
                                       --,[UserSign]
                                       ,[Status]
                                       ,[U_DocEntry]
                                       ,[U_LineID]
                                       ,[U_CardCode]
                                       ,[U_CardName]
                                       ,[U_DocDate]
                                       ,[U_Date]
                                       ,[U_User]
                                       ,[U_ItemCode]
                                       ,[U_ItemName]
                                       ,[U_Qty]
                                       ,[U_ShipDate])
                                 VALUES
                                       (" & docnum & "+1
                                        ," & docnum & "+1
                                        ,'SJ_ORDR','O'
                                        ,'" & Trim(oGrid.DataTable.GetValue("采购单号", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("行", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("供应商编码", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("供应商名称", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("订单日期", i)).Replace("'", "''") & "'
                                        ,'" & NowDate & "'
                                        ,'" & UserName.Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("物料代码", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("物料描述", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("订单数量", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("采购订单交期", i)).Replace("'", "''") & "')
                                        
                            INSERT INTO [dbo].[@SJ_ORDR1]
                                       ([DocEntry]
                                       ,[LineId]
                                       ,[VisOrder]
                                       ,[Object]
                                       ,[U_Qty]
                                       ,[U_ShipDate]
                                       ,[U_DocDate]
                                       ,[U_desc])
                                 VALUES
                                        (" & docnum & "+1
                                        ,1
                                        ,1
                                        ,'SJ_ORDR'
                                        ,'" & Trim(oGrid.DataTable.GetValue("本次分配数量", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("本次要求交期", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("采购订单交期", i)).Replace("'", "''") & "'
                                        ,'" & Trim(oGrid.DataTable.GetValue("备注", i)).Replace("'", "''") & "')"
                End If
                ' The invariant-culture text keeps a "." decimal separator in the SQL whatever the
                ' client locale. Example: U_FPQty 30 plus an allocation of 20 gives 50. The next
                ' search then shows Quantity minus 50, and the line drops out once U_FPQty reaches
                ' Quantity.
                strsql = strsql & " update POR1 set U_FPQty=isnull(U_FPQty,0)+" & CDec(oGrid.DataTable.GetValue("本次分配数量", i)).ToString(CultureInfo.InvariantCulture) & "
                                where DocEntry=" & CInt(oGrid.DataTable.GetValue("采购单号", i)).ToString(CultureInfo.InvariantCulture) & " and LineNum=" & CInt(oGrid.DataTable.GetValue("行", i)).ToString(CultureInfo.InvariantCulture) & ""
                strsql = strsql & " delete [@SJ_ORDR1] where DocEntry=" & docnum & " and Isnull(U_Qty,0) = 0 "
                ' The inserts, the POR1 update and the delete go to the server as one batch per
                ' selected row. Each row is written before the next row is checked, and is then
                ' deselected so a later click does not write it again.
                PublicClass.PublicFun.Get_DataRow(strsql, GlobalObject.Connection, "")
                oGrid.DataTable.SetValue("选择", i, "N")
            End If
        Next
        If bCheck Then
            GlobalObject.SboApplication.MessageBox("交期确认完毕!", 1, "Ok", "", "")
        End If

        ' The search runs again with the same header fields, so the grid shows the reduced
        ' unallocated amounts, and any edits on rows that were not written are replaced by the
        ' query's defaults.
        Find_data_(oForm)


    End Sub

    ''' <summary>
    ''' Only CLICK events after the action (BeforeAction False) on the Find and Lock items are
    ''' handled. Any exception, including a failing SQL batch inside Lock, is shown in the status
    ''' bar instead of leaving the handler.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form

        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Find_data_(oForm)
                        ElseIf pVal.ItemUID = "Lock" Then
                            Lock(oForm)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' No menu events are handled for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    ''' <summary>
    ''' Runs only on the before-action pass. It loads the form layout from the embedded resource
    ''' named by docFormXml and then sets its modes. Super users keep the modes defined in the form
    ''' XML. Other users get every mode if their right for SJ_ORDRL is "F", and otherwise get OK
    ''' mode with only View and Find allowed.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oxmldoc As New XmlDocument

        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("SJ_ORDRL", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The += adds the Find flag to the View flag, so both modes stay allowed.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            End If
            oForm.Visible = True
        End If
    End Sub
End Class
End Namespace
