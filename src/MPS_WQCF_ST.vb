' Drives a lookup form that lists documents returned by the DJ_GetDocsByCardCode procedure for a
' card code, transport code and date range, and copies the rows the user selects into the line
' table of another open form. The target form is found through GlobalObject.Module_FormModuleHas,
' which maps this form's UID to it. That entry, and the matching one in
' GlobalObject.Form_ModuleHas, are removed when this form closes. Loading must come before
' selecting, because the copy reads the grid's data table, including the columns the load hides.
' Selecting copies the rows, renumbers the target lines, updates the header total and then closes
' this form.
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class MPS_WQCF_ST : Inherits BaseForm
	Public Sub New()
	End Sub
	''' <summary>
	''' Acts only on after-action clicks of DataLoad and Select and on the before-action close;
	''' every other event, including before-action clicks, passes through untouched.
	''' </summary>
	Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
		Dim oForm As SAPbouiCOM.Form
		Dim oGrid As SAPbouiCOM.Grid
		Dim sql As String = ""
		Dim FromWhsCode As String = ""
		Dim ToWhsCode As String = ""

		Dim DrList() As DataRow

		oForm = SboApplication.Forms.Item(FormUID)
		oGrid = oForm.Items.Item("Grid").Specific

		Select Case pVal.EventType
			Case SAPbouiCOM.BoEventTypes.et_CLICK
				If pVal.ItemUID = "DataLoad" Then

					If Not pVal.BeforeAction Then
						Dim DateFrom As String
						Dim DateTo As String
						DateFrom = Trim(oForm.Items.Item("DateFrom").Specific.String)
						DateTo = Trim(oForm.Items.Item("DateTo").Specific.String)

						' An empty date field falls back to a wide bound, so that side of the
						' range does not filter the procedure.
						If DateFrom = "" Then DateFrom = "1900-01-01"
						If DateTo = "" Then DateTo = "9999-01-01"

						' Single quotes in the card and transport codes are doubled so they stay
						' inside the SQL string literals. Dates go through CDate and are resent as
						' yyyy-MM-dd, so text that CDate cannot parse makes this line throw.
						sql = " EXEC DJ_GetDocsByCardCode '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "' ,'" & Replace(Trim(oForm.Items.Item("TrnspCode").Specific.String), "'", "''") & "','" & CDate(DateFrom).ToString("yyyy-MM-dd") & "','" & CDate(DateTo).ToString("yyyy-MM-dd") & "'"
						' The statement is run here only to find out whether it returns rows; the
						' grid is filled by running the same statement again below.
						DrList = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
						If DrList.Length > 0 Then
							Try
								' Redrawing is suspended while the grid is rebound, and the
								' Finally always releases it, even when the query fails.
								oForm.Freeze(True)
								oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
								oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
								Try
									' Hidden columns stay in the data table. Select reads 类型编码 and
									' 单据内部编号 from them to build duplicate keys and to fill
									' U_TranType and U_SOBase. The inner Try keeps a missing
									' column from aborting the load.
									oGrid.Columns.Item("类型编码").Visible = False
									oGrid.Columns.Item("单据日期").Visible = False
									oGrid.Columns.Item("单据内部编号").Visible = False
								Catch ex As Exception
								End Try
							Catch ex As Exception
							Finally
								oForm.Freeze(False)
							End Try
						Else
							' On an empty result the grid is cleared, so rows from an earlier load
							' cannot be selected against the new filter.
							SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
							oGrid.DataTable.Clear()
							BubbleEvent = False
						End If
					End If

				ElseIf pVal.ItemUID = "Select" Then
					If Not pVal.BeforeAction Then
						Dim count As Integer
						Dim listing As String = ""
						Dim oFormFrom As SAPbouiCOM.Form
						Dim oMatFrom As SAPbouiCOM.Matrix
						Dim ht As New Hashtable
						Dim ht_line As New Hashtable
						Dim ht_line_hang As New Hashtable
						oGrid = oForm.Items.Item("Grid").Specific
						Dim oRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

						If oRows.Count > 0 Then
							SboApplication.SetStatusBarMessage("正在加载数据，请稍候...!", BoMessageTime.bmt_Short, False)
							oFormFrom = SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
							oMatFrom = oFormFrom.Items.Item("Mat").Specific
							count = 0
							Dim sRemark As String = ""
							Dim FromName As String = ""

							Dim oDBSFrom As DBDataSource
							Dim oDBSFrom1 As DBDataSource
							' @SJ_MMSTDIS1 is the line data source that is reloaded into matrix
							' Mat. @SJ_MMSTDIS is the header, which is read and written at record
							' 0.
							oDBSFrom = oFormFrom.DataSources.DBDataSources.Item("@SJ_MMSTDIS1")
							oDBSFrom1 = oFormFrom.DataSources.DBDataSources.Item("@SJ_MMSTDIS")

							' Collects a key of U_TranType-U_SOBase for each existing line and
							' skips lines where either part is blank; for example, type 17 and
							' base 305 give "17-305".
							For i As Integer = 0 To oDBSFrom.Size - 1
								If Trim(oDBSFrom.GetValue("U_SOBase", i)) <> "" And Trim(oDBSFrom.GetValue("U_TranType", i)) <> "" Then
									If ht_line.ContainsKey(Trim(oDBSFrom.GetValue("U_TranType", i)) & "-" & Trim(oDBSFrom.GetValue("U_SOBase", i))) = False Then
										ht_line.Add(Trim(oDBSFrom.GetValue("U_TranType", i)) & "-" & Trim(oDBSFrom.GetValue("U_SOBase", i)), 1)
									End If
								End If
							Next

							' If any selected row's 类型编码-单据内部编号 key is already on the target form,
							' the whole selection stops before anything is written, and the lookup
							' form stays open.
							For count = 0 To oRows.Count - 1
								If ht_line.ContainsKey(Trim(oGrid.DataTable.GetValue("类型编码", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))) & "-" & Trim(oGrid.DataTable.GetValue("单据内部编号", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder))))) Then
									SboApplication.SetStatusBarMessage(Trim(oGrid.DataTable.GetValue("类型", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))) & " - 编号[" & Trim(oGrid.DataTable.GetValue("单据编号", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))) & "]已经选择，不能重复选择!", BoMessageTime.bmt_Short, True)
									BubbleEvent = False
									Exit Sub
								End If
							Next

							Try
								For count = 0 To oRows.Count - 1
									' A record is appended only when there is none or the last one
									' already has a U_SOrder. Otherwise a trailing record with a
									' blank U_SOrder is filled in, so no blank is left between
									' copied documents.
									If oDBSFrom.Size = 0 OrElse (oDBSFrom.Size > 0 AndAlso oDBSFrom.GetValue("U_SOrder", oDBSFrom.Size - 1) <> "") Then
										oDBSFrom.InsertRecord(oDBSFrom.Size)
									End If

									' Every value goes to record Size - 1, the one just appended
									' or reused. GetDataTableRowIndex maps each selected grid row
									' to its data table row, so values come from the right row
									' even when grid order and data table order differ.
									oDBSFrom.SetValue("U_TranType", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("类型编码", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_SOrder", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("单据编号", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_SOBase", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("单据内部编号", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									' The date is stored as a yyyyMMdd string, the form
									' DBDataSource.SetValue takes for date fields.
									oDBSFrom.SetValue("U_TaxDate", oDBSFrom.Size - 1, CDate(oGrid.DataTable.GetValue("过账日期", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))).ToString("yyyyMMdd"))
									oDBSFrom.SetValue("U_CardCode", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("客户编码", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_CardName", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("客户名称", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_Address", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("收货方", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_DAddress", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("地址", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_Remark", oDBSFrom.Size - 1, Trim(oGrid.DataTable.GetValue("备注", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									' A value that CDbl cannot convert throws into the Catch
									' below; records already written in this loop stay in the data
									' source.
									oDBSFrom.SetValue("U_UnitPricW", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("标准单价按重量", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_UnitPricV", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("标准单价按体积", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_ActPricW", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("实际运费单价按重量", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_ActPricV", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("实际运费单价按体积", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_Weight", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("重量", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_Volume", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("体积", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_UnitFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("理论运费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_ActFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("实际运费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									Dim LLYF As Double = oGrid.DataTable.GetValue("理论运费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))
									Dim SJYF As Double = oGrid.DataTable.GetValue("实际运费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))
									' Example: a theoretical fee of 200 and an actual fee of 250
									' give (250 - 200) / 200 * 100 = 25. A theoretical fee of zero
									' gives 0 rather than dividing by zero.
									If LLYF = SJYF Then
										oDBSFrom.SetValue("U_DiffPerc", oDBSFrom.Size - 1, 0)
									Else
										If LLYF <> 0 Then
											oDBSFrom.SetValue("U_DiffPerc", oDBSFrom.Size - 1, (SJYF - LLYF) / LLYF * 100)
										Else
											oDBSFrom.SetValue("U_DiffPerc", oDBSFrom.Size - 1, 0)
										End If
									End If

									oDBSFrom.SetValue("U_DelivFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("送货费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_GetFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("提货费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_DisFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("卸车费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_InsFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("保险费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_ReceFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("回单费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))
									oDBSFrom.SetValue("U_ForkFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("叉车费", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))

									' U_DocFee, taken from 合计, is the value that is summed into
									' the header total below.
									oDBSFrom.SetValue("U_DocFee", oDBSFrom.Size - 1, CDbl(oGrid.DataTable.GetValue("合计", oGrid.GetDataTableRowIndex(oRows.Item(count, BoOrderType.ot_SelectionOrder)))))

								Next

								Dim CJTotal As Double = 0
								Dim l As Integer = 0

								If oDBSFrom.Size > 0 Then
									' Removes each blank-U_SOrder record except the last,
									' renumbers VisOrder from 1 and sums U_DocFee. After a removal
									' l is not advanced, because the next record shifts into
									' position l. Example: records A, blank, B become A = 1 and B
									' = 2, with the total A + B.
									Do While l < oDBSFrom.Size
										If l <> oDBSFrom.Size - 1 AndAlso Trim(oDBSFrom.GetValue("U_SOrder", l)) = "" Then
											oDBSFrom.RemoveRecord(l)
										Else
											oDBSFrom.SetValue("VisOrder", l, l + 1)
											CJTotal = CJTotal + oDBSFrom.GetValue("U_DocFee", l)
											l = l + 1
										End If
									Loop
								Else
									If oDBSFrom.Size = 1 Then
										oDBSFrom.SetValue("VisOrder", count - 1, 1)
									End If
								End If

								' Edits went only to the data source, so the matrix must be
								' reloaded to show them.
								oMatFrom.LoadFromDataSource()

								Try
									' The header total is set from the sum of the kept lines, and
									' the remark is written back unchanged. Failures here are
									' swallowed so that they do not block the completion message.
									oDBSFrom1.SetValue("U_DocTotal", 0, CJTotal)
									sRemark = oDBSFrom1.GetValue("U_Remark", 0)
									oDBSFrom1.SetValue("U_Remark", 0, sRemark)
								Catch ex As Exception
								End Try

								SboApplication.SetStatusBarMessage("加载完毕!", BoMessageTime.bmt_Short, False)
							Catch ex As Exception
								SboApplication.SetStatusBarMessage("ex - " & ex.Message, BoMessageTime.bmt_Short, True)

								BubbleEvent = False
							Finally
								' The lookup form is closed after both success and failure, but
								' not after the duplicate check exits early.
								Try
									oForm.Close()
								Catch ex As Exception
								End Try
							End Try

						ElseIf oRows.Count = 0 Then
							' With no rows selected, nothing is copied and the form stays open.
							SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
						Else
						End If
					End If
				Else
				End If
			Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
				If pVal.BeforeAction Then
					' Both registry entries are removed: Module_FormModuleHas is keyed by this
					' form's UID and Form_ModuleHas by the target form's UID. The ContainsKey
					' check lets forms that were never registered close without error.
					If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
						GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
						GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
					End If
				End If
		End Select

	End Sub
	''' <summary>
	''' No menu commands are handled for this form, and BubbleEvent is left unchanged.
	''' </summary>
	Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
	End Sub
End Class
End Namespace
