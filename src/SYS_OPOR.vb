' Adds a button to a purchase-order form that copies the shown order into a new sales order
' through the DI API. On form load, the button is placed beside item 2, but only when the
' [@SJ_MMSNSET] setting U_SpField5 is Y. Clicking it in OK mode first checks the OPOR U_IsCreate
' flag. It then builds the sales order header from OPOR and the branch table and adds one line per
' unsynced matrix row from a POR1 query. On success it writes the new order's key and a Y flag
' back to OPOR, which blocks a second sync of the same order.
Imports SAPbouiCOM
Imports PublicClass
Imports PublicClass.PublicFun

Namespace MMS
Public Class SYS_OPOR
    Inherits BaseForm

    Public sUpdateStr As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        Dim FormType, MTX_Str, UpForm As String
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oMTX_Str As String
        Dim Folder_Item As SAPbouiCOM.Item
        Dim StripFolder As String
        Dim userName As String
        Dim total As String
        Dim linetotal As String
        Dim sSettingSql As String


        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    Dim sRc As SAPbobsCOM.Recordset
                    Dim formUid1 As String
                    sSettingSql = ""

                    ' The query returns rows only when the flag is Y, with ISNULL treating a
                    ' missing value as N. An empty result leaves the form without the button.
                    sSettingSql = "SELECT ISNULL(U_SpField5,'N') FROM [@SJ_MMSNSET] WHERE ISNULL(U_SpField5,'N') = 'Y'"
                    RecordSet = Get_DataRow(sSettingSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        If Trim(RecordSet(0)(0)) = "Y" Then
                            ' Added in the after-action pass of the load, when item 2 already
                            ' exists to position against.
                            If pVal.BeforeAction = False Then
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                ' Sits level with item 2, 5 pixels to its right and 20 pixels
                                ' wider. For example, with item 2 at Left 80 and Width 65, the
                                ' button gets Left 150 and Width 85.
                                oItem = oForm.Items.Add("Trans", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                                oItem.Top = oForm.Items.Item("2").Top
                                oItem.Width = oForm.Items.Item("2").Width + 20
                                oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                                oItem.Height = oForm.Items.Item("2").Height
                                oItem.Visible = True
                                oButton = oItem.Specific
                                oButton.Caption = "同步销售订单"

                            End If

                        End If

                    End If


                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    If pVal.ItemUID = "Trans" And pVal.BeforeAction = False Then
                        Dim company As SAPbobsCOM.Company = New SAPbobsCOM.Company

                        Dim sql As String = ""
                        Dim data() As System.Data.DataRow
                        Dim sIsCreate As String
                        Dim oform1 As SAPbouiCOM.Form

                        oform1 = SboApplication.Forms.Item(FormUID)

                        ' The copy reads the saved order from the database by its number, so the
                        ' form must be in OK mode, with no unsaved edits.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确认模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If
                        ' U_IsCreate reads as N when null. Any other value, such as the Y written
                        ' after a successful sync, stops a repeat.
                        sql = " select isnull(U_IsCreate,'N')U_IsCreate from OPOR t0 where t0.DocNum='" & Replace(CStr(oform1.Items.Item("8").Specific.string()), "'", "''") & "'"
                        data = Get_DataRow(sql, Connection, "")

                        sIsCreate = data(0)(0)
                        If sIsCreate <> "N" Then
                            SboApplication.SetStatusBarMessage("该订单已经同步过，请勿重复做同步!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        If company.Connected = False Then
                            oMatrix = oForm.Items.Item("38").Specific
                            ' The customer code is the DflCust of the order's branch in OBPL. The
                            ' due date, currency, document type and U_LomkCode are copied from the
                            ' purchase order.
                            sql = " select distinct t0.DocEntry 采购订单号,t0.DocDueDate 交货日期,T2.DflCust 客户代码,t0.DocType 单据类型,t0.DocCur 币种 " & vbLf &
                                 " ,t0.U_LomkCode 地址标识 from OPOR t0   " & vbLf &
                                 " left join OBPL t2 on t0.BPLId=t2.BPLId  " & vbLf &
                                 " where isnull(t0.U_IsCreate,'N')='N' and t0.DocNum= '" & Replace(Trim(oForm.Items.Item("8").Specific.string()), "'", "''") & "'" & vbLf
                            data = Get_DataRow(sql, Connection, "")

                            Dim order As SAPbobsCOM.Documents
                            Dim RtvDocNum As String = ""
                            Dim luStr As String

                            SetCompany(True, SboApplication, SboCompany)
                            order = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                            SboApplication.SetStatusBarMessage("开始同步销售订单...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)


                            order.BPL_IDAssignedToInvoice = "1"
                            order.DocDate = Now()
                            order.TaxDate = Now()
                            order.DocDueDate = data(0)(1)
                            order.CardCode = data(0)(2)
                            order.DocCurrency = data(0)(4)
                            order.UserFields.Fields.Item("U_LomkCode").Value = data(0)("地址标识")
                            If data(0)(3) = "I" Then
                                order.DocType = SAPbobsCOM.BoDocumentTypes.dDocument_Items
                            Else
                                order.DocType = SAPbobsCOM.BoDocumentTypes.dDocument_Service
                            End If
                            order.Comments = "基于 采购订单编号: " & Trim(oForm.Items.Item("8").Specific.string()) & ""
                            ' Ordering by VisOrder lets matrix row n pair with data(n - 1). Totals
                            ' are in local currency when DocCur is RMB and in foreign currency
                            ' otherwise. The outer apply swaps each line's tax group for the
                            ' active output group (Category O) with the same rate, taking the
                            ' lowest code. For example, an input group at rate 13 maps to the
                            ' first active output group with rate 13.
                            sql = " select t0.DocEntry 采购订单号,t1.LineNum 采购订单行号,t1.ItemCode 物料编号,t1.Dscription 物料描述,t1.Quantity 数量,t1.Price 单价,  " & vbLf &
                                 "     t4.Code 税码,t1.PriceAfVAT 含税单价,case when t0.DocCur='RMB' then t1.LineTotal else t1.TotalFrgn end 未税总计, " & vbLf &
                                 "     case when t0.DocCur='RMB' then t1.GTotal else t1.GTotalFC end 含税总计,t1.Currency 币种,t1.ShipDate 交货日期,isnull(t1.U_IsCreate,'N') 行已同步  " & vbLf &
                             " from OPOR t0 left join POR1 t1 on t0.DocEntry=t1.DocEntry  " & vbLf &
                             " left join OVTG t3 on t1.VatGroup=t3.Code and t3.Inactive='N'  " & vbLf &
                             " outer apply (select top 1 v.Code from OVTG v where v.Rate=t3.Rate and v.Category='O' and v.Inactive='N' order by v.Code) t4  " & vbLf &
                             " where t0.DocNum= '" & Replace(Trim(oForm.Items.Item("8").Specific.string()), "'", "''") & "' order by t1.VisOrder " & vbLf
                            data = Get_DataRow(sql, Connection, "")
                            ' Collects the row-number values of copied rows as a SQL list that
                            ' starts with an empty literal, so it is never empty. Copying rows 1
                            ' and 3 gives ('','1','3').
                            luStr = "(''"
                            Dim first As Boolean = False
                            For num As Integer = 1 To oMatrix.RowCount
                                ' Skips rows without an item code and lines whose U_IsCreate is
                                ' not N. A skipped row still uses up its data index, which keeps
                                ' the pairing by position.
                                If Trim(oMatrix.Columns.Item("1").Cells.Item(num).Specific.string()) <> "" AndAlso Trim(data(num - 1)("行已同步").ToString()) = "N" Then
                                    SboApplication.SetStatusBarMessage("正在同步销售订单第 " & num & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    luStr = luStr & ",'" & Trim(oMatrix.Columns.Item("0").Cells.Item(num).Specific.string()) & "'"

                                    ' Each copied line keeps the purchase order's DocEntry and
                                    ' LineNum in U_PuDoc and U_PuLine. Lines.Add then moves to a
                                    ' fresh line for the next row.
                                    order.Lines.ItemCode = Trim(data(num - 1)("物料编号").ToString())
                                    order.Lines.Quantity = Trim(data(num - 1)("数量"))
                                    order.Lines.Price = Trim(data(num - 1)("单价"))
                                    order.Lines.PriceAfterVAT = Trim(data(num - 1)("含税单价"))
                                    order.Lines.LineTotal = Trim(data(num - 1)("未税总计"))
                                    order.Lines.VatGroup = Trim(data(num - 1)("税码").ToString())
                                    order.Lines.UserFields.Fields.Item("U_PuDoc").Value = Trim(data(num - 1)("采购订单号"))
                                    order.Lines.UserFields.Fields.Item("U_PuLine").Value = Trim(data(num - 1)("采购订单行号"))
                                    order.Lines.ShipDate = Trim(data(num - 1)("交货日期"))
                                    order.Lines.Add()
                                End If

                            Next

                            luStr = luStr & ")"
                            ' A non-zero result shows the DI API's last error. OPOR keeps its N
                            ' flag in that case, so the sync can be run again.
                            If order.Add <> 0 Then
                                Dim errMsg As String = ""
                                Dim errCode As Integer
                                SboCompany.GetLastError(errCode, errMsg)
                                SboApplication.SetStatusBarMessage("创建失败!  " & errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            Else
                                Dim createDocNum As String = ""
                                Dim doc As String = ""
                                ' GetNewObjectCode returns the key of the sales order just added.
                                ' Writing it to U_SalDoc and setting U_IsCreate to Y is what makes
                                ' the earlier check refuse a second sync.
                                SboCompany.GetNewObjectCode(doc)
                                Dim sUpdateSql As String
                                sUpdateSql = " update [OPOR] set u_iscreate = N'Y',U_SalDoc = '" & Replace(doc, "'", "''") & "' where   DocNum = '" & Replace(Trim(oForm.Items.Item("8").Specific.string()), "'", "''") & "'  "

                                PublicFun.RecordSet(sUpdateSql, Connection, "")

                                SboApplication.SetStatusBarMessage("同步销售订单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oForm.Freeze(True)

                                oForm.Freeze(False)
                                SboApplication.MessageBox("同步成功！", 1, "Ok", "", "")
                            End If

                        End If
                    End If


            End Select
        Catch ex As Exception
            ' Any exception while reading the form, querying or filling the document is shown on
            ' the status bar with its full text.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
