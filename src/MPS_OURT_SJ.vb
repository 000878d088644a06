' Handles UI events for a SAP Business One picker form: it filters inspection lines by vendor or
' document, shows them in a grid, and copies the chosen rows into the matrix of the form that
' opened it. Choose-from-list events fill the CardCode, CardName and PDDoc user data sources. The
' DataLoad click turns those filters into a query and loads the result into the "DataTable" behind
' "Grid". The Select click gathers the keys of the selected grid rows into an SQL IN list and runs
' the query again for those keys. It then writes header and line values into the parent form's
' @SJ_OURT and @SJ_OURT1 data sources and closes itself. The parent is found through
' GlobalObject.Module_FormModuleHas, keyed by this form's UID, and the close handler removes that
' entry.
Imports SAPbouiCOM
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports Microsoft.VisualBasic.ControlChars
Namespace MMS
 Public Class MPS_OURT_SJ
    Inherits BaseForm
    ''' <summary>
    ''' Runs once per UI event on this form and branches on the event type. Every branch acts only
    ''' for specific item UIDs and before/after phases; all other events pass through with
    ''' BubbleEvent untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sql As String
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Runs only after the selection is committed. Each field is read in its own
                    ' Try, so if the chosen object lacks one column the other assignment still
                    ' happens.
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "CardCode" Then
                        Try
                            ' Passes column name "CardCode" and index 0 to
                            ' PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value; the result goes
                            ' into the user data source bound to the field.
                            oform.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oform.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "CardName" Then
                        ' Choosing from the name field sets both code and name, the same as
                        ' choosing from the code field, so the two stay paired.
                        Try
                            oform.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oform.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "PDDoc" Then
                        ' A document pick also sets the vendor from that document. PDDoc receives
                        ' DocEntry, not DocNum, because DataLoad compares PDDoc with T0.DocEntry.
                        Try
                            oform.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oform.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oform.DataSources.UserDataSources.Item("PDDoc").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "DocEntry", 0)
                        Catch ex As Exception

                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Builds an IN list. Each selected row adds a quoted item with a trailing
                        ' comma, and the closing '' makes that comma legal. Example: rows DocEntry
                        ' 5/LineId 1 and 5/LineId 3 give ('5*1','5*3','').
                        Dim asql As String = "("
                        ' Reads the edit text's displayed String rather than the user data source.
                        If Trim(oform.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请重新查询数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oform.Items.Item("Grid").Specific

                        Dim selrows As SAPbouiCOM.SelectedRows
                        selrows = oGrid.Rows.SelectedRows

                        ' Last selection index. With no selection it is -1, and the Count checks
                        ' below keep the loops from running.
                        Dim rows = selrows.Count - 1

                        If selrows.Count > 0 Then

                            ' Type "S" keys rows by DocEntry*LineId of the inspection document.
                            ' Any other type keys by the grid's "单号" column and reads from
                            ' CRMRL..shiptzd joined to OPOR.
                            If oform.DataSources.UserDataSources.Item("Type").Value = "S" Then
                                For i = 0 To rows
                                    ' GetDataTableRowIndex maps a visible row to its data table
                                    ' row; the two differ once the user sorts a column.
                                    ' ot_SelectionOrder walks rows in the order they were clicked.
                                    asql = asql + "'" + oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(selrows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) + "*" + oGrid.DataTable.GetValue("内部行编号", oGrid.GetDataTableRowIndex(selrows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) + "',"
                                Next
                                asql = asql + "'')"

                                ' Uses the same filters as the DataLoad query, narrowed to the
                                ' chosen keys. The defect quantity is the whole check quantity
                                ' when the result is 'N' and U_OUFBQty is null or 0, otherwise
                                ' U_FaiQty. Example: result N, CheckQty 10, FaiQty 2 gives 10;
                                ' result Y with FaiQty 2 gives 2.
                                sql = "select" + vbTab + "t0.DocNum as [外协送检单],  " + vbLf + _
                vbTab + vbTab + "t1.VisOrder + 1 as [行次],    " + vbLf + _
                vbTab + vbTab + "t1.U_OWORNO as [生产订单],    " + vbLf + _
                vbTab + vbTab + "isnull(t0.U_CardCode,'') as [供应商编号],    " + vbLf + _
                vbTab + vbTab + "isnull(t1.U_CardName,'')  as [供应商名称],    " + vbLf + _
                vbTab + vbTab + "t1.U_ItemCode as [物料编码],    " + vbLf + _
                vbTab + vbTab + "isnull(t2.ItemName,'') as [物料描述],    " + vbLf + _
                vbTab + vbTab + "t1.U_CheckQty as [送检数量],   " + vbLf + _
                vbTab + vbTab + "case when isnull(U_FResult,'Y') = 'N' and isnull(U_OUFBQty,0) = 0 then t1.U_CheckQty else t1.U_FaiQty end as [不合格数量],   " + vbLf + _
                vbTab + vbTab + "t1.U_WhsCode as [仓库],    " + vbLf + _
                vbTab + vbTab + "t0.U_DocDate as [送检日期],    " + vbLf + _
                vbTab + vbTab + "t1.U_DueDate as [检验日期],   " + vbLf + _
                vbTab + vbTab + "t0.DocEntry as [内部编号],    " + vbLf + _
                vbTab + vbTab + "t1.LineId as [内部行编号]    " + vbLf + _
                "from [@SJ_MMSOUCK] t0 inner join [@SJ_MMSOUCK1] t1 on t0.DocEntry = t1.DocEntry    " + vbLf + _
                vbTab + "inner join OITM t2 on t2.ItemCode = t1.U_ItemCode   " + vbLf + _
                "where t0.U_Status <> 'C'     " + vbLf + _
                vbTab + "and t1.U_IsCheck = 'Y'    " + vbLf + _
                vbTab + "and t1.U_IsCreate = 'Y'    " + vbLf + _
                vbTab + "and isnull(t1.U_IsReturn,'N') = 'N'    " + vbLf + _
                vbTab + "and ((t1.U_FaiQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_OUFBQty,0) = 0))  " + vbLf + _
                "    and cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in " + asql + vbLf + _
                "order by t0.DocEntry,t1.VisOrder "
                            Else
                                ' Builds the same IN-list shape from single "单号" values, e.g.
                                ' ('A1','A2','').
                                For i = 0 To rows
                                    asql = asql + "'" + oGrid.DataTable.GetValue("单号", oGrid.GetDataTableRowIndex(selrows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) + "',"
                                Next
                                asql = asql + "'')"
                                sql = " select 'WBO' 数据类型, Isnull(t1.PONUM,'') 采购单号, Isnull(t1.LineNum,'') 行号," & _
                               "Isnull(t1.ItemCode,'') 产品代码, Isnull(t1.ItemName,'') 名称型号,Isnull(t1.SQty,0) 待送检数量," & _
                               "Isnull(t1.UM,'') 单位, Isnull(t1.ID,'') 单号, Isnull(t1.shipId,'') 送货通知单,Isnull( t2.CardCode,'') 供应商代码, Isnull(t2.CardName,'') 供应商名称 " & _
                               "from CRMRL..shiptzd t1 left join OPOR t2 on t1.PONUM = t2.DocEntry " & _
                               "where t1.ID in   " + asql
                            End If

                            Dim matrlist As DataRow()
                            ' Runs the query over Connection through
                            ' PublicClass.PublicFun.Get_DataRow and returns the rows as a DataRow
                            ' array.
                            matrlist = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")

                            Dim matrixform As SAPbouiCOM.Form
                            ' The target is the form registered for this picker's UID. If no entry
                            ' exists, the lookup throws and the outer Catch reports it.
                            matrixform = SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            ' Freezing stops redraws while many rows are written. The Catch and
                            ' the line after the Try both unfreeze.
                            matrixform.Freeze(True)
                            Dim matrix As SAPbouiCOM.Matrix
                            matrix = matrixform.Items.Item("Mat1").Specific
                            ' Clearing the matrix and the line data source replaces the parent's
                            ' earlier lines instead of appending to them. If the query returns no
                            ' rows, the parent is left with no lines.
                            matrix.Clear()
                            Dim sSql As String
                            sSql = ""
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                            Dim oDBDataSourceM As SAPbouiCOM.DBDataSource
                            oDBDataSource = matrixform.DataSources.DBDataSources.Item("@SJ_OURT1")
                            oDBDataSourceM = matrixform.DataSources.DBDataSources.Item("@SJ_OURT")
                            oDBDataSource.Clear()

                            Try
                                If matrlist.Length > 0 Then
                                    ' Header vendor values come from this form's data sources, not
                                    ' from the returned rows.
                                    oDBDataSourceM.SetValue("U_CardCode", 0, Trim(oform.DataSources.UserDataSources.Item("CardCode").Value))
                                    oDBDataSourceM.SetValue("U_CardName", 0, Trim(oform.DataSources.UserDataSources.Item("CardName").Value))
                                    If Trim(oform.DataSources.UserDataSources.Item("CardCode").Value) <> "" Then
                                        ' Single quotes in the code are doubled before being
                                        ' embedded in the SQL literal.
                                        sSql = "SELECT GroupCode FROM OCRD " & " WHERE CardCode = '" & Replace(Trim(oform.DataSources.UserDataSources.Item("CardCode").Value), "'", "''") & "' "
                                        ' The RecordSet field receives the lookup rows. Only the
                                        ' first column of the first row is used, as the vendor's
                                        ' group.
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                        If RecordSet.Length > 0 Then
                                            oDBDataSourceM.SetValue("U_CadsGroup", 0, Trim(RecordSet(0).Item(0)))
                                        End If
                                    End If
                                    For i = 0 To matrlist.Length - 1
                                        ' After Clear the source is empty, so inserting at i for i
                                        ' = 0, 1, … appends rows in query order.
                                        oDBDataSource.InsertRecord(i)
                                        oDBDataSource.SetValue("U_PchkDoc", i, Trim(matrlist(i).Item("外协送检单")))
                                        ' Stores LineId, not the visible row number, so each line
                                        ' stays tied to its exact source line.
                                        oDBDataSource.SetValue("U_PchkLine", i, Trim(matrlist(i).Item("内部行编号")))
                                        oDBDataSource.SetValue("U_PurDoc", i, Trim(matrlist(i).Item("生产订单")))
                                        oDBDataSource.SetValue("U_ItemCode", i, Trim(matrlist(i).Item("物料编码")))
                                        oDBDataSource.SetValue("U_ItemName", i, Trim(matrlist(i).Item("物料描述")))
                                        oDBDataSource.SetValue("U_ChkQty", i, Trim(matrlist(i).Item("送检数量")))
                                        ' The defect quantity seeds both U_LQty and U_OutQty, so
                                        ' the outgoing quantity starts equal to the defect
                                        ' quantity.
                                        oDBDataSource.SetValue("U_LQty", i, Trim(matrlist(i).Item("不合格数量")))
                                        oDBDataSource.SetValue("U_OutQty", i, Trim(matrlist(i).Item("不合格数量")))
                                        oDBDataSource.SetValue("U_FWhsCode", i, Trim(matrlist(i).Item("仓库")))
                                        oDBDataSource.SetValue("U_CardCode", i, Trim(matrlist(i).Item("供应商编号")))
                                        oDBDataSource.SetValue("U_CardName", i, Trim(matrlist(i).Item("供应商名称")))
                                    Next
                                    ' Pushes the data source rows into the matrix; without this
                                    ' the matrix stays blank even though the values are set.
                                    matrix.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                ' Shows the error and carries on, so this form still closes
                                ' afterwards.
                                matrixform.Freeze(False)
                                SboApplication.MessageBox(ex.Message, 1, "Ok")
                            End Try
                            matrixform.Freeze(False)
                            ' Closing raises FORM_CLOSE, whose before-action branch removes this
                            ' form's registry entries.
                            oform.Close()
                        ElseIf selrows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If



                    End If
                    ' Loads the grid from the entered filters. The Select branch above needs the
                    ' rows this produces.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim matrixlist As DataRow()
                        Dim sCondition As String = ""

                        ' At least one of vendor code or document number must be filled in.
                        If Trim(oform.Items.Item("CardCode").Specific.String) = "" AndAlso Trim(oform.Items.Item("PDDoc").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请录入要查询的客户编码或采购订单编号！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Each filter fragment begins with AND and is appended after the fixed
                        ' WHERE clause. With both filled in, the result is "AND T0.U_CardCode =
                        ' 'V1'AND T0.DocEntry = '12'".
                        If Trim(oform.Items.Item("CardCode").Specific.String) <> "" Then
                            sCondition = "AND T0.U_CardCode = '" + Replace(Trim(oform.Items.Item("CardCode").Specific.String), "'", "''") + "'"
                        End If
                        If Trim(oform.Items.Item("PDDoc").Specific.String) <> "" Then
                            sCondition &= "AND T0.DocEntry = '" + Replace(Trim(oform.Items.Item("PDDoc").Specific.String), "'", "''") + "'"
                        End If

                        ' Shows header status not 'C', lines checked, created and not returned,
                        ' and lines either with a positive U_FaiQty under result Y or with result
                        ' N and no U_OUFBQty.
                        sql = "select" + vbTab + "t0.DocNum as [外协送检单],  " + vbLf + _
                vbTab + vbTab + "t1.VisOrder + 1 as [行次],    " + vbLf + _
                vbTab + vbTab + "t1.U_OWORNO as [生产订单],    " + vbLf + _
                vbTab + vbTab + "t1.U_ItemCode as [物料编码],    " + vbLf + _
                vbTab + vbTab + "isnull(t2.ItemName,'') as [物料描述],    " + vbLf + _
                vbTab + vbTab + "case when isnull(U_FResult,'Y') = 'N' and isnull(U_OUFBQty,0) = 0 then t1.U_CheckQty else t1.U_FaiQty end as [不合格数量],   " + vbLf + _
                vbTab + vbTab + "t1.U_WhsCode as [仓库],    " + vbLf + _
                vbTab + vbTab + "t0.U_DocDate as [送检日期],    " + vbLf + _
                vbTab + vbTab + "t1.U_DueDate as [检验日期],   " + vbLf + _
                vbTab + vbTab + "t0.DocEntry as [内部编号],    " + vbLf + _
                vbTab + vbTab + "t1.LineId as [内部行编号]    " + vbLf + _
                "from [@SJ_MMSOUCK] t0 inner join [@SJ_MMSOUCK1] t1 on t0.DocEntry = t1.DocEntry    " + vbLf + _
                vbTab + "inner join OITM t2 on t2.ItemCode = t1.U_ItemCode   " + vbLf + _
                "where t0.U_Status <> 'C'     " + vbLf + _
                vbTab + "and t1.U_IsCheck = 'Y'    " + vbLf + _
                vbTab + "and t1.U_IsCreate = 'Y'    " + vbLf + _
                vbTab + "and isnull(t1.U_IsReturn,'N') = 'N'    " + vbLf + _
                vbTab + "and ((t1.U_FaiQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_OUFBQty,0) = 0))    " + vbLf + _
                sCondition + vbLf + _
                "order by t0.DocEntry,t1.VisOrder "
                        ' This first run only tests whether any rows exist. The grid itself is
                        ' filled by running the same SQL in the form's DataTable.
                        matrixlist = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                        If matrixlist.Length > 0 Then
                            Try
                                oform.Freeze(True)
                                oGrid = oform.Items.Item("Grid").Specific
                                Dim oTable As SAPbouiCOM.DataTable
                                oTable = oform.DataSources.DataTables.Item("DataTable")
                                ' Runs the query in data table index 0 but binds "DataTable" by
                                ' name, so "DataTable" has to be the form's first data table.
                                oform.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                                oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                                ' Columns are read-only but sortable. Sorting is why Select maps
                                ' rows through GetDataTableRowIndex.
                                For j As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(j).Editable = False
                                    oGrid.Columns.Item(j).TitleObject.Sortable = True
                                Next
                                ' The key columns are hidden but stay in the DataTable, where the
                                ' Select branch reads them.
                                oGrid.Columns.Item("内部编号").Visible = False
                                oGrid.Columns.Item("内部行编号").Visible = False

                            Catch ex As Exception

                            Finally
                                ' Finally unfreezes the form even when grid setup throws.
                                oform.Freeze(False)
                            End Try

                        Else
                            ' With no rows, the grid's table is cleared so stale rows from an
                            ' earlier load cannot be selected.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oform.Items.Item("Grid").Specific
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the close, while the UID is still registered. Form_ModuleHas is
                    ' keyed by the parent form UID stored in Module_FormModuleHas, so that entry
                    ' is removed first, while the mapping still exists.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Any exception not caught inside a branch is shown in full in the status bar, and
            ' BubbleEvent is left as it was.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    ''' <summary>
    ''' Menu events are accepted without handling, and BubbleEvent is left unchanged.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    End Class
End Namespace
