' Registers two SAP Business One user queries under one query category, reads SQL text out of
' embedded resources, and adds user permission tree nodes through the DI API. CreateQueryReport
' and AddUserPermission use the shared SboApplication and SboCompany objects, so the company
' connection must be set before they run. The resource readers build the resource name from the
' product prefix and the file name, and decode the stream as GB2312. Only GetSqlStr passes the
' text through PublicClass.InfoSecurity.Decrypt. CreateTable sets SboCompany to Nothing when it
' finishes, so any work that needs the company must run before it.
Imports System.IO
Imports System.Reflection

Namespace MMS
Partial Public Class CreateDB

    ''' <summary>
    ''' Both queries are saved under the category id returned for "99.MMS报表". The "[%n]" markers are
    ''' Business One query parameters that the user is asked for when the saved query runs. The
    ''' first query is a recursive bill of materials. Its anchor takes the components of the entered
    ''' parent item, or, when the parameter is empty, the components of every parent that is not
    ''' itself a component. Each recursion then adds the components of the previous level.
    ''' </summary>
    Public Shared Sub CreateQueryReport(ByVal sPrdName As String)
        Dim CateId As Integer = PublicClass.DBPubFun.AddQueryCategories(SboApplication, SboCompany, "99.MMS报表")
        Dim queryID As String
        Dim SelectSql As String
        ' The sort path starts as the parent code plus the component code and grows by one code at
        ' each deeper level, so ordering by it keeps every subtree under its parent. Header rows
        ' use the bare parent code at level 0, so they sort first. Example: A has B and B has C,
        ' which gives A (level 0), AB (1) and ABC (2), with names indented by 4 and 8 spaces after
        ' a dot.
        SelectSql = "declare @Code as nvarchar(50) " & vbNewLine _
                & "declare @Count as int " & vbNewLine _
                & "select  @Count = count(*) from OITT t0 where t0.Code = '[%0]' " & vbNewLine _
                & "set	 @Code = '[%0]'; " & vbNewLine _
                & " " & vbNewLine _
                & "with Bom(Father, code, BomLevel,sort,warehouse,Qty,issue) as  " & vbNewLine _
                & "( " & vbNewLine _
                & "    select	it10.father,it10.code,1 as bomlevel,convert(varchar(255),it10.father+it10.code), " & vbNewLine _
                & "			it10.warehouse,it10.quantity,it10.issuemthd " & vbNewLine _
                & "    from itt1 it10 " & vbNewLine _
                & "    where it10.father = @Code or (@Code = '' and it10.father not in (select code from itt1)) " & vbNewLine _
                & "    union all " & vbNewLine _
                & "    select	it11.father,it11.code,bomlevel + 1,convert(varchar(255),rtrim(sort)+it11.code), " & vbNewLine _
                & "			it11.warehouse,it11.quantity,it11.issuemthd " & vbNewLine _
                & "    from itt1 it11 " & vbNewLine _
                & "        inner join Bom it12 on it11.father = it12.code  " & vbNewLine _
                & ") " & vbNewLine _
                & " " & vbNewLine _
                & "select	t1.ItemCode as 产成品,t0.fItemName as 品名,t0.bomlevel as 深度, " & vbNewLine _
                & "		t2.ItemCode as 物料号码,t0.itemname as 物料描述,t0.qty as 数量, " & vbNewLine _
                & "		t3.WhsCode as 仓库,case t0.issue when 'M' then N'手动' when 'B' then N'倒冲' end as 发货方法 " & vbNewLine _
                & "from (  select	null as father,null as fItemName,it10.sort,it10.bomlevel,it10.code,  " & vbNewLine _
                & "				'.'+ space((it10.bomlevel)*4) + it11.itemname as itemname,it10.qty,it10.warehouse, " & vbNewLine _
                & "				it10.issue " & vbNewLine _
                & "		from bom as it10 " & vbNewLine _
                & "			left join oitm as it11 on it10.code = it11.itemcode " & vbNewLine _
                & "		union all  " & vbNewLine _
                & "		select distinct it12.father,it13.itemname,it12.father,0,null,null,null,null,null " & vbNewLine _
                & "		from itt1 as it12 " & vbNewLine _
                & "			left join oitm as it13 on it12.father = it13.itemcode " & vbNewLine _
                & "		where it12.father = @Code or (@Code = '' and it12.father not in (select code from itt1)) " & vbNewLine _
                & "		) t0 " & vbNewLine _
                & "	left join OITM t1 on t1.ItemCode = t0.father " & vbNewLine _
                & "	left join OITM t2 on t2.ItemCode = t0.code  " & vbNewLine _
                & "	left join OWHS t3 on t3.WhsCode = t0.warehouse " & vbNewLine _
                & "order by sort  " & vbNewLine _
                & " " & vbNewLine _
                & "for browse "
        queryID = PublicClass.DBPubFun.AddQuery(SboApplication, SboCompany, CateId, "99.01.物料清单报表", SelectSql)

        ' Lists the maintenance lines of registrations whose U_WddStatus is 'P', joined to the
        ' equipment tables by code and line number. Each text filter is skipped when its parameter
        ' is empty. The pair %4 and %5 is an inclusive range on U_BYDate, and either end may be
        ' left open.
        SelectSql = " select t3.Code 设备代码,t3.Name 设备名称,t1.U_BYDate 实际保养日期,t1.U_BYLevel 保养级别,t1.U_BYContent 保养内容,t1.U_IsUp 是否更换零部件,t1.U_Remark 备注, " &
        " t0.U_DocDate 登记日期,t0.U_User 登记人,t0.DocNum 登记单号   " &
        " from [@SJ_MMSMAIN] t0 left join [@SJ_MMSMAIN1] t1 on t0.DocEntry=t1.DocEntry   " &
        " left join [@SJ_MMSWCGP2] t2 on t0.U_Code=t2.Code and t1.U_VisOrder=t2.LineId " &
        " left join [@SJ_MMSWCGP] t3 on t2.Code=t3.Code " &
        " where t0.U_WddStatus='P'   " &
        " and (t3.Code Like '%%[%0]%%' or [%0] = '')   " &
        " and (t3.Name Like '%%[%1]%%' or [%1] = '')   " &
        " and (t1.U_BYLevel Like '%%[%2]%%' or [%2] = '')   " &
        " and (t1.U_BYContent Like '%%[%3]%%' or [%3] = '')   " &
        " and (t0.U_BYDate >=[%4] or [%4] = '') and ( t0.U_BYDate <=[%5] or [%5] = '')   " &
        " order by t3.Code,t1.U_BYLevel,t1.U_BYContent,t0.U_BYDate "
        queryID = PublicClass.DBPubFun.AddQuery(SboApplication, SboCompany, CateId, "99.02.设备保养登记查询", SelectSql)
    End Sub

    ''' <summary>
    ''' Builds the tables through Base_Table, tells the user to restart, then drops the company
    ''' reference and forces a collection. Any exception in these steps makes the result False.
    ''' </summary>
    Private Function CreateTable(ByVal sPrdName As String) As Boolean
        CreateTable = True

        Try
            Base_Table(sPrdName)

            CreateTable = True

            SboApplication.MessageBox("创建完毕,保证系统正常运行，请重新启动SBO系统!")

            SboCompany = Nothing
            GC.Collect()
        Catch ex As Exception
            CreateTable = False
        End Try
        Return CreateTable
    End Function

    ''' <summary>
    ''' The resource name is sPrdName, a dot, then sFileName, so the file must be embedded under
    ''' that prefix. The text is returned as stored.
    ''' </summary>
    Private Shared Function GetSqlStr_NoDecrypt(ByRef sFileName As String, ByVal sPrdName As String) As String
        Dim text As String
        Dim sResName As String = sPrdName + "." + sFileName
        Dim objStream As Stream

        objStream = Assembly.GetExecutingAssembly.GetManifestResourceStream(sResName)
        Dim reader As New StreamReader(objStream, System.Text.Encoding.GetEncoding("GB2312"))
        text = reader.ReadToEnd

        Return text
    End Function

    ''' <summary>
    ''' Uses the same lookup and GB2312 decoding as GetSqlStr_NoDecrypt, but the resource holds
    ''' encrypted text that Decrypt turns back into SQL.
    ''' </summary>
    Private Shared Function GetSqlStr(ByRef sFileName As String, ByVal sPrdName As String) As String
        Dim text As String
        Dim sResName As String = sPrdName + "." + sFileName
        Dim objStream As Stream

        objStream = Assembly.GetExecutingAssembly.GetManifestResourceStream(sResName)
        Dim reader As New StreamReader(objStream, System.Text.Encoding.GetEncoding("GB2312"))
        text = PublicClass.InfoSecurity.Decrypt(reader.ReadToEnd)

        Return text
    End Function

    Private Sub AddQuery()
    End Sub

    ''' <summary>
    ''' Reads an embedded resource as plain GB2312 text, the same way GetSqlStr_NoDecrypt does.
    ''' </summary>
    Private Shared Function Get_AuthFile(ByRef sFileName As String, ByVal sPrdName As String) As String
        Dim text As String
        Dim sResName As String = sPrdName + "." + sFileName
        Dim objStream As Stream

        objStream = Assembly.GetExecutingAssembly.GetManifestResourceStream(sResName)
        Dim reader As New StreamReader(objStream, System.Text.Encoding.GetEncoding("GB2312"))
        text = reader.ReadToEnd

        Return text
    End Function

    ''' <summary>
    ''' Adds one node to the user permission tree. ParentID places the node under an existing node,
    ''' and a nonempty FormType links it to that form type. A nonzero result from Add is only read
    ''' through GetLastError into local variables, and the method then returns normally. Exceptions
    ''' leave the method once Finally has run.
    ''' </summary>
    Public Shared Sub AddUserPermission(ByRef PermissionId As String, ByRef PermissionName As String, Optional ByRef FormType As String = "", Optional ByRef ParentID As String = "", Optional ByRef Options As SAPbobsCOM.BoUPTOptions = SAPbobsCOM.BoUPTOptions.bou_FullReadNone)
        Dim mUserPermission As SAPbobsCOM.UserPermissionTree = Nothing
        Dim lErrCode As Integer
        Dim sErrMsg As String = ""
        Try
            mUserPermission = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
            mUserPermission.PermissionID = PermissionId
            mUserPermission.Name = PermissionName
            mUserPermission.Options = Options
            mUserPermission.ParentID = ParentID
            If FormType <> "" Then
                mUserPermission.UserPermissionForms.FormType = FormType
            End If
            If mUserPermission.Add <> 0 Then
                SboCompany.GetLastError(lErrCode, sErrMsg)
            Else
            End If
        Finally
            ' Releases the DI API object explicitly so the COM reference is freed without waiting
            ' for the garbage collector.
            If System.Runtime.InteropServices.Marshal.IsComObject(mUserPermission) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(mUserPermission)
            mUserPermission = Nothing
            GC.Collect()
        End Try
    End Sub

End Class

Public Class UnInstall

    Public Function UnInstallStr(ByVal sPrdName As String) As String
        Try
        Catch ex As Exception
            UnInstallStr = ""
        End Try
    End Function
End Class

End Namespace
