' Extends a form so that a button added on load copies the form's current inquiry lines into a
' per-item purchase strategy table. On click, it first checks that the form is in OK mode and that
' the user confirms. It then reads the PQT1 lines for the document number in item 8. For each item
' code, it either creates a new [@SJ_MMSPURS] header with one [@SJ_MMSPURS1] line, or replaces
' this supplier's line under the existing header. Supplier code and name come from items 4 and 54,
' and all SQL is built as text.
Namespace MMS
Public Class SYS_INQE
    Inherits BaseForm

    Public iDeleteRow As Integer

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal; Convert.ToString
    ''' turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Replace(Convert.ToString(value), "'", "''")
    End Function

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sbo_form As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)


        ' When the form UID is mapped in Form_ModuleHas, the event is cancelled and the mapped
        ' form is brought forward, but the handling below still runs.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False '禁止弹出其他客户端
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If


        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim _item As SAPbouiCOM.Item
                        Dim _button As SAPbouiCOM.Button

                        ' Runs after load, so item "2" already exists; the new button sits just
                        ' right of it with the same top and height and is 60 wider. Its UID
                        ' "Update" is what the click branch checks.
                        _item = sbo_form.Items.Add("Update", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        _item.Top = sbo_form.Items.Item("2").Top
                        _item.Width = sbo_form.Items.Item("2").Width + 60
                        _item.Left = sbo_form.Items.Item("2").Left + sbo_form.Items.Item("2").Width + 5
                        _item.Height = sbo_form.Items.Item("2").Height
                        _button = _item.Specific
                        _button.Caption = "提交采购策略"

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK ' 6 单击
                    If pVal.ItemUID = "Update" And pVal.BeforeAction = False Then
                        Dim _sql As String = ""
                        Dim _Rows As DataRow()
                        ' Only a saved, unmodified document is used, so the lines read from PQT1
                        ' match what is on screen.
                        If sbo_form.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("单据必须为确定状态才能执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' Asks whether to update the purchase strategy from the current inquiry
                        ' results; any answer other than the first button stops here.
                        If GlobalObject.SboApplication.MessageBox("系统将按照当前询价结果更新采购策略,是否继续此操作?", 1, "继续", "取消", "") <> 1 Then
                            Exit Sub
                        Else
                            _sql = " select ItemCode,Dscription,Price,ShipDate,Currency,LineNum,DocEntry  from PQT1 where DocEntry = '" & SqlText(sbo_form.Items.Item("8").Specific.string) & "' "
                            ' Result rows (0 ItemCode, 1 Dscription, 2 Price, 3 ShipDate, 4
                            ' Currency, 5 LineNum, 6 DocEntry) stay in the shared
                            ' GlobalObject.RecordSet. The loop relies on nothing inside it
                            ' reassigning that field.
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(_sql, GlobalObject.Connection, "")
                            ' A document with no lines ends silently, without the completion
                            ' message.
                            If Not GlobalObject.RecordSet.Length > 0 Then
                                Exit Sub
                            End If
                            For i = 0 To GlobalObject.RecordSet.Length - 1
                                ' Looks for an existing strategy header for the item; only the
                                ' first match, _Rows(0), is used below.
                                _sql = " select DocEntry from [@SJ_MMSPURS] where U_ItemCode = '" & SqlText(GlobalObject.RecordSet(i)(0)) & "'"
                                _Rows = PublicClass.PublicFun.RecordSet(_sql, GlobalObject.Connection, "")
                                If Not _Rows.Length > 0 Then
                                    ' New header number is max(DocEntry)+1, or 2 when the table is
                                    ' empty; for example, a max of 5 gives 6.
                                    _sql = "declare @DocEntry as int  " & vbLf
                                    _sql = _sql & "select @DocEntry = isnull(max(DocEntry),1) + 1 from  [@SJ_MMSPURS] " & vbLf
                                    _sql = _sql & "INSERT INTO [@SJ_MMSPURS] " & vbLf
                                    _sql = _sql & "           ([DocEntry],[DocNum],[Period],[Instance],[Series],[Handwrtten] " & vbLf
                                    _sql = _sql & "           ,[Canceled],[Object],[LogInst],[UserSign],[Transfered],[Status] " & vbLf
                                    _sql = _sql & "           ,[CreateDate],[CreateTime],[UpdateDate],[UpdateTime],[DataSource] " & vbLf
                                    _sql = _sql & "           ,[U_ItemCode],[U_ItemName]) " & vbLf
                                    ' Dates are written as yyyymmdd (style 112) and times as HHMM,
                                    ' e.g. 14:37 becomes "1437" after the colon is removed.
                                    _sql = _sql & " values( @DocEntry, @DocEntry,MONTH(GETDATE()),0,0,'N','N','SJ_PURS',NULL,'1', 'N','O'," & _
                                    "convert(nvarchar(10),getdate() ,112),    " & vbLf
                                    _sql = _sql & " replace(convert(varchar(5),getdate() ,108),':','' )," & _
                                    "                                                                          " & vbLf
                                    _sql = _sql & " convert(nvarchar(10),getdate() ,112),replace(convert(varchar(5),getdate() ,108),':','' ),'I',"
                                    _sql = _sql & vbLf & " '" & SqlText(GlobalObject.RecordSet(i)(0)) & "',N'" & SqlText(GlobalObject.RecordSet(i)(1)) & "' )"
                                    ' The first line of a new header gets LineId and VisOrder 0,
                                    ' and unlike the other branch, Price is written unquoted.
                                    _sql = _sql & "INSERT INTO [@SJ_MMSPURS1]([DocEntry],[LineId],[VisOrder],[Object] " & vbLf
                                    _sql = _sql & "  ,[U_CardCode],[U_CardName],[U_Price],[U_Currency],[U_DocEntry],[U_LineID],[U_Date]) " & vbLf
                                    _sql = _sql & " values(@DocEntry, 0,0, 'SJ_PURS','" & SqlText(sbo_form.Items.Item("4").Specific.string) & _
                                    "',N'" & SqlText(sbo_form.Items.Item("54").Specific.string) & "'," & GlobalObject.RecordSet(i)("Price") & _
                                    ",'" & SqlText(GlobalObject.RecordSet(i)("Currency")) & "','" & GlobalObject.RecordSet(i)("DocEntry") & "','" & _
                                    GlobalObject.RecordSet(i)("LineNum") & "','" & GlobalObject.RecordSet(i)("ShipDate") & "') " & vbLf

                                    ' Moves the numbering for object SJ_PURS past the new
                                    ' DocEntry; with DocEntry 6 both counters become 7.
                                    _sql = _sql & " update nnm1 set nextnumber =  @DocEntry + 1 where objectcode = 'SJ_PURS' " & _
                                    " update onnm set autokey = @DocEntry + 1 where objectcode = 'SJ_PURS'"
                                    PublicClass.PublicFun.RecordSet(_sql, GlobalObject.Connection, "")
                                ElseIf _Rows.Length > 0 Then
                                    ' Removing this supplier's earlier line first means
                                    ' resubmitting replaces it rather than adding a duplicate.
                                    _sql = " delete [@SJ_MMSPURS1] where DocEntry = '" & _Rows(0)(0) & "' and U_CardCode = '" & SqlText(sbo_form.Items.Item("4").Specific.string) & "' "
                                    PublicClass.PublicFun.RecordSet(_sql, GlobalObject.Connection, "")


                                    _sql = "declare @LineNum as int  " & vbLf
                                    _sql = _sql & "select @LineNum = isnull(max(LineId),1) + 1 from  [@SJ_MMSPURS1]  where DocEntry = '" & _Rows(0)(0) & "'  " & vbLf
                                    _sql = _sql & "INSERT INTO [@SJ_MMSPURS1]([DocEntry],[LineId],[VisOrder],[Object] " & vbLf
                                    _sql = _sql & "  ,[U_CardCode],[U_CardName],[U_Price],[U_Date],[U_Currency],U_DocEntry,U_LineID) " & vbLf
                                    ' Uses positional columns, and takes U_DocEntry from item 8,
                                    ' which equals the row's DocEntry because the query filtered
                                    ' on it.
                                    _sql = _sql & " values('" & _Rows(0)(0) & "', @LineNum,@LineNum, 'SJ_PURS','" & SqlText(sbo_form.Items.Item("4").Specific.string) & _
                                         "',N'" & SqlText(sbo_form.Items.Item("54").Specific.string) & "','" & GlobalObject.RecordSet(i)(2) & "','" & _
                                         GlobalObject.RecordSet(i)(3) & "','" & SqlText(GlobalObject.RecordSet(i)(4)) & "','" & _
                                         SqlText(sbo_form.Items.Item("8").Specific.string) & "','" & GlobalObject.RecordSet(i)(5) & "') " & vbLf
                                    PublicClass.PublicFun.RecordSet(_sql, GlobalObject.Connection, "")

                                End If
                            Next
                            ' Reached once every line has been processed without an exception.
                            GlobalObject.SboApplication.MessageBox("更新采购策略完毕!", 1, "Ok", "", "")
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any failure shows the full exception text in the status bar as an error.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Try
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Class

End Namespace
