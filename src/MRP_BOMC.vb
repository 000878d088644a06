' Copies bill-of-materials documents to new product and version codes, and replaces
' substitute-material codes on BOM lines, from a two-pane SAP Business One form. ItemEvent sends
' clicks to Item_Click and choose-from-list results to Item_CHOOSE_FROM_LIST, and the "Select"
' combo switches between pane 1 (version copy) and pane 2 (substitute replacement). Item_Click
' reads the form's user data sources, checks them against the [@sj_mmsbomc] header table, and then
' calls InsertBOM or runs direct UPDATE statements. Each query goes through PublicFun.RecordSet on
' the shared GlobalObject.Connection, and most results are stored in the shared
' GlobalObject.RecordSet. MenuEvent_FormCreate builds the form and Set_FormData sets the defaults
' those handlers expect.
Imports System.Xml
Imports SAPbouiCOM
Imports System.String
Imports System.DateTime
Imports PublicClass

Namespace MMS
''' <summary>
''' Form handler for the BOM version copy and substitute-material screen; the event entry points
''' override BaseForm members.
''' </summary>
Public Class MRP_BOMC
    Inherits BaseForm

#Region "新建时加载用户表格数据"

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Only click, choose-from-list and combo-select events are handled; all other event types
        ' pass through untouched.
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK '1
                Item_Click(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST '5
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                ' Acts only after the combo value is committed: "A" shows pane 1 (copy a version)
                ' and "B" shows pane 2 (replace substitutes); any other value leaves the pane
                ' unchanged.
                If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                    If oForm.DataSources.UserDataSources.Item("Select").Value = "A" Then
                        oForm.PaneLevel = 1
                    ElseIf oForm.DataSources.UserDataSources.Item("Select").Value = "B" Then
                        oForm.PaneLevel = 2
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "选择框事件"
    ''' <summary>
    ''' Copies values from the choose-from-list selection into user data sources once the selection
    ''' is made, so the Update click can read them later. Item and Item2 take both the product code
    ''' and the BOM version from the chosen header row, which fills the version field at the same
    ''' time.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSql As String = ""
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False Then
            If pVal.ItemUID = "Item" Then
                oForm.DataSources.UserDataSources.Item("Item").Value = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PrdCode", 0)
                oForm.DataSources.UserDataSources.Item("Ver").Value = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_BOMCode", 0)
            ElseIf pVal.ItemUID = "Item2" Then
                oForm.DataSources.UserDataSources.Item("Item2").Value = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PrdCode", 0)
                oForm.DataSources.UserDataSources.Item("Ver3").Value = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_BOMCode", 0)
            ElseIf pVal.ItemUID = "Item6" Then
                oForm.DataSources.UserDataSources.Item("Item6").Value = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
            ElseIf pVal.ItemUID = "ItemSelect" Then
                ' For the substitute-material field the user may pick several items, and their
                ' ItemCode values are joined with commas, e.g. rows A, B and C give "A,B,C".
                Dim sList As String = ""
                Dim oDT As DataTable = pVal.SelectedObjects
                If Not (oDT Is Nothing) Then
                    For i As Integer = 0 To oDT.Rows.Count - 1
                        Try
                            ' Every row except the last gets a trailing comma, so the list has no
                            ' comma at the end; a row whose value cannot be read is skipped by the
                            ' empty Catch.
                            If Not (i = oDT.Rows.Count - 1) Then
                                sList += PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", i) + ","
                            Else '最后一行
                                If (i = oDT.Rows.Count - 1) Then
                                    sList += PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", i)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' An empty Item4 takes the new list directly. Otherwise the user chooses:
                    ' button 1 (keep) appends, e.g. "X" plus "A,B" gives "X,A,B", and any other
                    ' answer replaces the old list.
                    If oForm.DataSources.UserDataSources.Item("Item4").Value = "" Then
                        oForm.DataSources.UserDataSources.Item("Item4").Value = sList
                    Else
                        Dim userValue As Integer
                        userValue = GlobalObject.SboApplication.MessageBox("当前替代料已存在物料数据,是否保留原有数据?", 1, "保留", "删除", "")
                        If userValue = 1 Then
                            oForm.DataSources.UserDataSources.Item("Item4").Value = oForm.DataSources.UserDataSources.Item("Item4").Value & "," & sList
                        Else
                            oForm.DataSources.UserDataSources.Item("Item4").Value = sList
                        End If
                    End If

                End If
            End If
        End If
    End Sub
#End Region


#Region "Button 事件"
    ''' <summary>
    ''' Carries out the form's buttons after the click has been processed: LItem and LItem2 open the
    ''' matching BOM document, and Update either copies BOM versions (pane 1) or rewrites substitute
    ''' codes (pane 2). Each validation failure shows a message, sets BubbleEvent to False and exits
    ''' before any write.
    ''' </summary>
    Private Sub Item_Click(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) ',联动事件
        Dim sSql As String = ""
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "LItem" Then
                        ' Finds the document number of the header that matches the chosen product
                        ' and version; SqlText doubles quotes in the values.
                        sSql = " select docnum from [@sj_mmsbomc] where u_prdcode = '" + SqlText(oForm.DataSources.UserDataSources.Item("Item").Value) + "' and u_bomcode = '" + SqlText(oForm.DataSources.UserDataSources.Item("Ver").Value) + "'  "
                        GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            ' Opens the BOM version management form from its embedded XML
                            ' resource, positioned on the first matching DocNum; with no match
                            ' nothing opens.
                            oForm = PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.BOM版本管理.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, sTitleKeyName, "DocNum")
                            oForm.Visible = True
                        End If
                    ElseIf pVal.ItemUID = "LItem2" Then
                        sSql = " select docnum from [@sj_mmsbomc] where u_prdcode = '" + SqlText(oForm.DataSources.UserDataSources.Item("Item2").Value) + "' and u_bomcode = '" + SqlText(oForm.DataSources.UserDataSources.Item("Ver3").Value) + "'  "
                        GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            oForm = PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.BOM版本管理.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, sTitleKeyName, "DocNum")
                            oForm.Visible = True
                        End If
                    ElseIf pVal.ItemUID = "Update" Then
                        ' Pane 1 copies the BOM of Item/Ver into a new header for Item6/Ver2. All
                        ' four values are required, and the target product/version must not exist
                        ' yet.
                        If oForm.PaneLevel = 1 Then
                            Dim sTopItemCode = oForm.DataSources.UserDataSources.Item("Item").Value
                            Dim sTopOldVer = oForm.DataSources.UserDataSources.Item("Ver").Value
                            Dim sTopItemCode_New = oForm.DataSources.UserDataSources.Item("Item6").Value
                            Dim sTopNewVer = oForm.DataSources.UserDataSources.Item("Ver2").Value
                            '检查
                            If sTopItemCode = "" Or sTopOldVer = "" Or sTopItemCode_New = "" Or sTopNewVer = "" Then
                                GlobalObject.SboApplication.MessageBox("缺失数据！")
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Rejects the copy if a header for the target product and version
                            ' already exists, which keeps each product/version pair unique.
                            sSql = " select docnum from [@sj_mmsbomc] where u_prdcode = '" + SqlText(sTopItemCode_New) + "' and u_bomcode = '" + SqlText(sTopNewVer) + "'  "
                            GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                GlobalObject.SboApplication.MessageBox("已存在版本号为 " & sTopNewVer & " 的 " & sTopItemCode_New & " 物料清单！")
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' Opt1 chooses the scope: 1 copies only the top-level BOM, and 2 also
                            ' copies every lower-level BOM returned by the SJ_MMSBOMSet procedure.
                            If oForm.DataSources.UserDataSources.Item("Opt1").Value = 1 Then
                                '升级  顶层
                                If oForm.DataSources.UserDataSources.Item("Chk2").Value <> "Y" Then
                                    InsertBOM(oForm, sTopItemCode, sTopOldVer, sTopItemCode_New, sTopNewVer)
                                ElseIf oForm.DataSources.UserDataSources.Item("Chk2").Value = "Y" Then
                                    InsertBOM(oForm, sTopItemCode, sTopOldVer, sTopItemCode_New, sTopNewVer)
                                    ' Clears U_ChkBOM on the source version and sets it on the new
                                    ' one; both UPDATE statements go to the database in a single
                                    ' command, joined by a line feed.
                                    PublicFun.RecordSet("update [@sj_mmsbomc] set U_ChkBOM = 'N' where U_PrdCode = '" & SqlText(sTopItemCode) & "' and U_BOMCode = '" & SqlText(sTopOldVer) & "' " & vbLf &
                                         "update [@sj_mmsbomc] set U_ChkBOM = 'Y' where U_PrdCode = '" & SqlText(sTopItemCode_New) & "' and U_BOMCode = '" & SqlText(sTopNewVer) & "' ", GlobalObject.Connection, "")
                                End If
                                GlobalObject.SboApplication.MessageBox("操作完毕！")
                                '升级  底层
                            ElseIf oForm.DataSources.UserDataSources.Item("Opt1").Value = 2 Then
                                ' The procedure is called with the top product, its old version
                                ' and mode 'L'; the first column of each returned row is read as a
                                ' lower-level product code.
                                sSql = " exec [SJ_MMSBOMSet] '" + SqlText(sTopItemCode) + "','" + SqlText(sTopOldVer) + "','L','' "
                                Dim oBottomRecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                                If oBottomRecordSet.Length > 0 Then
                                    ' Every lower-level product is checked for an existing header
                                    ' with the new version before anything is inserted, so a
                                    ' conflict anywhere stops the whole operation with no partial
                                    ' copy.
                                    For ii As Integer = 0 To oBottomRecordSet.Length - 1
                                        sSql = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & SqlText(oBottomRecordSet(ii)(0)) & "' and u_bomcode = '" & SqlText(sTopNewVer) & "'  "
                                        GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                                        If GlobalObject.RecordSet.Length > 0 Then
                                            GlobalObject.SboApplication.MessageBox("已存在版本号为 " & sTopNewVer & " 的 " & oBottomRecordSet(ii)(0) & " 物料清单！")
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    Next
                                End If
                                ' The top BOM is copied to the new product code, while each
                                ' lower-level BOM keeps its own product code and only gets the new
                                ' version.
                                If oForm.DataSources.UserDataSources.Item("Chk2").Value <> "Y" Then

                                    InsertBOM(oForm, sTopItemCode, sTopOldVer, sTopItemCode_New, sTopNewVer)
                                    For ii As Integer = 0 To oBottomRecordSet.Length - 1 '物料长度
                                        ' Lower-level BOMs are read by the top product's old
                                        ' version, so a lower product without a header under that
                                        ' version code gets no new header, because InsertBOM's
                                        ' INSERT…SELECT finds no source row.
                                        InsertBOM(oForm, oBottomRecordSet(ii)(0), sTopOldVer, oBottomRecordSet(ii)(0), sTopNewVer)
                                    Next
                                ElseIf oForm.DataSources.UserDataSources.Item("Chk2").Value = "Y" Then

                                    InsertBOM(oForm, sTopItemCode, sTopOldVer, sTopItemCode_New, sTopNewVer)
                                    ' Same flag swap as the top-level-only path: the old top
                                    ' version is unflagged and the new one is flagged.
                                    PublicFun.RecordSet("update [@sj_mmsbomc] set U_ChkBOM = 'N' where U_PrdCode = '" & SqlText(sTopItemCode) & "' and U_BOMCode = '" & SqlText(sTopOldVer) & "' " & vbLf &
                                     "update [@sj_mmsbomc] set U_ChkBOM = 'Y' where U_PrdCode = '" & SqlText(sTopItemCode_New) & "' and U_BOMCode = '" & SqlText(sTopNewVer) & "' ", GlobalObject.Connection, "")

                                    For ii As Integer = 0 To oBottomRecordSet.Length - 1  '物料长度
                                        InsertBOM(oForm, oBottomRecordSet(ii)(0), sTopOldVer, oBottomRecordSet(ii)(0), sTopNewVer)
                                        ' The flag swap is repeated for each lower-level product,
                                        ' on the same product code between the old and new
                                        ' versions.
                                        PublicFun.RecordSet("update [@sj_mmsbomc] set U_ChkBOM = 'N' where U_PrdCode = '" & SqlText(oBottomRecordSet(ii)(0)) & "' and U_BOMCode = '" & SqlText(sTopOldVer) & "' " & vbLf &
                                               "update [@sj_mmsbomc] set U_ChkBOM = 'Y' where U_PrdCode = '" & SqlText(oBottomRecordSet(ii)(0)) & "' and U_BOMCode = '" & SqlText(sTopNewVer) & "' ", GlobalObject.Connection, "")
                                    Next
                                End If
                                GlobalObject.SboApplication.MessageBox("操作完毕！")
                            End If
                        ElseIf oForm.PaneLevel = 2 Then
                            ' Pane 2 replaces the substitute code on BOM lines of one existing
                            ' header. Product, version and the old line item are required; Item4
                            ' may be empty, and then an empty substitute value is written.
                            Dim sMaterialInFType = oForm.DataSources.UserDataSources.Item("Item2").Value
                            Dim sMaterialVer = oForm.DataSources.UserDataSources.Item("Ver3").Value
                            Dim OldSubItem = oForm.DataSources.UserDataSources.Item("Item3").Value
                            Dim NewSubItem = oForm.DataSources.UserDataSources.Item("Item4").Value
                            '检查
                            If sMaterialInFType = "" Or sMaterialVer = "" Or OldSubItem = "" Then
                                GlobalObject.SboApplication.MessageBox("缺失数据！")
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' The DocEntry found here stays in GlobalObject.RecordSet and is read
                            ' by the UPDATE below, so no other query that uses that global may run
                            ' in between.
                            sSql = " select docentry from [@sj_mmsbomc] where u_prdcode = '" + SqlText(sMaterialInFType) + "' and u_bomcode = '" + SqlText(sMaterialVer) + "'  "
                            GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")

                            If GlobalObject.RecordSet.Length = 0 Then

                                GlobalObject.SboApplication.MessageBox("不存在版本号为 " & sMaterialVer & " 的 " & sMaterialInFType & " 物料清单！")
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' The substitute update runs only when Opt1 is 1; any other option
                            ' value ends the click without a change or a message.
                            If oForm.DataSources.UserDataSources.Item("Opt1").Value = 1 Then


                                ' Sets U_BItemCode on every line of that document whose U_ItemCode
                                ' equals the old item, so duplicate lines of the same item all get
                                ' the new comma-separated list.
                                sSql = " update [@sj_mmsbomc1] set u_bitemcode = '" & SqlText(NewSubItem) & "' " _
                                        & " where docentry = '" & GlobalObject.RecordSet(0)(0) & "' and u_itemcode = '" & SqlText(OldSubItem) & "' "
                                PublicFun.RecordSet(sSql, GlobalObject.Connection, "")

                                GlobalObject.SboApplication.MessageBox("更新完毕！")
                            End If

                        End If
                    End If
                End If
        End Select

    End Sub


#End Region
    ''' <summary>
    ''' Turns a value into text for embedding in SQL literals. Nothing and DBNull become "", and
    ''' each single quote is doubled, e.g. a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    Private Sub InsertBOM(oForm As SAPbouiCOM.Form, Item As String, Ver As String, Item2 As String, NewVer As String)
        ' The new key is the current maximum DocEntry plus 1 (DocNum gets the same value). Header
        ' fields come from the source row (U_FType, U_CType), from the target item's name, from
        ' the current user, from a fixed quantity of 1 and status 'N', and from the form's
        ' SDate/EDate fields; create and update time are written as HHMM, e.g. 14:05 becomes 1405.
        Dim sInsertBOM As String = " declare @DocEntry integer                                                                                                    
 select @DocEntry=isnull(max(DocEntry),0)+1 from [@SJ_MMSBOMC]                                                                
 INSERT INTO [@SJ_MMSBOMC] ([DocEntry], [DocNum], [Period], [Instance], [Series], [Handwrtten],                                  
 [Canceled], [Object], [LogInst],[UserSign], [Transfered], [Status], [CreateDate], [CreateTime],                              
 [UpdateDate], [UpdateTime], [DataSource],                                                                                    
         [U_PrdCode], [U_PrdName],[U_BOMCode],[U_QTY], [U_Rout], [U_User],                 
         [U_Date],[U_Status],U_FType, U_CType,U_SDate,U_EDate )                                                                              
 select @DocEntry,@DocEntry,MONTH(GETDATE()),0,0,'N','N','SJ_MMSBOMC',NULL,'1', 'N','O',convert(nvarchar(10),getdate() ,112),    
 replace(convert(varchar(5),getdate() ,108),':','' ),                                                                          
 convert(nvarchar(10),getdate() ,112),replace(convert(varchar(5),getdate() ,108),':','' ),'I',
 '" & SqlText(Item2) & "',N'" & SqlText(PublicFun.Get_ItemName(Item2, GlobalObject.Connection)) & "','" & SqlText(NewVer) & "',1,'',N'" & SqlText(GlobalObject.sSysUserName) & "' 
 ,convert(nvarchar(20),getdate() ,112),'N',U_FType, U_CType,'" & SqlText(oForm.Items.Item("SDate").Specific.string) & "','" & SqlText(oForm.Items.Item("EDate").Specific.string) & "' from [@SJ_MMSBOMC] where U_PrdCode = '" & SqlText(Item) & "' and u_bomcode = '" & SqlText(Ver) & "'"
        ' Copies every line of the source document under the new DocEntry, keeping LineId and
        ' VisOrder so the line order matches the source.
        sInsertBOM += "INSERT INTO [@SJ_MMSBOMC1]([DocEntry],[LineId],[VisOrder],[Object] 
  ,[U_ItemCode],[U_ItemName],[U_Father],[U_GROP],[U_LossRate],[U_QTY],[U_EMC],[U_Unit],[U_Warehouse],[U_IMethod],[U_Price],[U_OP],[U_Remark],[U_NQty],[U_BItemCode],[U_BCardCode],[U_CardCode],[U_CardName],[U_LeadTime],[U_Site],[U_PurType]) 
 select @DocEntry,t2.[LineId],t2.[VisOrder],t2.[Object],t2.[U_ItemCode],t2.[U_ItemName],t2.[U_Father],t2.[U_GROP],t2.[U_LossRate],t2.[U_QTY],t2.[U_EMC],t2.[U_Unit],t2.[U_Warehouse],t2.[U_IMethod],t2.[U_Price],t2.[U_OP],t2.[U_Remark],t2.[U_NQty],t2.[U_BItemCode],t2.[U_BCardCode],t2.[U_CardCode],t2.[U_CardName],t2.[U_LeadTime],t2.[U_Site],t2.[U_PurType] 
 from [@SJ_MMSBOMC] t1 left join [@SJ_MMSBOMC1] t2 on t1.DocEntry = t2.DocEntry where t1.U_PrdCode = '" & SqlText(Item) & "' and t1.u_bomcode = '" & SqlText(Ver) & "'  "

        ' Moves the numbering for object 'SJ_BOMC' to the next key, e.g. a new DocEntry of 57 sets
        ' both counters to 58. This runs even when no source header matched, because @DocEntry is
        ' computed from the maximum regardless.
        sInsertBOM += " update nnm1 set nextnumber =  @DocEntry + 1 where objectcode = 'SJ_BOMC'  update onnm set autokey =  @DocEntry + 1 where objectcode = 'SJ_BOMC'"

        ' The whole batch is sent as one command over the shared connection; its result is not
        ' read.
        PublicFun.RecordSet(sInsertBOM, GlobalObject.Connection, "")
    End Sub
    ''' <summary>
    ''' Enables or disables the editable header fields and the line matrix together, based on
    ''' bBoolean.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        ' The click moves focus onto WL_XL before the other items change their enabled state.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("BOMCode").Enabled = bBoolean
        oForm.Items.Item("PrdCode").Enabled = bBoolean
        oForm.Items.Item("QTY").Enabled = bBoolean
        oForm.Items.Item("FType").Enabled = bBoolean
        oForm.Items.Item("Matrix").Enabled = bBoolean
        oForm.Items.Item("CType").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
    End Sub
    ''' <summary>
    ''' Loads the lines of the currently shown document into a fresh document on the form: it reads
    ''' DocNum first, activates menu 1282, and then refills the line data source.
    ''' </summary>
    Private Sub Duplicate(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sDocentry As String
        ' The DocNum text is used as the DocEntry filter in the query below, which relies on
        ' InsertBOM giving both fields the same number.
        sDocentry = oForm.Items.Item("DocNum").Specific.string
        GlobalObject.SboApplication.ActivateMenuItem(1282)
        Dim oBom As SAPbouiCOM.DBDataSource
        oBom = oForm.DataSources.DBDataSources.Item("@SJ_MMSBOMC1")
        oMatrix = oForm.Items.Item("Matrix").Specific
        oMatrix.Clear()
        oBom.Clear()
        ' ISNULL turns missing text fields into '' so SetValue always gets a string; quantity,
        ' loss rate and lead time are passed through as read.
        Dim sSql As String = "SELECT  U_ItemCode, U_ItemName, U_QTY, U_LossRate,U_LeadTime,isnull(U_Unit,''), isnull(U_Warehouse,''), isnull(U_Site,''), isnull(U_BItemCode,''), isnull(U_BCardCode,''),isnull(U_CardCode,''), isnull(U_CardName,'') FROM  [@SJ_MMSBOMC1] where DocEntry='" & SqlText(sDocentry) & "' "
        GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
        If GlobalObject.RecordSet.Length > 0 Then
            For i As Integer = 0 To GlobalObject.RecordSet.Length - 1
                ' Each record is inserted at index i and then filled field by field, so the data
                ' source rows follow the order of the query result.
                oBom.InsertRecord(i)
                oBom.SetValue("U_ItemCode", i, GlobalObject.RecordSet(i)(0))
                oBom.SetValue("U_ItemName", i, GlobalObject.RecordSet(i)(1))
                oBom.SetValue("U_QTY", i, GlobalObject.RecordSet(i)(2))
                oBom.SetValue("U_LossRate", i, GlobalObject.RecordSet(i)(3))
                oBom.SetValue("U_LeadTime", i, GlobalObject.RecordSet(i)(4))
                oBom.SetValue("U_Unit", i, GlobalObject.RecordSet(i)(5))
                oBom.SetValue("U_Warehouse", i, GlobalObject.RecordSet(i)(6))
                oBom.SetValue("U_Site", i, GlobalObject.RecordSet(i)(7))
                oBom.SetValue("U_BItemCode", i, GlobalObject.RecordSet(i)(8))
                oBom.SetValue("U_BCardCode", i, GlobalObject.RecordSet(i)(9))
                oBom.SetValue("U_CardCode", i, GlobalObject.RecordSet(i)(10))
                oBom.SetValue("U_CardName", i, GlobalObject.RecordSet(i)(11))
            Next
            ' The matrix shows nothing new until it is reloaded from the data source after all
            ' rows are set.
            oMatrix.LoadFromDataSource()
        End If
    End Sub
    ''' <summary>
    ''' Freezes the form and enables or disables the editable fields according to
    ''' PublicFun.App_Approve_SetItemStatus for the current user; the bBoolean argument is not used
    ''' in the decision.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        If PublicFun.App_Approve_SetItemStatus(GlobalObject.sSysUserName, oForm, GlobalObject.Connection) Then
            App_ItemStatus(True, oForm)
        Else
            App_ItemStatus(False, oForm)
        End If
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub


#Region "菜单事件创建新窗体"
    ''' <summary>
    ''' Builds the form from the embedded XML resource named in docFormXml before the menu action is
    ''' processed, then sets its modes from the user's rights and shows it.
    ''' </summary>
    Public Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, sTitleKeyName)
            '超级用户
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicFun.Get_FormRight("MRP_BOMC", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    '窗体数据设置
                    Set_FormData(oForm)
                Else
                    ' Without "F" rights the form opens in OK mode limited to view and find, and
                    ' Set_FormData is not called, so the pane and option defaults are not set.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If

            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sets the defaults Item_Click relies on: pane 1 with combo value "A" to match it, Opt1 = 1
    ''' (top-level copy / substitute update), and Opt3 = 1. The form is frozen while they change and
    ''' released afterwards.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)

        oForm.DataSources.UserDataSources.Item("Select").Value = "A"
        oForm.DataSources.UserDataSources.Item("Opt1").Value = 1
        oForm.DataSources.UserDataSources.Item("Opt3").Value = 1
        oForm.PaneLevel = 1
        oForm.Freeze(False)
    End Sub
End Class
End Namespace
