' Lists open lines of the [@SJ_MMS800h]/[@SJ_MMS800R] document that still have quantity left to
' fill, shows them in a grid, and lets the user close checked lines. Clicking DataLoad runs
' Find_data_ with the optional DocEntry and posting-date filters. Clicking Lock sets U_fqty equal
' to U_PlannedQty for each checked row and then calls Find_data_ again. Those lines then have zero
' remaining quantity, so the refresh no longer shows them. MenuEvent_FormCreate builds the form
' from an embedded XML resource and limits its modes for non-superusers by form right.
Imports System.Reflection
Imports System.Xml

Namespace MMS
Public Class MRP_PRCE
    Inherits BaseForm
    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        ' The clause starts with a trailing "and", and each optional filter appends a condition
        ' that also ends in "and". The literal "1 = 1" appended later closes the chain, so any mix
        ' of empty and filled filters still yields valid SQL.
        Dim SQLStr As String = " where ISNULL(t1.U_SJ_Lot,'')<>'Y' and  "
        Dim oDataRows As DataRow()
        Dim DocEntry As String = oForm.Items.Item("DocEntry").Specific.string
        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string
        Dim ToDate As String = oForm.Items.Item("ToDate").Specific.string
        If DocEntry <> "" Then
            SQLStr = SQLStr & "  t0.DocEntry= '" & Replace(DocEntry, "'", "''") & "' and "
        End If
        If FrDate <> "" Then
            SQLStr = SQLStr & " t1.U_PostDate >= '" & Replace(FrDate, "'", "''") & "' and "
        End If
        If ToDate <> "" Then
            SQLStr = SQLStr & " t1.U_PostDate <='" & Replace(ToDate, "'", "''") & "' and "
        End If
        ' Remaining quantity is planned minus filled, with a null U_fqty counted as 0. For
        ' example, planned 100 and U_fqty 40 shows 60, while planned 100 and U_fqty 100 is
        ' excluded. The header status must be 'Y' and the line's U_SJ_Lot must not be 'Y'.
        SQLStr = SQLStr & " 1 = 1 and ISNULL(t0.u_status,'') = 'Y' and t1.U_PlannedQty - isnull(u_fqty,0) > 0  order by t0.DocEntry, t1.LineId,t1.U_ItemCode "
        ' The Chinese aliases become the grid's column titles and are the exact names that Lock
        ' and the column setup below look up, so renaming an alias means changing those lookups
        ' too.
        SQLStr = "select ''  选择, t0.DocEntry 采购引用编号, t1.LineId 行号, t1.U_Project 项目编号,t1.U_ItemCode 物料号,t1.U_ItemName 物料名称,  t1.U_PlannedQty  - isnull(u_fqty,0) 数量,t1.U_InvntryUom  单位,t1.U_PostDate  最迟下单日期,t1.U_QCDate QC检验日期,t1.U_DueDate  最迟上线日期," & vbLf &
            "  t1.U_CardCode 供应商代码,t1.U_CardName 供应商名称, t1.U_SaleDoc 销售订单,t1.U_PrdDoc 生产订单,Isnull(t4.Code,'')  业务员代码,Isnull(t4.Name,'') 业务员名称" & vbLf &
            "from [@SJ_MMS800h] t0 left join [@SJ_MMS800R] t1 " & vbLf &
            "on t0.DocEntry=t1.DocEntry left join OITM t2 on t1.U_ItemCode=t2.ItemCode " & vbLf &
            "  left join [@SJ_SLPC] t4 on t2.U_SlpCode = t4.Code " & vbLf &
            "   " & vbLf & SQLStr
        ' This run through Get_DataRow only decides whether any rows exist; the grid then executes
        ' the same SQL again through its own DataTable.
        oDataRows = PublicClass.PublicFun.Get_DataRow(SQLStr, Connection, "")
        If oDataRows.Length > 0 Then
            Dim oGrid As SAPbouiCOM.Grid
            Dim oDt As SAPbouiCOM.DataTable
            oForm.Freeze(True)
            oGrid = oForm.Items.Item("Grid").Specific
            oDt = oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SQLStr)
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            CType(oGrid.Columns.Item("物料号"), Object).LinkedObjectType = "4"
            ' The empty-string first column is turned into a checkbox, and Lock treats a value of
            ' "Y" as checked.
            oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            Call PublicClass.PublicFun.Set_GirdLinkedButtom(oGrid, Connection)
            ' The loop starts at 1, so column 0 (the checkbox) stays editable while every other
            ' column becomes read-only and sortable.
            For i As Integer = 1 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).TitleObject.Sortable = True
                oGrid.Columns.Item(i).Editable = False
            Next
            oForm.Freeze(False)
        Else
            ' With no matching rows, the grid is cleared so results from an earlier search do not
            ' stay on screen.
            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = oForm.Items.Item("Grid").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.DataTable.Clear()
        End If
    End Sub
    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)
        Dim oGrid As SAPbouiCOM.Grid
        Dim SqlStr As String = ""
        Dim oDataRows As DataRow()
        oGrid = oForm.Items.Item("Grid").Specific
        ' Each grid row index is used directly as the DataTable row index when reading the
        ' checkbox and key columns.
        For i As Integer = 0 To oGrid.Rows.Count - 1
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                ' Making U_fqty equal to U_PlannedQty drives the remaining quantity to zero. The
                ' line is identified by the document number and line number shown in the grid.
                SqlStr = " update [@SJ_MMS800R] set U_fqty = U_PlannedQty where DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("采购引用编号", i)), "'", "''") & "' and LineId = '" & Replace(Trim(oGrid.DataTable.GetValue("行号", i)), "'", "''") & "'  "
                oDataRows = PublicClass.PublicFun.Get_DataRow(SqlStr, Connection, "")
            End If
        Next
        ' The completion message and the refresh run even when no row was checked.
        SboApplication.MessageBox("关闭完毕!", 1, "Ok", "", "")
        Call Find_data_(oForm)
    End Sub
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Both buttons act only in the after-action phase of the click.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "DataLoad" Then
                            Call Find_data_(oForm)
                        ElseIf pVal.ItemUID = "Lock" Then
                            Lock(oForm)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception from either handler is shown in full in the status bar instead of
            ' propagating.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim objXML As XmlDocument
        objXML = New XmlDocument
        ' The form is created and shown during the before-action phase of the menu event.
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            ' Superusers keep the form's default modes. Other users with right "F" get all modes,
            ' and any other right value opens the form in OK mode with only add and find allowed.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MRP_PRCE", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Add
                    ' Adding the enum values combines the add and find flags.
                    oForm.SupportedModes = oForm.SupportedModes + SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            End If
            oForm.Visible = True
        End If
    End Sub
End Class
End Namespace
