Namespace PublicClass
    ''' <summary>
    ''' 通过 DI API 的元数据对象创建用户表、用户字段、UDO、查询目录、查询、格式化搜索和预警(CreateDB 使用)。
    ''' 每个函数在 Add 失败时把 DI 的错误信息显示在状态栏并返回失败; 用户表与 UDO 已存在时直接返回成功。
    ''' </summary>
    Public Module DBPubFun

        ''' <summary>sTableName 不带 @</summary>
        Public Function AddUserTable(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sTableName As String, ByVal sDescription As String, ByVal TableType As SAPbobsCOM.BoUTBTableType) As Boolean
            Dim oTable As SAPbobsCOM.UserTablesMD = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            ' An existing table counts as success, so rerunning setup is harmless, but the
            ' description and type of an existing table are left unchanged.
            If oTable.GetByKey(sTableName) Then Return True
            oTable.TableName = sTableName
            oTable.TableDescription = sDescription
            oTable.TableType = TableType
            Return Check_Add(SboApplication, SboCompany, oTable.Add, sTableName)
        End Function

        ''' <summary>
        ''' sTableName: 用户表带 @(如 "@SJ_MMSNSET"), 系统表不带(如 "RDR1"); 字段名不带 U_。
        ''' sValidValues 形如 "Y-是,N-否"(代码-描述, 逗号分隔), sDefaultValue 为其中的代码。
        ''' </summary>
        Public Function AddUserField(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sTableName As String, ByVal sFieldName As String, ByVal sDescription As String, ByVal FieldType As SAPbobsCOM.BoFieldTypes, ByVal iSize As Integer, Optional ByVal SubType As SAPbobsCOM.BoFldSubTypes = SAPbobsCOM.BoFldSubTypes.st_None, Optional ByVal sLinkedTable As String = "", Optional ByVal sValidValues As String = "", Optional ByVal sDefaultValue As String = "") As Boolean
            Dim oField As SAPbobsCOM.UserFieldsMD = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = sTableName
            oField.Name = sFieldName
            oField.Description = sDescription
            oField.Type = FieldType
            oField.SubType = SubType
            ' Only alphanumeric and numeric fields take an edit size; for every other type iSize
            ' is ignored and the default size applies.
            If FieldType = SAPbobsCOM.BoFieldTypes.db_Alpha Or FieldType = SAPbobsCOM.BoFieldTypes.db_Numeric Then oField.EditSize = iSize
            If sLinkedTable <> "" Then oField.LinkedTable = sLinkedTable
            If sValidValues <> "" Then
                ' The list is split on commas and each pair on its first dash, so "Y-是,N-否" gives
                ' Y/是 and N/否, and "A-B-C" gives value A with description B-C. Spaces are not
                ' trimmed, so "Y-是, N-否" would give the value " N".
                For Each sPair As String In sValidValues.Split(","c)
                    Dim i As Integer = sPair.IndexOf("-"c)
                    ' A pair with no dash, such as "X", is used as both the value and the
                    ' description.
                    oField.ValidValues.Value = If(i < 0, sPair, sPair.Substring(0, i))
                    oField.ValidValues.Description = If(i < 0, sPair, sPair.Substring(i + 1))
                    ' Each pair fills the current valid-value row, and Add then starts the next
                    ' row, so values keep the order they have in sValidValues.
                    oField.ValidValues.Add()
                Next
            End If
            If sDefaultValue <> "" Then oField.DefaultValue = sDefaultValue
            ' The failure message names the field as table plus U_ name, for example
            ' "@SJ_MMSNSET.U_Flag", so the user can see which field failed.
            Return Check_Add(SboApplication, SboCompany, oField.Add, sTableName & ".U_" & sFieldName)
        End Function

        ''' <summary>单据类 UDO; sTableName 为主表(不带 @), sChildTables 为明细表</summary>
        Public Function AddUDO(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sCode As String, ByVal sName As String, ByVal sTableName As String, ByVal ParamArray sChildTables() As String) As Boolean
            Return Add_UserObject(SboApplication, SboCompany, sCode, sName, sTableName, SAPbobsCOM.BoUDOObjType.boud_Document, sChildTables)
        End Function

        ''' <summary>主数据类 UDO</summary>
        Public Function AddMasterUDO(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sCode As String, ByVal sName As String, ByVal sTableName As String, ByVal ParamArray sChildTables() As String) As Boolean
            Return Add_UserObject(SboApplication, SboCompany, sCode, sName, sTableName, SAPbobsCOM.BoUDOObjType.boud_MasterData, sChildTables)
        End Function

        Private Function Add_UserObject(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sCode As String, ByVal sName As String, ByVal sTableName As String, ByVal ObjectType As SAPbobsCOM.BoUDOObjType, ByVal sChildTables() As String) As Boolean
            Dim oUDO As SAPbobsCOM.UserObjectsMD = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
            ' As with tables, a UDO whose code already exists returns success without being
            ' changed.
            If oUDO.GetByKey(sCode) Then Return True
            oUDO.Code = sCode
            oUDO.Name = sName
            oUDO.TableName = sTableName
            oUDO.ObjectType = ObjectType
            oUDO.CanFind = SAPbobsCOM.BoYesNoEnum.tYES
            oUDO.CanDelete = SAPbobsCOM.BoYesNoEnum.tYES
            ' An empty ParamArray adds no child tables. Child tables are registered in the order
            ' they are passed.
            For Each sChild As String In sChildTables
                oUDO.ChildTables.TableName = sChild
                oUDO.ChildTables.Add()
            Next
            Return Check_Add(SboApplication, SboCompany, oUDO.Add, sCode)
        End Function

        ''' <summary>返回新目录的编号, 失败时返回 0</summary>
        Public Function AddQueryCategories(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sName As String) As Integer
            Dim oCategory As SAPbobsCOM.QueryCategories = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
            oCategory.Name = sName
            ' A result of 0 means failure, so callers should check for 0 before passing the number
            ' to AddQuery as iCategory.
            If Not Check_Add(SboApplication, SboCompany, oCategory.Add, sName) Then Return 0
            Dim sKey As String = ""
            ' GetNewObjectCode gives the key of the object just added, so nothing may be added
            ' between the Add above and this call.
            SboCompany.GetNewObjectCode(sKey)
            ' Val reads the leading number, so "7" becomes 7; a key with no leading digits becomes
            ' 0.
            Return CInt(Val(sKey))
        End Function

        ''' <summary>在目录 iCategory 下保存查询, 返回查询的键(SetQuery/AddAlarm 使用), 失败时返回 ""</summary>
        Public Function AddQuery(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal iCategory As Integer, ByVal sName As String, ByVal sQuery As String) As String
            Dim oQuery As SAPbobsCOM.UserQueries = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
            oQuery.QueryCategory = iCategory
            oQuery.QueryDescription = sName
            oQuery.Query = sQuery
            ' An empty return marks failure. SetQuery and AddAlarm reject an empty key, so a
            ' failed query stops the steps that depend on it.
            If Not Check_Add(SboApplication, SboCompany, oQuery.Add, sName) Then Return ""
            Dim sKey As String = ""
            ' The key is returned as a string and is only turned back into a number by SetQuery
            ' and AddAlarm, through CInt(Val(...)).
            SboCompany.GetNewObjectCode(sKey)
            Return sKey
        End Function

        ''' <summary>把查询绑定到窗体 sFormID 的项目 sItemID(矩阵列 sColumnID, 表头字段为 "-1") 作为格式化搜索</summary>
        Public Function SetQuery(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sQueryString As String, ByVal sFormID As String, ByVal sItemID As String, ByVal sColumnID As String) As Boolean
            ' This guard makes a failed AddQuery, which returns "", end here with False before any
            ' DI object is created.
            If sQueryString = "" Then Return False
            Dim oSearch As SAPbobsCOM.FormattedSearches = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches)
            oSearch.FormID = sFormID
            oSearch.ItemID = sItemID
            ' For a header field the column is "-1"; for a matrix it is the column's ID.
            oSearch.ColumnID = sColumnID
            oSearch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsaQuery
            ' The key is converted in the same way as in AddQueryCategories, so "12" becomes 12; a
            ' non-empty key with no leading digits would be passed on as 0.
            oSearch.QueryID = CInt(Val(sQueryString))
            ' The label has the form form.item.column, for example "F.I.-1" for a header field.
            Return Check_Add(SboApplication, SboCompany, oSearch.Add, sFormID & "." & sItemID & "." & sColumnID)
        End Function

        ''' <summary>按查询建立预警, 每 iInterval 个 FrequencyType(小时/天) 运行一次</summary>
        Public Function AddAlarm(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal sQueryString As String, ByVal sName As String, ByVal iInterval As Integer, ByVal FrequencyType As SAPbobsCOM.AlertManagementFrequencyType) As Boolean
            If sQueryString = "" Then Return False
            Dim oAlert As SAPbobsCOM.AlertManagement = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAlertManagement)
            oAlert.Name = sName
            ' This uses the same key as SetQuery, so one AddQuery result can feed both a formatted
            ' search and an alert.
            oAlert.QueryID = CInt(Val(sQueryString))
            ' Together with FrequencyType this sets the schedule: an interval of 2 with hours runs
            ' the query every two hours.
            oAlert.FrequencyInterval = iInterval
            oAlert.FrequencyType = FrequencyType
            oAlert.Active = SAPbobsCOM.BoYesNoEnum.tYES
            Return Check_Add(SboApplication, SboCompany, oAlert.Add, sName)
        End Function

        ''' <summary>
        ''' Add has already run while the arguments were evaluated, so lRetCode is its result.
        ''' Because nothing else has called DI since then, GetLastError still holds this failure.
        ''' </summary>
        Private Function Check_Add(ByVal SboApplication As SAPbouiCOM.Application, ByVal SboCompany As SAPbobsCOM.Company, ByVal lRetCode As Integer, ByVal sObject As String) As Boolean
            ' DI Add returns 0 on success; any other code is treated as failure.
            If lRetCode = 0 Then Return True
            Dim lErrCode As Integer
            Dim sErrMsg As String = ""
            SboCompany.GetLastError(lErrCode, sErrMsg)
            ' The third argument marks the message as an error. The text reads "sObject: error
            ' message" on the status bar, and only False is returned to the caller.
            SboApplication.SetStatusBarMessage(sObject & ": " & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return False
        End Function
    End Module
End Namespace
