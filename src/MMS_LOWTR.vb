' Handles events for a picker form whose grid lists lines of open orders (U_Status 'N', U_OmType
' 'B') and copies the chosen lines into a matrix on the form that opened it. DataLoad fills the
' grid from [@SJ_SFXD] and [@SJ_SFXD1]. Select re-queries the picked lines by order and line
' number, closes the picker and writes one row per result line into matrix "23" of the parent. The
' parent is found through Module_FormModuleHas. Closing the picker removes the entry pair in
' Module_FormModuleHas and Form_ModuleHas, which stops the parent from being blocked.
Namespace MMS
Public Class MMS_LOWTR
    Inherits BaseForm
    Sub New()
    End Sub

    ''' <summary>
    ''' The whole Select Case runs inside one Try, so any exception from a branch ends up as a
    ''' status bar message.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm, oFormT As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific
                    ' After a grid link arrow has opened the linked document, FormCount is raised;
                    ' the forms that open pickers pass this same counter to FormCreate.
                    If pVal.BeforeAction = False Then

                        FormCount = FormCount + 1

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim strLines As String = "("
                        Dim i As Integer
                        Dim strsql As String = ""
                        Dim strSql1 As String = ""

                        Dim odtH As System.Data.DataRow()
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim iCount As Integer
                        Dim oSelectedRows As SAPbouiCOM.SelectedRows
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim strLine As String = "("
                        Dim aSql As String

                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelectedRows = oGrid.Rows.SelectedRows
                        If oSelectedRows.Count > 0 Then
                            For i = 0 To oSelectedRows.Count - 1
                                strLines = strLines + "'" + Replace(CType(oGrid.DataTable.GetValue("订单编号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String), "'", "''") + "*" + Replace(CType(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String), "'", "''") + "',"
                            Next
                            strLines = strLines + "'')"


                            ' The key is rebuilt in SQL as cast(DocEntry)+'*'+cast(LineId) so it
                            ' can match the list. 数量 is the open quantity with NULL counted as 0,
                            ' e.g. U_Quantity 10 and U_ComQty 4 give 6. The status and type
                            ' filters are applied again, so a line that changed since loading is
                            ' dropped.
                            aSql = "select distinct  t0.DocEntry 订单编号,t1.U_ProtCode 代码,t1.U_ProtName 描述,isnull(t1.U_Quantity,0)-isnull(t1.U_ComQty,0) 数量,t1.U_WareCode 仓库,t2.DecreasAc  科目代码 ,t1.DocEntry 单号,t1.LineId 行号,t0.Object 类型,t0.U_WCardCode 外协商编码,t0.U_WCardName 外协商名称" + vbLf _
             + "from [@SJ_SFXD] t0 left join [@SJ_SFXD1] t1 On t0.DocEntry=t1.DocEntry left join OWHS t2 On t1.U_WareCode=t2.WhsCode" + vbLf _
             + "where t0.U_Status='N' and t0.U_OmType='B'" _
             + " and cast(t0.DocEntry as nvarchar(10))+'*'+ cast(t1.LineId as nvarchar(10)) in " + strLines

                            odtH = PublicClass.PublicFun.Get_DataRow(aSql, Connection, "")
                            ' The parent must be resolved before oForm.Close(), because closing
                            ' the picker runs the FORM_CLOSE branch below, which removes this
                            ' form's entry from Module_FormModuleHas.
                            oFormT = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            oMatrix = oFormT.Items.Item("23").Specific
                            ' Existing lines in the target matrix are discarded, so Select
                            ' replaces the matrix contents rather than appending to them.
                            oMatrix.Clear()

                            oForm.Close()

                            ' Freeze stops redraw while rows are filled. Freeze(False) sits after
                            ' the inner Try, so it runs whether filling succeeds or fails.
                            oFormT.Freeze(True)
                            Try
                                If odtH.Length > 0 Then
                                    For iCount = 0 To odtH.Length - 1
                                        ' Each result appends one row at the end. Because the
                                        ' matrix was cleared, row iCount + 1 is the row just
                                        ' added, since matrix rows count from 1.
                                        oMatrix.AddRow(1, -1)
                                        ' A failure writing column 1 is swallowed, so the
                                        ' remaining columns of that row are still filled.
                                        Try
                                            oMatrix.Columns.Item("1").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("代码")), "", odtH(iCount).Item("代码"))
                                        Catch ex1 As Exception
                                        End Try
                                        oMatrix.Columns.Item("10").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("数量")), "", odtH(iCount).Item("数量"))

                                        ' The U_Base columns keep the source object type,
                                        ' document, line and order number. DBNull becomes an empty
                                        ' string here, as in every column.
                                        oMatrix.Columns.Item("U_BaseType").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("类型")), "", odtH(iCount).Item("类型"))
                                        oMatrix.Columns.Item("U_BaseNum").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("单号")), "", odtH(iCount).Item("单号"))
                                        oMatrix.Columns.Item("U_BaseLine").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("行号")), "", odtH(iCount).Item("行号"))
                                        oMatrix.Columns.Item("U_BaseEntry").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("订单编号")), "", odtH(iCount).Item("订单编号"))


                                        oMatrix.Columns.Item("U_CH_ToSH").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("外协商编码")), "", odtH(iCount).Item("外协商编码"))
                                        oMatrix.Columns.Item("U_CH_ToName").Cells.Item(iCount + 1).Specific.string = IIf(IsDBNull(odtH(iCount).Item("外协商名称")), "", odtH(iCount).Item("外协商名称"))
                                    Next
                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception
                                ' An error partway through the fill clears the matrix, so no
                                ' partial set of lines is left.
                                oMatrix.Clear()
                                SboApplication.SetStatusBarMessage("数据加载失败，请重新加载! 原因 - " & ex.Message & "" & "", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End Try
                            oFormT.Freeze(False)
                        ElseIf oSelectedRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim aSql As String = "  "
                        Dim odt1 As System.Data.DataRow()
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim j As Integer
                        j = -2

                        aSql = aSql + " "
                        ' Lists only lines whose U_Quantity minus U_OutQty is above zero, with
                        ' NULL as 0. The earlier content of aSql only adds trailing spaces.
                        aSql = "select distinct  t0.DocEntry 订单编号,t1.U_ProtCode 物料代码,t1.U_ProtName 物料名称," + vbLf _
                        + "isnull(t1.U_Quantity,0)-isnull(t1.U_ComQty,0) 返修数量, t0.DocNum 外部号码,t1.LineId 行号, t0.U_TaxDate 订单日期" + vbLf _
                                + "from [@SJ_SFXD] t0 left join [@SJ_SFXD1] t1 on t0.DocEntry=t1.DocEntry" + vbLf _
                                + "where t0.U_Status='N'and t0.U_OmType='B' and isnull(t1.U_Quantity,0)-isnull(t1.U_OutQty,0)>0" + vbLf _
                                & aSql

                        ' This first run only tests whether any rows exist. The grid itself is
                        ' filled by ExecuteQuery on the form's data table with the same SQL.
                        odt1 = PublicClass.PublicFun.Get_DataRow(aSql, Connection, "")
                        If odt1.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific

                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(aSql)

                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Setting LinkedObjectType on the order column gives it link arrows
                            ' that open the SJ_SFXD object.
                            oGrid.Columns.Item("订单编号").LinkedObjectType = "SJ_SFXD"

                            PublicClass.PublicFun.Set_GirdLinkedButtom(oGrid, Connection)
                            oForm.Freeze(False)


                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Rebinding and clearing the grid's table removes rows left from an
                            ' earlier load.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' This runs before the close, while this form's UID still keys
                    ' Module_FormModuleHas. Both maps are cleared together, and the parent's entry
                    ' is looked up from the picker's entry before that entry is removed.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
