Imports PublicClass.DBPubFun
Namespace MMS
Partial Public Class CreateDB

    ''' <summary>
    ''' 核心用户表: 各窗体读写(DBDataSources、SQL 中的 [@表])而 Base_Table 未建的用户表及其字段,
    ''' 窗体以 UDO 存取的主表及其明细表建好之后注册 UDO(代码为表名去掉 MMS, 如 SJ_MMSDSPH -> SJ_DSPH)。
    ''' </summary>
    Public Shared Sub Core_Table(ByVal sPrdName As String)
        ' Core_Table is a flat run of Add_Table calls, and each table group is followed by the UDO
        ' call that names it, so the tables a UDO lists are created above it. SJ_BACT passes an
        ' empty field list, which Add_Fields splits into no entries, so this table gets no user
        ' fields.
        Add_Table("SJ_BACT", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        ' In this file AddMasterUDO goes with bott_MasterData headers and AddUDO with
        ' bott_Document ones. After the company come the UDO code, its name and the header table,
        ' written without the @ that the field calls use; for SJ_BACT all three are the same
        ' string.
        AddMasterUDO(SboApplication, SboCompany, "SJ_BACT", "SJ_BACT", "SJ_BACT")
        ' DocDate:D becomes a date field and Remark:M a 254-character alpha field. DocType, SHDoc,
        ' Status, User and WddStatus carry no suffix, so each becomes a 50-character alpha field
        ' whose description is its own name.
        Add_Table("SJ_BCPS", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocType,Remark:M,SHDoc,Status,User,WddStatus")
        ' SJ_BCPS1 is typed bott_DocumentLines so it can sit under the bott_Document header above.
        ' Qty:Q turns into a float with the quantity subtype, and ItemName:N and WhsName:N into
        ' 100-character alpha fields.
        Add_Table("SJ_BCPS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,ItemGG,ItemName:N,Qty:Q,WareCode,WhsName:N,WODOC")
        ' The arguments after the header table are the line tables. SJ_BCPS has one, while
        ' SJ_COST, SJ_CROP and others further down pass two or more.
        AddUDO(SboApplication, SboCompany, "SJ_BCPS", "SJ_BCPS", "SJ_BCPS", "SJ_BCPS1")
        ' SJ_BEPO1 is bott_NoObject and no UDO call follows it. The list is split over two source
        ' lines with &. The comma that ends the first part keeps OrderDoc and OrderLine apart;
        ' without it the joined string would hold one field named OrderDocOrderLine.
        Add_Table("SJ_BEPO1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "ItemCode,ItemName:N,NewPrice:P,NewQty:Q,NewTotal:S,OldPrice:P,OldQty:Q,OldTotal:S,OrderDate:D,OrderDoc," &
            "OrderLine")
        ' SJ_BPPR here and SJ_BPSR below get identical header and line field lists. A change to
        ' one list has to be copied to the other for the two tables to stay alike.
        Add_Table("SJ_BPPR", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,CardType,Currency,Discount:Q,DocDate:D,DocType,DocUser,PricList,SDate:D,Status")
        Add_Table("SJ_BPPR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Currency,ItemCode,ItemName:N,NPrice:P,SDate:D")
        AddUDO(SboApplication, SboCompany, "SJ_BPPR", "SJ_BPPR", "SJ_BPPR", "SJ_BPPR1")
        ' Add_Fields has no percent or rate suffix, so Discount is stored as a quantity-subtype
        ' float. PassRate, LossRate and Rate in later tables are stored the same way.
        Add_Table("SJ_BPSR", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,CardType,Currency,Discount:Q,DocDate:D,DocType,DocUser,PricList,SDate:D,Status")
        Add_Table("SJ_BPSR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Currency,ItemCode,ItemName:N,NPrice:P,SDate:D")
        AddUDO(SboApplication, SboCompany, "SJ_BPSR", "SJ_BPSR", "SJ_BPSR", "SJ_BPSR1")
        Add_Table("SJ_CHESPEB", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DWGCode,ItemCode,ItemName:N,ItemType")
        Add_Table("SJ_CHESPEB1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ChePrj,CheStd")
        AddUDO(SboApplication, SboCompany, "SJ_CHESPEB", "SJ_CHESPEB", "SJ_CHESPEB", "SJ_CHESPEB1")
        ' SJ_CKCJ and SJ_XQGX near the end of Core_Table get the same header field list, DocDate,
        ' DocUser, ItemCode, ItemName, OriginOf, Spec and Status.
        Add_Table("SJ_CKCJ", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,ItemCode,ItemName:N,OriginOf,Spec,Status")
        ' Field names go to AddUserField exactly as written. Here status is passed in lower case,
        ' while the header above uses Status.
        Add_Table("SJ_CKCJ1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AbsEntry,BatchNum,Checked,ExpDate:D,PExpDate:D,status,CKxpDate:D,DistNumber,InDate:D,ItemCode,ItemName:N,MnfDate:D")
        AddUDO(SboApplication, SboCompany, "SJ_CKCJ", "SJ_CKCJ", "SJ_CKCJ", "SJ_CKCJ1")
        ' UserName:N gives SJ_CONF a 100-character UserName. Server, DbUser, DbPwd, Password and
        ' the other unsuffixed fields get 50 characters.
        Add_Table("SJ_CONF", SAPbobsCOM.BoUTBTableType.bott_MasterData, "CompanyDB,DbPwd,DbUser,IsGY,LicenseS,Password,Server,UserName:N")
        AddMasterUDO(SboApplication, SboCompany, "SJ_CONF", "SJ_CONF", "SJ_CONF")
        ' AcctName:N and MareMemo:M get 100 and 254 characters. JourEnt, MareDoc and RevDoc carry
        ' no suffix, so they are stored as 50-character alpha fields, not numbers.
        Add_Table("SJ_COST", SAPbobsCOM.BoUTBTableType.bott_Document, "AcctCode,AcctName:N,ChkWs,DocDate:D,JourEnt,MareDoc,MareMemo:M,PostPerd,RevDoc,Status,TaxDate:D")
        Add_Table("SJ_COST1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,AcctName:N,BalanceNC:S,BalanceND:S,BalanceNM:S,CostType,ItemCode,WorkShop")
        ' Amount fields such as JJMFee, ManFee and CostSum use :S for the sum subtype, and
        ' WIPPrice uses :P. CostItem, CostOneB and CostOneP have no suffix and are created as
        ' 50-character text.
        Add_Table("SJ_COST2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AccoPack,BOnhand:Q,BoxQty:Q,CmpltQty:Q,CostItem,CostItemF,CostOneB,CostOneP,CostSum:S,DTpacks,DurstQty:Q," &
            "EOnhand:Q,IOnhand:Q,ItemCode,ItemGroup,ItemName:N,JJMFee:S,JZFee:S,ManFee:S,NowOnhand:Q,OTFee:S,QBY1,SDFee:S," &
            "WIPPrice:P,WorkSum:S,WXFee:S,YOnhand:Q,ZJFee:S,ZLFee:S")
        ' SJ_COST takes two line tables, SJ_COST1 and SJ_COST2, in that order; both were created
        ' with bott_DocumentLines just above.
        AddUDO(SboApplication, SboCompany, "SJ_COST", "SJ_COST", "SJ_COST", "SJ_COST1", "SJ_COST2")
        Add_Table("SJ_CRBA", SAPbobsCOM.BoUTBTableType.bott_Document, "Batch,ChkPDoc,ChkPLine,Date:D,ItemCode,ItemName:N,Qty:Q,User")
        Add_Table("SJ_CRBA1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Batch,MInDate:D,Qty:Q,ZInDate:D")
        AddUDO(SboApplication, SboCompany, "SJ_CRBA", "SJ_CRBA", "SJ_CRBA", "SJ_CRBA1")
        ' GoodQty:Q is a quantity float, but GoodQty2 has no suffix and becomes a 50-character
        ' alpha field. The same pair occurs in SJ_DNJL, SJ_ONIR, SJ_OULG, SJ_PCIR, SJ_PRIR and
        ' several line tables.
        Add_Table("SJ_CRIR", SAPbobsCOM.BoUTBTableType.bott_Document, "BadRes,BatchNo,BResult,CheckUser,ChkDate:D,ChkPDoc,ChkPLine,ChkQty:Q,ChkTime,ComQty:Q,DocUser," &
            "FResult,GoodQty:Q,GoodQty2,ItemCode,ItemName:N,LQty:Q,PassRate:Q,PrtDate:D,SQty:Q")
        ' This inspection line list recurs unchanged for SJ_ONIR1, SJ_OULG1, SJ_PCIR1 and
        ' SJ_PRIR1, and SJ_DNJL1 adds TWarehouse to it. Keep them matching when the inspection
        ' lines change.
        Add_Table("SJ_CRIR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Data,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,Remark:M,Result")
        AddUDO(SboApplication, SboCompany, "SJ_CRIR", "SJ_CRIR", "SJ_CRIR", "SJ_CRIR1")
        ' DYqty:Q is a float and DYqty2 is 50-character text. Flags such as ISDY, ISTl and Wprint
        ' also carry no suffix and are stored as text.
        Add_Table("SJ_CROP", SAPbobsCOM.BoUTBTableType.bott_Document, "CRWhsCode,CRWhsName:N,DocStatus,DueDate:D,DYqty:Q,DYqty2,DYtype,ISDY,ISTl,MatCode,MOutDoc,MSTDoc,MTLDoc," &
            "ProtCode,Qty:Q,StartDate:D,TaxDate:D,User,WareCode,Wprint,ZInDoc,ZSTDoc")
        Add_Table("SJ_CROP1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,ActFPQty:Q,ActQty:Q,BQQty:Q,Choose,Count:Q,CQKD,CRItemGG,FPQty:Q,itemcode,ItemGG," &
            "MItemCode,MItemGG,MItemName:N,ProtCode,ProtName:N,Quantity:Q,TLQty:Q,TWhsCode,TWhsName:N,Unit,WareCode," &
            "WhsName:N,WXQty:Q,ZS")
        ' Count:Q and Rate:Q become quantity floats, and MatPrice:P is the only price field in
        ' this line table.
        Add_Table("SJ_CROP2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,AcctName:N,ActQty:Q,Area,Batch,BomQty:Q,BQQty:Q,Bulk,Choose,Count:Q,CQKD,CRItemGG," &
            "Entrepot,GoodQty:Q,GoodQty2,ItemGG,JYJSQty:Q,JYQty:Q,MatCode,MatName:N,MatPrice:P,MInDate:D,MItemCode,MItemGG," &
            "MItemName:N,MJQty:Q,MQty:Q,PQty:Q,ProtCode,Quantity:Q,Rate:Q,TWhsCode,TWhsName:N,Unit,WhsName:N,ZInDate:D,ZS")
        ' SJ_CROP registers SJ_CROP1 and SJ_CROP2 as its two line tables.
        AddUDO(SboApplication, SboCompany, "SJ_CROP", "SJ_CROP", "SJ_CROP", "SJ_CROP1", "SJ_CROP2")
        ' SJ_DNJL repeats the SJ_CRIR header fields and adds CardCode, CardName, ItemInDt, PurDoc,
        ' PurLine, PvalRow and WhsCode.
        Add_Table("SJ_DNJL", SAPbobsCOM.BoUTBTableType.bott_Document, "BadRes,BatchNo,BResult,CardCode,CardName:N,CheckUser,ChkDate:D,ChkPDoc,ChkPLine,ChkQty:Q,ChkTime," &
            "ComQty:Q,DocUser,FResult,GoodQty:Q,GoodQty2,ItemCode,ItemInDt:D,ItemName:N,LQty:Q,PassRate:Q,PrtDate:D,PurDoc," &
            "PurLine,PvalRow,SQty:Q,WhsCode")
        Add_Table("SJ_DNJL1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Data,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,Remark:M,Result,TWarehouse")
        AddUDO(SboApplication, SboCompany, "SJ_DNJL", "SJ_DNJL", "SJ_DNJL", "SJ_DNJL1")
        Add_Table("SJ_DNQC", SAPbobsCOM.BoUTBTableType.bott_Document, "CadsGroup,CardCode,CardName:N,CheckUser,DocDate:D,DocTime,DocType,DocUser,ItemCode,PrtDate:D,Qty:Q," &
            "Status")
        ' BaseEntry, BaseLine and BaseType carry no suffix here, so they are held as 50-character
        ' text, not numbers.
        Add_Table("SJ_DNQC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseEntry,BaseLine,BaseType,BatchNo,CardCode,CardName:N,CheckUser,ChkQty:Q,Choose," &
            "ClaimDate:D,ClaimTime,DNDoc,FResult,FWarehouse,GoodQty:Q,InQty:Q,IsBatch,IsCheck,IsCreate,IsReturn,ItemCode," &
            "ItemGG,ItemName:N,LQty:Q,MLocation,MWarehouse,PurDoc,PurLine,TLocation,TWarehouse,Unit")
        AddUDO(SboApplication, SboCompany, "SJ_DNQC", "SJ_DNQC", "SJ_DNQC", "SJ_DNQC1")
        ' The SJ_GDOD header gets no user fields. Its only field in either table is SJ_lbk7 on the
        ' line table, a 50-character alpha field.
        Add_Table("SJ_GDOD", SAPbobsCOM.BoUTBTableType.bott_Document, "")
        Add_Table("SJ_GDOD1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "SJ_lbk7")
        AddUDO(SboApplication, SboCompany, "SJ_GDOD", "SJ_GDOD", "SJ_GDOD", "SJ_GDOD1")
        ' SJ_ICCA is created with no user fields, yet it is still registered as a master-data UDO.
        Add_Table("SJ_ICCA", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_ICCA", "SJ_ICCA", "SJ_ICCA")
        ' IntWHNO and OutWHNO carry no suffix and become 50-character text fields.
        Add_Table("SJ_INTSA", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,IntWHNO,NCardCode,NCardName:N,OutWHNO")
        Add_Table("SJ_INTSA1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BatchNum,BatchQty:Q,CardCode,CardName:N,ItemCode,ItemName:N,NBatchNum,NBatchQty:Q,NCardCode," &
            "NCardName:N,NSalCode,NSales,Qty:Q,WhsCodeIn,WhsCodeOut")
        AddUDO(SboApplication, SboCompany, "SJ_INTSA", "SJ_INTSA", "SJ_INTSA", "SJ_INTSA1")
        ' NAME:N is passed in capitals, as written, and becomes a 100-character field.
        Add_Table("SJ_INVC", SAPbobsCOM.BoUTBTableType.bott_Document, "BanDo,CardCode,CardName:N,CheckUser,ClaimDate:D,ClaimTime,DateFrom:D,DateTo:D,DocDate:D,DocTime," &
            "DocUser,NAME:N,PostDate:D,PRTDate:D,Status,Type,WorkShop")
        ' This list runs over four source lines, and each break falls right after a comma, so no
        ' two names are joined. LQty:Q is a float, while LQty3, with no suffix, is 50-character
        ' text.
        Add_Table("SJ_INVC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseEntry,BaseLine,BaseNum,BaseType,BatchNo,CardCode,CardName:N,Check,CheckO,CheckUser," &
            "ChkQty:Q,Choose,ClaimDate:D,ClaimTime,DocType,DueDate:D,DueTime,FResult,GoodQty:Q,GoodQty2,InQty:Q,IsByPro," &
            "IsCheck,IsCheckO,IsCreate,IsDefault,IsReturn,IssDoc,IssLine,ItemCode,ItemName:N,Location,LQty:Q,LQty3," &
            "MLocation,MWhsCode,OWORLine,OWORNO,PlanQty:Q,ProLine,SGDoc,SQty:Q,Status,STDoc,Subcont,Warehouse,XBDoc,YJTDoc")
        Add_Table("SJ_INVC2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "FWarehouse,ItemCode,ItemName:N,OWORNO,PlanQty:Q")
        ' SJ_INVC lists SJ_INVC1 and SJ_INVC2 as its line tables.
        AddUDO(SboApplication, SboCompany, "SJ_INVC", "SJ_INVC", "SJ_INVC", "SJ_INVC1", "SJ_INVC2")
        Add_Table("SJ_ITPC", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_ITPC", "SJ_ITPC", "SJ_ITPC")
        Add_Table("SJ_LHWO", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,PrdEntry,Status")
        ' PDay has no suffix and is 50-character text, while PrdDays:Q beside it is a quantity
        ' float.
        Add_Table("SJ_LHWO1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "DueDate:D,ItemCode,ItemGG,ItemName:N,MaxPrdQty:Q,PDay,PlannedQty:Q,PostDate:D,PrdDays:Q,StartDate:D,SupplCode," &
            "WODoc,YPQty:Q")
        Add_Table("SJ_LHWO2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOM,DTL010,IsPC,NumAtCard,ORLN,ORNO,PrdEntry,Qty:Q,Rout,SupplCode,WODoc,WOQty:Q")
        ' SJ_LHWO takes two line tables, SJ_LHWO1 and SJ_LHWO2.
        AddUDO(SboApplication, SboCompany, "SJ_LHWO", "SJ_LHWO", "SJ_LHWO", "SJ_LHWO1", "SJ_LHWO2")
        ' SJ_LOCO and SJ_LOKD get the same header and line field lists. MinVote, RangeFrom and
        ' RangeTo have no suffix and are stored as 50-character text.
        Add_Table("SJ_LOCO", SAPbobsCOM.BoUTBTableType.bott_Document, "LoptCode,LoptName:N,Remark:M,Status")
        Add_Table("SJ_LOCO1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "City,Country,LomkCode,MinVote,Price:P,RangeFrom,RangeTo,SecType,State")
        AddUDO(SboApplication, SboCompany, "SJ_LOCO", "SJ_LOCO", "SJ_LOCO", "SJ_LOCO1")
        Add_Table("SJ_LOKD", SAPbobsCOM.BoUTBTableType.bott_Document, "LoptCode,LoptName:N,Remark:M,Status")
        Add_Table("SJ_LOKD1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "City,Country,LomkCode,MinVote,Price:P,RangeFrom,RangeTo,SecType,State")
        AddUDO(SboApplication, SboCompany, "SJ_LOKD", "SJ_LOKD", "SJ_LOKD", "SJ_LOKD1")
        Add_Table("SJ_MHS", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,User,UserDate:D")
        ' ManHour:Q is a quantity float and NewTotal:S a sum float, the same subtypes given to
        ' NewQty and NewTotal on SJ_BEPO1.
        Add_Table("SJ_MHS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Date:D,EmpCode,EmpName:N,ManHour:Q,NewPrice:P,NewQty:Q,NewTotal:S")
        AddUDO(SboApplication, SboCompany, "SJ_MHS", "SJ_MHS", "SJ_MHS", "SJ_MHS1")
        ' FMemo:M gets 254 characters and PrdName:N gets 100; BOMCode, CType and the other
        ' unsuffixed fields get 50.
        Add_Table("SJ_MMS010H", SAPbobsCOM.BoUTBTableType.bott_Document, "BOMCode,ChaStatus,CreateNO,CType,DocDate:D,FMemo:M,FType,PrdCode,PrdName:N,SDate:D,Status,User")
        Add_Table("SJ_MMS010L", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BCardCode,BGMod,BItemCode,BOMCode,BOMS,CardCode,CardName:N,IMethod,IsInt,LeadTime:Q," &
            "LossRate:Q,NDisRate:Q,NEnlarge,NEnlPrice:P,NewQTY:Q,NewSite,NItemCode,NItemName:N,NLineCost:S,NUSDRate:Q," &
            "OBItemCode,OItemCode,OItemName:N,OP,OperType,OPName:N,Price:P,PurType,QTY:Q,Site,SubRemark:M,Unit,WareHouse")
        Add_Table("SJ_MMS010T", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOMDoc,BOMVer,Changed,ItemCode,ItemName:N,Select")
        ' The UDO code SJ_010 drops both MMS and the trailing H from SJ_MMS010H, while the name
        ' and header arguments keep the full table name. Its line tables SJ_MMS010L and SJ_MMS010T
        ' end in letters, so their link to the header comes from this call, not from a numbered
        ' name.
        AddUDO(SboApplication, SboCompany, "SJ_010", "SJ_MMS010H", "SJ_MMS010H", "SJ_MMS010L", "SJ_MMS010T")
        Add_Table("SJ_MMS100H", SAPbobsCOM.BoUTBTableType.bott_Document, "ChkWs,Date:D,Status,User")
        Add_Table("SJ_MMS100K", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "DocType,ItemCode,ItemName:N,OWORNO,QTY:Q")
        Add_Table("SJ_MMS100L", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOM,CardCode,CardName:N,CreDate:D,DocDate:D,DocType,DTL010,FinDate:D,FItemCode,ItemCode," &
            "ItemGG,ItemName:N,LeadTime:Q,MNO,MPSLN,MPSNO,NQTY:Q,ORLN,ORNO,OWORNO,PFDate:D,PO,QTY:Q,ReRQty:Q,ReType,RQty:Q," &
            "RTCode,Select,User")
        Add_Table("SJ_MMS100T", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOM,BOMLevel,BOMType,CardCode,CardName:N,CreDate:D,Cretime,DcoDate:D,DocType,DTL010," &
            "FinDate:D,FItem,FItemCode,IsCheck,ItemCode,ItemGG,ItemName:N,LeadTime:Q,MNO,MPSLN,MPSNO,NQTY:Q,ORLN,ORNO," &
            "OWORNO,PO,QTY:Q,ReRQty:Q,ReType,RQty:Q,RTCode,Select,SJ_Lot,Tree,User")
        ' SJ_100 takes three line tables, SJ_MMS100K, SJ_MMS100L and SJ_MMS100T, in that order.
        AddUDO(SboApplication, SboCompany, "SJ_100", "SJ_MMS100H", "SJ_MMS100H", "SJ_MMS100K", "SJ_MMS100L", "SJ_MMS100T")
        ' QTY:Q is passed in capitals and becomes a field spelled QTY. SJ_Lot keeps its own SJ_
        ' prefix inside the user-field name.
        Add_Table("SJ_MMS200H", SAPbobsCOM.BoUTBTableType.bott_Document, "BOM,Date:D,DocType,DTL010,DueDate:D,FinDate:D,IsCheck,ItemCode,ItemName:N,LeadTime:Q,ORNO," &
            "OWORNO,PO,QTY:Q,SJ_Lot,Status,User,Verifier")
        Add_Table("SJ_MMS200L", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOMS,BOMSel,CardCode,CardName:N,DocDate:D,DocType,DTL010,ItemCode,ItemGG,ItemName:N," &
            "LeadTime:Q,MPSLN,MPSNO,ORLN,ORNO,PFDate:D,PlanShipDate:D,PO,PORB,QTY:Q,SJ_Lot,Status,Version,WOType,YPQTY:Q")
        ' SJ_200 and SJ_300 below each register a single line table.
        AddUDO(SboApplication, SboCompany, "SJ_200", "SJ_MMS200H", "SJ_MMS200H", "SJ_MMS200L")
        Add_Table("SJ_MMS300H", SAPbobsCOM.BoUTBTableType.bott_Document, "APLevel,APUser,BOM,Date:D,DTL010,ItemCode,ItemName:N,ORNO,OWORNO,PO,QTY:Q,Status,User")
        Add_Table("SJ_MMS300L", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOMS,CardCode,CardName:N,DocType,DTL010,ItemCode,ItemGG,ItemName:N,LeadTime:Q,ORNO," &
            "PFDate:D,PO,PORB,QTY:Q,SJ_Lot,SQTY:Q,Version,WOType")
        AddUDO(SboApplication, SboCompany, "SJ_300", "SJ_MMS300H", "SJ_MMS300H", "SJ_MMS300L")
        ' ChkApp and ChkWs have no suffix and are 50-character text. ChkDate:D is the one date
        ' besides Date:D.
        Add_Table("SJ_MMS800H", SAPbobsCOM.BoUTBTableType.bott_Document, "ChkApp,ChkDate:D,ChkWs,Date:D,Status,User")
        Add_Table("SJ_MMS800L", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BOM,DocDate:D,DocType,DocType2,DTL010,FinDate:D,ItemCode,ItemGG,ItemName:N,MPSLN,MPSNO,ORNO,ORNO2,PO,QTY:Q")
        Add_Table("SJ_MMS800R", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,DueDate:D,fqty:Q,InvntryUom,ItemCode,ItemName:N,PlannedQty:Q," &
            "PostDate:D,PrdDoc,Project,QCDate:D,SaleDoc,SJ_Lot")
        Add_Table("SJ_MMS800T", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,ODate:D,OWORNO,PO")
        ' SJ_800 takes the three line tables SJ_MMS800L, SJ_MMS800R and SJ_MMS800T.
        AddUDO(SboApplication, SboCompany, "SJ_800", "SJ_MMS800H", "SJ_MMS800H", "SJ_MMS800L", "SJ_MMS800R", "SJ_MMS800T")
        Add_Table("SJ_MMS900H", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,OrderDate:D,Status")
        Add_Table("SJ_MMS900L", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,DTL010,FLN,FNO,ItemCode,ItemName:N,ORNO,OWORNO,PO,PosDate:D,PQty:Q," &
            "PurType,QTY:Q")
        AddUDO(SboApplication, SboCompany, "SJ_900", "SJ_MMS900H", "SJ_MMS900H", "SJ_MMS900L")
        ' SJ_MMSAPPR gets Active and FormType as text and a 100-character AppName.
        Add_Table("SJ_MMSAPPR", SAPbobsCOM.BoUTBTableType.bott_Document, "Active,AppName:N,FormType")
        ' APSQL is an :M field, so any text kept there is limited to 254 characters.
        Add_Table("SJ_MMSAPPR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "APLevel,APSQL:M,APType,AUcode,AUKey")
        Add_Table("SJ_MMSAPPR2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AUcode")
        ' The UDO code SJ_APPR drops MMS and takes SJ_MMSAPPR1 and SJ_MMSAPPR2 as its lines;
        ' SJ_MMSAPPR2 has the single field AUcode.
        AddUDO(SboApplication, SboCompany, "SJ_APPR", "SJ_MMSAPPR", "SJ_MMSAPPR", "SJ_MMSAPPR1", "SJ_MMSAPPR2")
        ' Several names here are lower case, such as baseQty, bcardcode, bitemcode and imethod.
        ' They are passed as written, so this header has bitemcode and imethod while SJ_MMSBOMC1
        ' has BItemCode and IMethod.
        Add_Table("SJ_MMSBOMC", SAPbobsCOM.BoUTBTableType.bott_Document, "APLevel,APUser,baseQty:Q,bcardcode,bitemcode,BOM,BOMCode,ChkBOM,CType,Date:D,EDate:D,father,FType,imethod," &
            "isint,IsMrp,ItemCode,LeadTime:Q,lossrate:Q,lot2,MPSLN,MPSNO,OP,OPName:N,ORLN,OWORNO,plannedQty:Q,PO,prdcode," &
            "PrdName:N,QcDays:Q,QTY:Q,ReType,Rout,RTCode,SDate:D,site,Status,User,Version,warehouse")
        ' LineCost:S is the sum field of this line table, and Price:P and EnlPrice:P are its
        ' prices. DisRate:Q, LossRate:Q and USDRate:Q are quantity floats.
        Add_Table("SJ_MMSBOMC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BCardCode,BItemCode,BOM,BOMCode,BOMS,CardCode,CardName:N,Currency,DelPrint,DisRate:Q,DocType,DTL010,EMC," &
            "Enlarge,EnlPrice:P,Father,GROP,IMethod,IsInt,ItemCode,ItemCode2,ItemName:N,LeadTime:Q,LineCost:S,LossRate:Q," &
            "MNO,MPSLN,MPSNO,NQty:Q,OP,OPName:N,ORLN,ORNO,Price:P,PurType,QTY:Q,Remark:M,Site,Unit,USDRate:Q,VendCode," &
            "VendName:N,Warehouse")
        ' SJ_BOMC registers SJ_MMSBOMC1 as its only line table.
        AddUDO(SboApplication, SboCompany, "SJ_BOMC", "SJ_MMSBOMC", "SJ_MMSBOMC", "SJ_MMSBOMC1")
        Add_Table("SJ_MMSBOMR", SAPbobsCOM.BoUTBTableType.bott_Document, "Date:D,ItemCode,ItemName:N,Status,User")
        ' SJ_MMSBOMR2 and SJ_MMSBOMR3 get the same three fields: ItemCode, a 100-character
        ' ItemName and a quantity-float Qty.
        Add_Table("SJ_MMSBOMR2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,ItemName:N,Qty:Q")
        Add_Table("SJ_MMSBOMR3", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,ItemName:N,Qty:Q")
        Add_Table("SJ_MMSMAIN", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,User,WddStatus")
        ' VisOrder is a user field here with no suffix, so it is stored as 50-character text.
        Add_Table("SJ_MMSMAIN1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BYContent:M,BYDate:D,BYLevel,Code,Name:N,VisOrder")
        ' SJ_MAIN registers SJ_MMSMAIN1 as its line table, where BYContent:M holds up to 254
        ' characters.
        AddUDO(SboApplication, SboCompany, "SJ_MAIN", "SJ_MMSMAIN", "SJ_MMSMAIN", "SJ_MMSMAIN1")
        Add_Table("SJ_MMSMJLY", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,ItemCode,ItemName:N,OWORNO,Qty:Q,Status")
        Add_Table("SJ_MMSMJLY1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,ItemName:N,OWORNO,Qty:Q,RQty:Q,WhsNo")
        AddUDO(SboApplication, SboCompany, "SJ_MJLY", "SJ_MMSMJLY", "SJ_MMSMJLY", "SJ_MMSMJLY1")
        Add_Table("SJ_MMSMJRK", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,Status")
        ' MJLYDoc and MJLYLine hold text of up to 50 characters each, since neither has a suffix.
        Add_Table("SJ_MMSMJRK1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,ItemName:N,MJLYDoc,MJLYLine,Qty:Q,WhsNo")
        AddUDO(SboApplication, SboCompany, "SJ_MJRK", "SJ_MMSMJRK", "SJ_MMSMJRK", "SJ_MMSMJRK1")
        ' The header sum is spelled DocToTal here, as on SJ_MMSOEPY and SJ_MMSOUPY, while
        ' SJ_MMSOUDE, SJ_MMSRPRE and others use DocTotal. Names pass through unchanged, so each
        ' table keeps the spelling written here.
        Add_Table("SJ_MMSOUDP", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,DocDate:D,DocToTal:S,DocUser,DueDate:D,OutType,PurFBDoc,Remark:M,Status,TaxDate:D")
        ' LineTotal:S and NOutQty:Q become floats, but PriceBefDi has no suffix and is created as
        ' a 50-character alpha field.
        Add_Table("SJ_MMSOUDP1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Acreage:Q,AffiType,BaseTime:Q,CheckQty:Q,FaiQty:Q,GoodQty:Q,IsCreate,ItemCode,ItemName:N,LineTotal:S," &
            "NOutQty:Q,OPCode,OUFBQty:Q,OWORNO,PriceBefDi,ProRDoc,ProRLine,SetWay,Weight:Q")
        AddUDO(SboApplication, SboCompany, "SJ_OUDP", "SJ_MMSOUDP", "SJ_MMSOUDP", "SJ_MMSOUDP1")
        ' SJ_MMSOUT keeps Doc and LineID as 50-character text on the header, and Qty:Q is its only
        ' number.
        Add_Table("SJ_MMSOUT", SAPbobsCOM.BoUTBTableType.bott_Document, "Doc,Father,FItemCode,ItemCode,LineID,Qty:Q")
        Add_Table("SJ_MMSOUT1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,Qty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_OUT", "SJ_MMSOUT", "SJ_MMSOUT", "SJ_MMSOUT1")
        ' SJ_MMSOWOR is a bott_Document header with no line table, and the UDO call below names
        ' only the header.
        Add_Table("SJ_MMSOWOR", SAPbobsCOM.BoUTBTableType.bott_Document, "Approve,BOM,BOMLevel,CardCode,DocType,DTL010,DueDate:D,FatherCode,FinDate:D,FItemCode,ItemCode,ItemName:N," &
            "LeadTime:Q,MPSLN,MPSNO,NumAtCard,OriginNum,ORLN,ORNO,OWORNO,PlannedQty:Q,PO,PostDate:D,Project,QTY:Q,ReType," &
            "Rout,RTCode,Status,SType,Uom,UserSign,Warehouse,WOType")
        AddUDO(SboApplication, SboCompany, "SJ_OWOR", "SJ_MMSOWOR", "SJ_MMSOWOR")
        ' SJ_MMSPOUT and SJ_MMSPRAT are bott_NoObject tables, and no UDO call follows them.
        Add_Table("SJ_MMSPOUT", SAPbobsCOM.BoUTBTableType.bott_NoObject, "AccRate:Q,BOMCode,CardCode,ItemCode,OPCode,RTCode")
        Add_Table("SJ_MMSPRAT", SAPbobsCOM.BoUTBTableType.bott_NoObject, "ActEdDate:D,ActStDate:D,CardCode,CardName:N,CodeType,EndDate:D,PratCode,PratName:N,StartDate:D," &
            "Status,TaxCode,TaxName:N,USERID,WddStatus")
        ' SJ_MMSPREC carries only Date, Status and User on the header; its line table SJ_MMSPREC1
        ' holds the rest.
        Add_Table("SJ_MMSPREC", SAPbobsCOM.BoUTBTableType.bott_Document, "Date:D,Status,User")
        Add_Table("SJ_MMSPREC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,DeptCode,DocType,DTL010,FeeQty:Q,HstQty:Q,ItemCode,ItemName:N,Memo:M,NOPCode,NstQty:Q,OPCode," &
            "OPDesc:M,OPName:N,OPType,OPType2,ORNO,ProQty:Q,QuaQty:Q,RTCode,RTName:N,SGDoc,Shift,SODoc,WCenter,WhsCode," &
            "WhsName:N,WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_PREC", "SJ_MMSPREC", "SJ_MMSPREC", "SJ_MMSPREC1")
        ' The SJ_MMSPRTE header has Name:N, OPCode, Price:P, TeType and Unit, and the line table
        ' repeats Name, Price and Unit.
        Add_Table("SJ_MMSPRTE", SAPbobsCOM.BoUTBTableType.bott_Document, "Name:N,OPCode,Price:P,TeType,Unit")
        Add_Table("SJ_MMSPRTE1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Code,FType,Name:N,PItemCode,Price:P,Quantity:Q,Unit")
        AddUDO(SboApplication, SboCompany, "SJ_PRTE", "SJ_MMSPRTE", "SJ_MMSPRTE", "SJ_MMSPRTE1")
        Add_Table("SJ_MMSPURS", SAPbobsCOM.BoUTBTableType.bott_Document, "ItemCode,ItemName:N")
        ' DocEntry and LineID here are user fields with no suffix, stored as 50-character text.
        Add_Table("SJ_MMSPURS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,Currency,Date:D,DocEntry,LineID,Price:P")
        AddUDO(SboApplication, SboCompany, "SJ_PURS", "SJ_MMSPURS", "SJ_MMSPURS", "SJ_MMSPURS1")
        Add_Table("SJ_MMSREPO", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocType,DocUser,DueDate:D,Status")
        ' TaxPrice:P is the only price field on these lines, and ProQty, PurQty and RMQty are
        ' quantity floats.
        Add_Table("SJ_MMSREPO1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,Choose,CItemCode,CItemName:N,DocType,DTL010,EndTime,FrDate:D,ItemCode," &
            "ItemName:N,Memo:M,NOPCode,OPCode,OPDesc:M,OPName:N,OPType,OPType2,oPurDoc,ORNO,ProQty:Q,PurQty:Q,RDueDate:D," &
            "RMQty:Q,RTCode,RTName:N,SGDoc,StartTime,TaxPrice:P,ToDate:D,Unit,WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_REPO", "SJ_MMSREPO", "SJ_MMSREPO", "SJ_MMSREPO1")
        ' SJ_MMSRPRE has DocTotal:S as its one sum field. IsGY and BPLId have no suffix and are
        ' text.
        Add_Table("SJ_MMSRPRE", SAPbobsCOM.BoUTBTableType.bott_Document, "BPLId,CardCode,CardName:N,CCardCode,CCardName:N,DocDate:D,DocTotal:S,DueDate:D,IsGY,PODoc," &
            "Remark:M,SalDoc,SalDoc2,SCardCode,SCardName:N,SlpCode,Status,TaxDate:D,User")
        ' PriceBefDi here has no suffix and becomes 50-character text, while Price:P beside it is
        ' a price float. FPQty:Q comes last, and fields are created in list order.
        Add_Table("SJ_MMSRPRE1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseEntry,BaseLine,BaseNum,BaseType,CardSO,CCardCode,CCardName:N,DocQty:Q,DocYPQty:Q," &
            "FLocation,IsCreate,ItemCode,ItemGG,ItemName:N,ODLNQty:Q,ODLNYPQty:Q,PODoc,POLine,Price:P,PriceBefDi,Qty:Q," &
            "SalDoc,SalLine,SItemCode,TreeType,VatGroup,VirSplit,WhsCode,FPQty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_RPRE", "SJ_MMSRPRE", "SJ_MMSRPRE", "SJ_MMSRPRE1")
        Add_Table("SJ_MMSSDLR", SAPbobsCOM.BoUTBTableType.bott_Document, "BatchCY,CardCode,CardName:N,CntctCode,DNnum,DocDate:D,DocType,DueDate:D,IsBatch,ItemCode," &
            "NumAtCard,OwnerCode,Qty:Q,QtyCY:Q,SlpCode,Status,STDoc,TaxDate:D,User,WddStatus")
        ' Unlike SJ_MMSOUDP1 and SJ_MMSRPRE1, this line table gives PriceBefDi the :P suffix, so
        ' here it is a price float. The list also puts DocTotal:S and LineTotal:S at line level.
        Add_Table("SJ_MMSSDLR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AllQty:Q,BaseEntry,BaseLine,CheckQty:Q,DelReqQty:Q,DNnum,DocQty:Q,DocYPQty:Q,ItemCode," &
            "ItemName:N,ODLNQty:Q,ODLNYPQty:Q,PickQty:Q,Qty:Q,STDoc,TreeType,TWhsCode,TWhsName:N,VirSplit,VisOrder," &
            "WddStatus,WhsCode,WhsName:N,AppRate:Q,BaseNum,BaseType,CardSO,DiscPrcnt:Q,DocTotal:S,ItemGG,LineTotal:S,Price:P," &
            "PriceBefDi:P,Project,SCardCode,SCardName:N,SItemCode,ShipDate:D,StockPrice:P,SumApplied:S,VatGroup,xqjhrq:D")
        ' SJ_SDLR registers SJ_MMSSDLR1 as its line table.
        AddUDO(SboApplication, SboCompany, "SJ_SDLR", "SJ_MMSSDLR", "SJ_MMSSDLR", "SJ_MMSSDLR1")
        ' SJ_MMSTASK puts CmpTotal, SumTotal and Total on the header as sum floats, and unit is
        ' passed in lower case.
        Add_Table("SJ_MMSTASK", SAPbobsCOM.BoUTBTableType.bott_Document, "Cell,CellQty:Q,CmpRate:Q,CmpTotal:S,PratCode,PratName:N,Price:P,Quantity:Q,SumQty:Q,SumTotal:S,TaskCode," &
            "TaskName:N,TkDoc,Total:S,unit")
        ' SJ_MMSTASK1 has just two fields, SumQty:Q and TEName:N.
        Add_Table("SJ_MMSTASK1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "SumQty:Q,TEName:N")
        AddUDO(SboApplication, SboCompany, "SJ_TASK", "SJ_MMSTASK", "SJ_MMSTASK", "SJ_MMSTASK1")
        ' SJ_MMSTPYP1 is bott_NoObject with the single field AcctCode and no UDO.
        Add_Table("SJ_MMSTPYP1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "AcctCode")
        ' The SJ_MMSWOR header gets no user fields, and the line table SJ_MMSWOR1 holds all of
        ' them.
        Add_Table("SJ_MMSWOR", SAPbobsCOM.BoUTBTableType.bott_Document, "")
        Add_Table("SJ_MMSWOR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseQty:Q,BCardCode,BItemCode,InvntryUom,IsInt,IssuedQty:Q,IssueType,ItemCode,ItemName:N," &
            "LeadTime:Q,LossRate:Q,OP,OPName:N,OWORNO,PlannedQty:Q,Site,WareHouse,WODoc,XItem")
        AddUDO(SboApplication, SboCompany, "SJ_WOR", "SJ_MMSWOR", "SJ_MMSWOR", "SJ_MMSWOR1")
        ' EplName:N and EplName2:N both get 100 characters, while EplCode and EplCode2 stay at 50.
        Add_Table("SJ_MMSWOTR", SAPbobsCOM.BoUTBTableType.bott_Document, "AppShift,AppTeName:N,AppUser,DocDate:D,DueDate:D,EplCode,EplCode2,EplName:N,EplName2:N,FShift," &
            "ISWX,JQty:Q,Shift,Status,TaxDate:D,TeamName:N,User")
        Add_Table("SJ_MMSWOTR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardCodeC,CardName:N,INDoc,INLine,ItemCode,ItemName:N,OutQty:Q,PQty:Q,Qty:Q," &
            "SalDoc,SBODoc,SGDoc,Shift,Status,Subcont,Type,TeamName:N")
        AddUDO(SboApplication, SboCompany, "SJ_WOTR", "SJ_MMSWOTR", "SJ_MMSWOTR", "SJ_MMSWOTR1")
        ' SJ_ODLN1 is bott_NoObject with an empty list, so it is created with no user fields and
        ' no UDO. SJ_OISE1 and ZW30L below are made the same way.
        Add_Table("SJ_ODLN1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "")
        ' SJ_OIGE, SJ_OIGN and SJ_OINC get nearly the same header lists. SJ_OIGE has OutType where
        ' SJ_OIGN has InType, and SJ_OINC has neither.
        Add_Table("SJ_OIGE", SAPbobsCOM.BoUTBTableType.bott_Document, "ASN,CardCode,CardName:N,Depart,DocDate:D,ItemCode,OINVDate:D,OutType,PostType,Project,Qty:Q," &
            "Remark:M,TaxDate:D,Type,User,WddStatus")
        ' OutQty:Q, Price:P and LineTotal:S give the line its numeric quantity, price and amount.
        Add_Table("SJ_OIGE1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,Depart,FPQty:Q,ItemCode,ItemGG,ItemName:N,LineTotal:S,OutQty:Q,Price:P,Project," &
            "Qty:Q,WhsCode,WhsName:N")
        AddUDO(SboApplication, SboCompany, "SJ_OIGE", "SJ_OIGE", "SJ_OIGE", "SJ_OIGE1")
        Add_Table("SJ_OIGN", SAPbobsCOM.BoUTBTableType.bott_Document, "ASN,CardCode,CardName:N,Depart,DocDate:D,InType,ItemCode,OINVDate:D,PostType,Project,Qty:Q," &
            "Remark:M,TaxDate:D,Type,User,WddStatus")
        ' SJ_OIGN1 adds BaseEntry, BaseLine, BATCH, InQty:Q and UNIT to the SJ_OIGE1 fields and
        ' drops FPQty and OutQty.
        Add_Table("SJ_OIGN1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,BaseEntry,BaseLine,BATCH,Depart,InQty:Q,ItemCode,ItemGG,ItemName:N,LineTotal:S," &
            "Price:P,Project,Qty:Q,UNIT,WhsCode,WhsName:N")
        AddUDO(SboApplication, SboCompany, "SJ_OIGN", "SJ_OIGN", "SJ_OIGN", "SJ_OIGN1")
        Add_Table("SJ_OINC", SAPbobsCOM.BoUTBTableType.bott_Document, "ASN,CardCode,CardName:N,Depart,DocDate:D,ItemCode,OINVDate:D,PostType,Project,Qty:Q,Remark:M," &
            "TaxDate:D,Type,User,WddStatus")
        ' SJ_OINC1 has no LineTotal, so Price:P is the only money field on its lines.
        Add_Table("SJ_OINC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,BaseEntry,BaseLine,BATCH,Depart,ItemCode,ItemGG,ItemName:N,Price:P,Project,Qty:Q," &
            "WhsCode,WhsName:N")
        AddUDO(SboApplication, SboCompany, "SJ_OINC", "SJ_OINC", "SJ_OINC", "SJ_OINC1")
        Add_Table("SJ_OINV", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DocDate:D,InvDoc,Status,User")
        ' ActPay, PaidTotal, PayTotal and Total are sum floats. Comment:M, Comments:M and
        ' Remarks:M are three separate 254-character fields.
        Add_Table("SJ_OINV1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ActDate:D,ActPay:S,Comment:M,Comments:M,Currency,DXDoc,InvDoc,ItemCode,ItemName:N,PaidTotal:S,PayDate:D," &
            "PayTotal:S,Price:P,PurDate:D,Quantity:Q,Remarks:M,SalDoc,SalLine,SalNum,SBODoc,SBOLine,Select,SlpName:N,THDoc," &
            "Total:S")
        AddUDO(SboApplication, SboCompany, "SJ_OINV", "SJ_OINV", "SJ_OINV", "SJ_OINV1")
        Add_Table("SJ_OISE1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "")
        ' SJ_ONIR repeats the SJ_DNJL header fields apart from CardCode, CardName and WhsCode.
        Add_Table("SJ_ONIR", SAPbobsCOM.BoUTBTableType.bott_Document, "BadRes,BatchNo,BResult,CheckUser,ChkDate:D,ChkPDoc,ChkPLine,ChkQty:Q,ChkTime,ComQty:Q,DocUser," &
            "FResult,GoodQty:Q,GoodQty2,ItemCode,ItemInDt:D,ItemName:N,LQty:Q,PassRate:Q,PrtDate:D,PurDoc,PurLine,PvalRow," &
            "SQty:Q")
        Add_Table("SJ_ONIR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Data,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,Remark:M,Result")
        AddUDO(SboApplication, SboCompany, "SJ_ONIR", "SJ_ONIR", "SJ_ONIR", "SJ_ONIR1")
        Add_Table("SJ_ONQC", SAPbobsCOM.BoUTBTableType.bott_Document, "CheckUser,ChkType,DocDate:D,DocTime,DocUser,PrtDate:D,Status")
        ' ExpDay has no suffix and is 50-character text, while ExpDate, MnfDate and NChkDate are
        ' dates.
        Add_Table("SJ_ONQC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BatchNo,ChkQty:Q,ClaimDate:D,ClaimTime,Data,DeteDesc:M,DeteName:N,DetePro,DeteType,DocDate:D," &
            "ExpDate:D,ExpDay,FieldType,FWarehouse,ItemCode,ItemGG,ItemName:N,MnfDate:D,NChkDate:D,TWarehouse,Unit,WhsCode")
        AddUDO(SboApplication, SboCompany, "SJ_ONQC", "SJ_ONQC", "SJ_ONQC", "SJ_ONQC1")
        ' SJ_OPBA1, SJ_OWBA1 and SJ_REBA1 each get only Batch and Qty:Q.
        Add_Table("SJ_OPBA", SAPbobsCOM.BoUTBTableType.bott_Document, "CardName:N,ChkPDoc,ChkPLine,Date:D,ItemCode,ItemName:N,PODoc,POLine,Qty:Q,User")
        Add_Table("SJ_OPBA1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Batch,Qty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_OPBA", "SJ_OPBA", "SJ_OPBA", "SJ_OPBA1")
        Add_Table("SJ_OPCH", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,Comments:M,DocDate:D,PaySum:S,Status,TotalSum:S,User")
        ' PayTotal:S and Total:S are sums, while SBODoc, SBOLine and InvDoc are text.
        Add_Table("SJ_OPCH1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Currency,ItemCode,ItemName:N,PayTotal:S,SBODoc,SBOLine,Select,THDoc,Total:S,InvDoc,Price:P,Quantity:Q")
        AddUDO(SboApplication, SboCompany, "SJ_OPCH", "SJ_OPCH", "SJ_OPCH", "SJ_OPCH1")
        ' DocEntry and LineID on the SJ_ORDR header are user fields stored as 50-character text.
        Add_Table("SJ_ORDR", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,Date:D,DocDate:D,DocEntry,ItemCode,ItemName:N,LineID,Qty:Q,ShipDate:D,User")
        Add_Table("SJ_ORDR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "desc:M,DocDate:D,OKQty:Q,Qty:Q,ShipDate:D")
        AddUDO(SboApplication, SboCompany, "SJ_ORDR", "SJ_ORDR", "SJ_ORDR", "SJ_ORDR1")
        Add_Table("SJ_OULG", SAPbobsCOM.BoUTBTableType.bott_Document, "BadRes,BatchNo,CheckUser,ChkDate:D,ChkPDoc,ChkPLine,ChkQty:Q,ChkTime,ComQty:Q,DocUser,FResult," &
            "GoodQty:Q,GoodQty2,ItemCode,ItemName:N,LQty:Q,PassRate:Q,ProDoc,PrtDate:D,SQty:Q")
        Add_Table("SJ_OULG1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Data,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,Remark:M,Result")
        AddUDO(SboApplication, SboCompany, "SJ_OULG", "SJ_OULG", "SJ_OULG", "SJ_OULG1")
        Add_Table("SJ_OWBA", SAPbobsCOM.BoUTBTableType.bott_Document, "ChkPDoc,ChkPLine,Date:D,ItemCode,ItemName:N,PODoc,POLine,Qty:Q,User")
        Add_Table("SJ_OWBA1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Batch,Qty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_OWBA", "SJ_OWBA", "SJ_OWBA", "SJ_OWBA1")
        ' Field names here already begin with SJ_, such as SJ_PASS and SJ_SEVER, and Add_Fields
        ' passes them unchanged.
        Add_Table("SJ_PASST", SAPbobsCOM.BoUTBTableType.bott_MasterData, "SJ_DBType,SJ_PASS,SJ_SBOP,SJ_SBOU,SJ_SEVER,SJ_USER")
        AddMasterUDO(SboApplication, SboCompany, "SJ_PASST", "SJ_PASST", "SJ_PASST")
        Add_Table("SJ_PCIR", SAPbobsCOM.BoUTBTableType.bott_Document, "BadRes,BatchNo,BResult,CardCode,CardName:N,CheckUser,ChkDate:D,ChkPDoc,ChkPLine,ChkQty:Q,ChkTime," &
            "ComQty:Q,DocUser,FResult,GoodQty:Q,GoodQty2,ItemCode,ItemInDt:D,ItemName:N,LQty:Q,PassRate:Q,PrtDate:D,PurDoc," &
            "PurLine,PvalRow,SQty:Q")
        Add_Table("SJ_PCIR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Data,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,Remark:M,Result")
        AddUDO(SboApplication, SboCompany, "SJ_PCIR", "SJ_PCIR", "SJ_PCIR", "SJ_PCIR1")
        Add_Table("SJ_PDDW", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,CheckUser,DocUser,PrtDate:D,Status,Type")
        ' OWORNO, PchkDoc and PurDoc are text. ChkQty, InQty, OutQty, SChkQty and TgdQty are
        ' quantity floats.
        Add_Table("SJ_PDDW1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BatchNo,ChkQty:Q,Choose,ComQty:Q,GoodQty:Q,GoodQty2,GWhsCode,IMEntry,InQty:Q,IsCheck,IsConfirm,IsCreate," &
            "IsReturn,ItemCode,ItemName:N,LQty:Q,MWhsCode,OResult,OutQty:Q,OWORNO,PchkDoc,PchkLine,PREntry,PurDoc,PurLine," &
            "RetDoc,SChkQty:Q,SQty:Q,STDoc,SWhsCode,TgdQty:Q,Warehouse")
        AddUDO(SboApplication, SboCompany, "SJ_PDDW", "SJ_PDDW", "SJ_PDDW", "SJ_PDDW1")
        ' The SJ_PLAN header gets no user fields; SJ_PLAN1 and SJ_PLAN4 hold them.
        Add_Table("SJ_PLAN", SAPbobsCOM.BoUTBTableType.bott_Document, "")
        Add_Table("SJ_PLAN1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CUST,ID,INAM,ITEM,LINE,LMEM,NDT:D,PSDT:D,QTY:Q,SDOC,SID,SNum,STAT")
        ' SJ_PLAN4 field names begin with SJ_ followed by lower case and are passed as written.
        Add_Table("SJ_PLAN4", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "SJ_line,SJ_pdoc,SJ_sdoc,SJ_sid")
        ' SJ_PLAN lists SJ_PLAN1 and SJ_PLAN4 as its line tables, in that order.
        AddUDO(SboApplication, SboCompany, "SJ_PLAN", "SJ_PLAN", "SJ_PLAN", "SJ_PLAN1", "SJ_PLAN4")
        ' SJ_PLOI and SJ_PLOT are bott_Document headers without line tables, and each is
        ' registered with its header alone.
        Add_Table("SJ_PLOI", SAPbobsCOM.BoUTBTableType.bott_Document, "Barcode,Batch,CardCode,CardName:N,Date:D,DocType,ISDY,ItemCode,ItemGG,ItemName:N,OPDesc:M,OPName:N," &
            "Qty:Q,Remark:M,SCDate:D,SHDate:D,Subcont,User,Wprint")
        AddUDO(SboApplication, SboCompany, "SJ_PLOI", "SJ_PLOI", "SJ_PLOI")
        Add_Table("SJ_PLOT", SAPbobsCOM.BoUTBTableType.bott_Document, "AddType,Barcode,Batch,BQDate:D,CardCode,CardName:N,CardOD,CardODLin,Color,Date:D,DocType,FromDoc," &
            "ISCardBQ,ISDY,ItemCode,ItemGG,LineQty:Q,NumAtCard,OPDesc:M,OPName:N,OWORNum,Qty:Q,SCDate:D,SIZE,SubCatNum," &
            "Subcont,User")
        AddUDO(SboApplication, SboCompany, "SJ_PLOT", "SJ_PLOT", "SJ_PLOT")
        Add_Table("SJ_PPDW", SAPbobsCOM.BoUTBTableType.bott_Document, "CadsGroup,CardCode,CardName:N,CheckUser,DocUser,PrtDate:D,Status")
        Add_Table("SJ_PPDW1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BatchNo,CardCode,CardName:N,ChkQty:Q,GWhsCode,IMEntry,IsCreate,IsReturn,ItemCode,ItemGG,ItemName:N,LQty:Q," &
            "MWhsCode,OResult,OutQty:Q,PchkDoc,PchkLine,PREntry,PurDoc,PurLine,SWhsCode,TgdQty:Q,TLocation,Unit")
        AddUDO(SboApplication, SboCompany, "SJ_PPDW", "SJ_PPDW", "SJ_PPDW", "SJ_PPDW1")
        ' SJ_PRCJ and SJ_PUCJ get the same list, From, IsLower, Lower, PRT and To, all
        ' 50-character text, and neither gets a UDO.
        Add_Table("SJ_PRCJ", SAPbobsCOM.BoUTBTableType.bott_NoObject, "From,IsLower,Lower,PRT,To")
        Add_Table("SJ_PRIR", SAPbobsCOM.BoUTBTableType.bott_Document, "BadRes,BatchNo,BResult,CheckUser,ChkDate:D,ChkPDoc,ChkPLine,ChkQty:Q,ChkTime,ComQty:Q,DocUser," &
            "FResult,GoodQty:Q,GoodQty2,ItemCode,ItemName:N,LQty:Q,PassRate:Q,ProDoc,PrtDate:D,SQty:Q")
        Add_Table("SJ_PRIR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Data,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,Remark:M,Result")
        AddUDO(SboApplication, SboCompany, "SJ_PRIR", "SJ_PRIR", "SJ_PRIR", "SJ_PRIR1")
        Add_Table("SJ_PROJ", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,EndDate:D,ProjCode,ProjName:N,Remark:M,StartDate:D,User")
        Add_Table("SJ_PROJ1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "EmpCode,EmpName:N,EndDate:D,StartDate:D,SumManHour:Q")
        AddUDO(SboApplication, SboCompany, "SJ_PROJ", "SJ_PROJ", "SJ_PROJ", "SJ_PROJ1")
        ' The SJ_PROM header carries ISDY and Wprint as text. Its line table SJ_PROM1 holds
        ' quantities such as AppQty, CmpltQty and TransQty.
        Add_Table("SJ_PROM", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocType,DocUser,ISDY,ItemCode,JrnlMemo:M,OPCode,Qty:Q,Ref2,Remark:M,Status,STDoc,WddStatus,WODOC," &
            "Wprint")
        Add_Table("SJ_PROM1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AppQty:Q,CmpltQty:Q,FPQty:Q,ItemCode,ItemGG,ItemName:N,NCmpltQty:Q,OnHand:Q,OP,OPName:N,PlannedQty:Q,PrdEntry," &
            "ProDocNo,ProLine,Quantity:Q,SGDoc,TransQty:Q,TWhsCode,UnitMsr,WhsCode,ZCQty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_PROM", "SJ_PROM", "SJ_PROM", "SJ_PROM1")
        Add_Table("SJ_PROR", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocType,DocUser,IsEntity,JrnlMemo:M,Ref2,Remark:M,ReWODoc,Status,STDoc,WddStatus")
        Add_Table("SJ_PROR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AcctCode,AcctName:N,BatchNum,FPQty:Q,ItemCode,ItemGG,ItemName:N,NCmpltQty:Q,ProDocNo,ProLine," &
            "Quantity:Q,SGDoc,TWhsCode,TWhsName:N,WhsCode,WhsName:N")
        AddUDO(SboApplication, SboCompany, "SJ_PROR", "SJ_PROR", "SJ_PROR", "SJ_PROR1")
        Add_Table("SJ_PUCJ", SAPbobsCOM.BoUTBTableType.bott_NoObject, "From,IsLower,Lower,PRT,To")
        Add_Table("SJ_PURC", SAPbobsCOM.BoUTBTableType.bott_Document, "ActDate:D,CadsGroup,CardCode,CardName:N,CheckUser,DocDate:D,DocTime,DocType,DocUser,NAME:N," &
            "PrtDate:D,Status,Type")
        Add_Table("SJ_PURC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseEntry,BaseLine,BaseType,BatchNo,CardCode,CardName:N,CheckUser,ChkQty:Q,Choose,ClaimDate:D,ClaimTime," &
            "DueDate:D,DueTime,FResult,FWarehouse,GoodQty:Q,GoodQty2,InQty:Q,IsCheck,IsCreate,IsDefault,IsReturn,ItemCode," &
            "ItemGG,ItemName:N,LQty:Q,MLocation,MWarehouse,PODoc,POLine,PurDoc,PurLine,SQty:Q,STDoc,TLocation,TWarehouse," &
            "Unit")
        AddUDO(SboApplication, SboCompany, "SJ_PURC", "SJ_PURC", "SJ_PURC", "SJ_PURC1")
        ' The line table name is the header name with 1 added, SJ_QC0 and SJ_QC01. Default and
        ' IsKeyPro on it have no suffix and are text.
        Add_Table("SJ_QC0", SAPbobsCOM.BoUTBTableType.bott_Document, "CateA,DocUser,InspeGrop,ItemCode,ItemName:N,ItemType,PrtDate:D")
        Add_Table("SJ_QC01", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Default,DeteDesc:M,DeteName:N,DetePro,DeteType,FieldType,IsKeyPro,Remark:M")
        AddUDO(SboApplication, SboCompany, "SJ_QC0", "SJ_QC0", "SJ_QC0", "SJ_QC01")
        Add_Table("SJ_QCPS", SAPbobsCOM.BoUTBTableType.bott_Document, "CadsGroup,CardCode,CardName:N,CheckUser,DocDate:D,DocTime,DocUser,PrtDate:D,Status,Type")
        Add_Table("SJ_QCPS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BatchNo,CardCode,CardName:N,ChkQty:Q,ClaimDate:D,ClaimTime,DeteDate:D,DeteDesc:M,DeteLevl," &
            "DetePro,DeteTool,DeteType,GWhsCode,IMEntry,IsCreate,IsReturn,ItemCode,ItemName:N,LQty:Q,MWhsCode,OResult," &
            "OutQty:Q,PassCaps,PassLow,PchkDoc,PchkLine,PchkType,PREntry,PurDoc,PurLine,RBQty:Q,SWhsCode,TgdQty:Q," &
            "TLocation,TWarehouse,Unit")
        AddUDO(SboApplication, SboCompany, "SJ_QCPS", "SJ_QCPS", "SJ_QCPS", "SJ_QCPS1")
        Add_Table("SJ_REBA", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,ChkPDoc,ChkPLine,Date:D,ItemCode,ItemName:N,PODoc,POLine,Qty:Q,User")
        Add_Table("SJ_REBA1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Batch,Qty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_REBA", "SJ_REBA", "SJ_REBA", "SJ_REBA1")
        ' SJ_REPL keeps DocTotal:S and TotalAT:S as sums, while CUR and CurrCode are text.
        Add_Table("SJ_REPL", SAPbobsCOM.BoUTBTableType.bott_Document, "ASN,CardCode,CardName:N,CUR,CurrCode,DocDate:D,DocTotal:S,DueDate:D,ISDY,OINVDate:D,PostType,Qty:Q," &
            "Remark:M,Status,TaxDate:D,TotalAT:S,User,UserDep,Wprint")
        ' DocTotalAT and PriceAfVAT have no suffix and are created as 50-character text, while
        ' LineTotal:S and Price:P are floats.
        Add_Table("SJ_REPL1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseEntry,BaseLine,BaseNum,BaseType,Batch,CheckQty:Q,CPX,DelReqQty:Q,DHEntry,DHLine,DocDate:D,DocTotalAT," &
            "ItemCode,ItemGG,ItemName:N,ItemPP,ItemXH,KHBH,KHMC,LineTotal:S,OKQty:Q,PCS,PlQty:Q,Price:P,PriceAfVAT,Qty:Q," &
            "Rate:Q,ShipDate:D,Status,UNIT,VatGroup,WhsCode,WhsName:N")
        AddUDO(SboApplication, SboCompany, "SJ_REPL", "SJ_REPL", "SJ_REPL", "SJ_REPL1")
        Add_Table("SJ_SCHL", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DNnum,DocDate:D,ItemCode,Qty:Q,Status,User")
        ' This line list is one long string. OPDesc and OPName carry no suffix here, so they get
        ' 50 characters, while other tables give OPDesc :M and OPName :N.
        Add_Table("SJ_SCHL1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BaseEntry,BaseLine,BaseType,FPQty:Q,ItemCode,ItemName:N,Qty:Q,VirSplit,WhsCode,WhsName:N,BaseNum,OPCode,OPDesc,OPName,OPOrder,SalesDoc,SalesLine,SGDoc,Unit,WODOC")
        AddUDO(SboApplication, SboCompany, "SJ_SCHL", "SJ_SCHL", "SJ_SCHL", "SJ_SCHL1")
        ' SJ_SFXD has two line tables, SJ_SFXD1 and SJ_SFXD2, and AvgPrice:P on the first is its
        ' price field.
        Add_Table("SJ_SFXD", SAPbobsCOM.BoUTBTableType.bott_Document, "DueDate:D,ItemCode,ItemName:N,OmType,PlanQty:Q,PlansQty:Q,StartDate:D,Status,TaxDate:D,User,Warehouse," &
            "WCardCode,WCardName:N")
        Add_Table("SJ_SFXD1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AvgPrice:P,ComQty:Q,OutQty:Q,ProtCode,ProtName:N,Quantity:Q,WareCode")
        Add_Table("SJ_SFXD2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Count:Q,Entrepot,MatCode,MatName:N,RecQty:Q")
        AddUDO(SboApplication, SboCompany, "SJ_SFXD", "SJ_SFXD", "SJ_SFXD", "SJ_SFXD1", "SJ_SFXD2")
        Add_Table("SJ_SLPC", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_SLPC", "SJ_SLPC", "SJ_SLPC")
        ' SJ_TEMCR is a bott_Document header without lines. Comment:M and Reason:M give it two
        ' 254-character fields.
        Add_Table("SJ_TEMCR", SAPbobsCOM.BoUTBTableType.bott_Document, "ApyRe,BDate:D,CardCode,CardName:N,Comment:M,DocDate:D,DocUser,EDate:D,Reason:M,Status,Temcrel")
        AddUDO(SboApplication, SboCompany, "SJ_TEMCR", "SJ_TEMCR", "SJ_TEMCR")
        Add_Table("SJ_VATI", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DocDate:D,EndDate:D,KPTotal:S,Remarks:M,SQCS,Status,User")
        ' XSQuty has no suffix and is text. Cost and Total are sums, and Rate is a quantity float.
        Add_Table("SJ_VATI1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Comments:M,Cost:S,Dscription,DXDoc,InvDoc,IsApproval,ItemCode,ItemName:N,JPM,Price:P,PurDate:D,Quantity:Q," &
            "Rate:Q,Remarks:M,SalDoc,SalLine,SalNum,SBOLine,SBONum,Select,SlpName:N,THDoc,Total:S,VatGroup,XSDOC,XSLine," &
            "XSNum,XSQuty")
        AddUDO(SboApplication, SboCompany, "SJ_VATI", "SJ_VATI", "SJ_VATI", "SJ_VATI1")
        Add_Table("SJ_WHSC", SAPbobsCOM.BoUTBTableType.bott_Document, "Date:D,DocType,ISDY,Remark:M,User,Wprint")
        ' Qty, QtyS and WHQty are quantity floats, while XH, ZQ and ZS have no suffix and are
        ' text.
        Add_Table("SJ_WHSC1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Batch,CardOP,Colour,ItemCC,ItemCode,ItemGG,ItemName:N,Qty:Q,QtyS:Q,SCardCode,SCardName:N," &
            "SCDate:D,Unit,WHQty:Q,WhsCode,WhsName:N,XH,ZQ,ZS")
        AddUDO(SboApplication, SboCompany, "SJ_WHSC", "SJ_WHSC", "SJ_WHSC", "SJ_WHSC1")
        Add_Table("SJ_XQGX", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,ItemCode,ItemName:N,OriginOf,Spec,Status")
        ' SJ_XQGX1 uses a subset of the SJ_CKCJ1 fields and adds Remark:M.
        Add_Table("SJ_XQGX1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AbsEntry,DistNumber,ExpDate:D,InDate:D,ItemCode,ItemName:N,MnfDate:D,PExpDate:D,Remark:M,status")
        AddUDO(SboApplication, SboCompany, "SJ_XQGX", "SJ_XQGX", "SJ_XQGX", "SJ_XQGX1")
        ' ZW30L is the last table made here: bott_NoObject, no user fields and no UDO.
        Add_Table("ZW30L", SAPbobsCOM.BoUTBTableType.bott_NoObject, "")
    End Sub

    ''' <summary>
    ''' 车间计划与排程(APS)用户表: 工艺路线、工序、机群、派工、反馈、首检、委外加工等, 启用车间管理(IsPM)时才建。
    ''' </summary>
    Public Shared Sub APS_Table(ByVal sPrdName As String)
        ' APS_Table follows the Core_Table pattern: the tables come first, then the UDO that names
        ' them. SJ_CARN has an empty list and gets no user fields.
        Add_Table("SJ_CARN", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_CARN", "SJ_CARN", "SJ_CARN")
        ' SJ_COMP gives SBOName and UserName 100 characters; Password, SBOPasswd and the other
        ' unsuffixed fields get 50.
        Add_Table("SJ_COMP", SAPbobsCOM.BoUTBTableType.bott_MasterData, "Available,DBServer,DBType,DcCNFull,InputTax,ListNum,OutputTax,Password,SBOName:N,SBOPasswd,SBOUser,UserName:N")
        AddMasterUDO(SboApplication, SboCompany, "SJ_COMP", "SJ_COMP", "SJ_COMP")
        ' SJ_DOCT is a bott_Document header with no user fields and no lines, registered with its
        ' header alone.
        Add_Table("SJ_DOCT", SAPbobsCOM.BoUTBTableType.bott_Document, "")
        AddUDO(SboApplication, SboCompany, "SJ_DOCT", "SJ_DOCT", "SJ_DOCT")
        ' SJ_MMSDSPH puts its whole field list on one header table with no lines. The list spans
        ' eleven source lines, and each break falls just after a comma, so no names fuse.
        Add_Table("SJ_MMSDSPH", SAPbobsCOM.BoUTBTableType.bott_Document, "AccCost:S,AccMode,AccRate:Q,AcTimes,AProgress,BaseQty:Q,BaseTime:Q,BendNum,BendSide,BOM,BOMCode," &
            "BQQTY:Q,ByBitNum,CardCode,CardCodeC,CardName:N,CardNameC,CheckDoc,CheckName:N,CheckQty:Q,CutNum,Date:D,DEPT," &
            "DeptCode,DEPTNO,DocStatus,DocType,DODCode,DrawFace,DrawView,DSPHDoc,DTL010,EDate:D,ETime,FAIHDoc,FAIHLine," &
            "FaiInQty:Q,FaiQty:Q,FeeQty:Q,FKHQTY:Q,FrDate:D,FrTime,HandQty:Q,HFaiQty:Q,HFPlQty:Q,HowMany,HPLQty:Q,HstQty:Q," &
            "IsCheck,ISDY,IsFC,ISXJ,ItemArea,ItemCode,ItemName:N,JoinLgth,JoinNum,LowMold,McCode,McName:N,NCVQty:Q,NOPCode," &
            "NProgress,NstQty:Q,NSumTime:Q,OPCode,OPDesc:M,OPName:N,OPOrder,OPType,OPType2,ORNO,OWORHL,OWORNO,PackLay," &
            "PackNorm,PerDoc,PITTime,PO,PolLgth,PolNum,PTime:Q,PurQty:Q,PuSdFace,QTY:Q,QuaQty:Q,Remark:M,RepaDoc,RepaQty:Q," &
            "RepaWkQty:Q,RollView,Rout,ROUTNum,RTCode,RTName:N,SalesDoc,SalesLine,ScrQty:Q,ScrView,SDate:D,SecShape,SGDoc," &
            "Shift,SODoc,SowNum,Specoef,SQty:Q,STime,Subcont,SubRemark:M,SumTime:Q,TeamName:N,TestCont,ToBaseTime:Q," &
            "ToCheckDoc,ToDate:D,ToFDate:D,ToIsCheck,ToolNum,ToOPCode,ToPTime:Q,ToShift,ToSubcont,ToTDate:D,ToTime,ToWcRes," &
            "TType,UnitTime:Q,UpMold,User,WCenter,WcRes,WcResName:N,WIPQty:Q,WOCE,WODoc,Worklgth,Wprint")
        ' SJ_DSPH names only the header table.
        AddUDO(SboApplication, SboCompany, "SJ_DSPH", "SJ_MMSDSPH", "SJ_MMSDSPH")
        ' SJ_MMSFAIH has DocDate, EDate and SDate as dates, and NFaiQty as its one quantity float.
        Add_Table("SJ_MMSFAIH", SAPbobsCOM.BoUTBTableType.bott_Document, "DeptCode,DocDate:D,DTL010,EDate:D,ItemCode,ItemName:N,NFaiQty:Q,OPCode,OPName:N,OPOrder,ORNO," &
            "PLDoc,RTCode,RTName:N,SDate:D,SGDoc,Status,User,WCenter,WODoc")
        Add_Table("SJ_MMSFAIH1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ChkQty:Q,FaiQty:Q,HandQty:Q,HandType,Memo:M,NSumTime:Q,OPCode,OPName:N,Pending,QCLSDoc," &
            "RTCode,RTName:N,SteelNo,WhsCode,WhsName:N")
        ' SJ_FAIH registers SJ_MMSFAIH1 as its line table.
        AddUDO(SboApplication, SboCompany, "SJ_FAIH", "SJ_MMSFAIH", "SJ_MMSFAIH", "SJ_MMSFAIH1")
        Add_Table("SJ_MMSFBAK", SAPbobsCOM.BoUTBTableType.bott_Document, "CraftCode,DocDate:D,DocUser,IsMoldRT,PLDoc,PlSumTime:Q,ProCode,ProName:N,RepotType,Status")
        ' EplOne to EplSeven each have a matching field ending in N, EplOneN to EplSevenN. All
        ' fourteen are 50-character text, since none has a suffix.
        Add_Table("SJ_MMSFBAK1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AccCost:S,AccMode,AccRate:Q,CardCode,CardCodeC,CardName:N,CheckDoc,CheckQty:Q,DeptCode," &
            "DocType,DODCode,DSPHDoc,DTL010,EDate:D,EplFive,EplFiveN,EplFour,EplFourN,EplOne,EplOneN,EplSeven,EplSevenN," &
            "EplSix,EplSixN,EplThree,EplThreeN,EplTwo,EplTwoN,FAIHDoc,FAIHLine,FaiInQty:Q,FaiQty:Q,FeeQty:Q,Flights,FrPRFB," &
            "HFaiQty:Q,IsCheck,ItemArea,ItemCode,ItemName:N,JQty:Q,Memo:M,ModeSpec,NFeeQty:Q,NOPCode,NowBsTime:Q," &
            "NSumTime:Q,OPCode,OPDesc:M,OPName:N,OPOrder,OPType,OPType2,ORNO,OWORNO,PerDoc,PlanFDate:D,PlanFTime," &
            "PlanTDate:D,PlanTTime,PLDoc,PlFeeQty:Q,PLLineId,PlProQty:Q,ProQty:Q,PTime:Q,Qty:Q,QuaQty:Q,RTCode,RTName:N," &
            "SalesDoc,SalesLine,SCQty:Q,ScrQty:Q,SDate:D,SGDoc,Shift,STime,Subcont,TeamName:N,WCenter,WCRes,WCResName:N," &
            "WIPQty:Q,WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_FBAK", "SJ_MMSFBAK", "SJ_MMSFBAK", "SJ_MMSFBAK1")
        ' SJ_MMSFEET is master data with two text fields, AccCrd and ACCDBT.
        Add_Table("SJ_MMSFEET", SAPbobsCOM.BoUTBTableType.bott_MasterData, "AccCrd,ACCDBT")
        AddMasterUDO(SboApplication, SboCompany, "SJ_FEET", "SJ_MMSFEET", "SJ_MMSFEET")
        Add_Table("SJ_MMSINIS", SAPbobsCOM.BoUTBTableType.bott_MasterData, "FieldType,InspeGrop,InspeType")
        AddMasterUDO(SboApplication, SboCompany, "SJ_INIS", "SJ_MMSINIS", "SJ_MMSINIS")
        ' SJ_MMSISSE takes two line tables, and ActUseQty and ReturnQty are quantity floats in
        ' both.
        Add_Table("SJ_MMSISSE", SAPbobsCOM.BoUTBTableType.bott_Document, "BanDo,DocUser,PostDate:D,PrtDate:D,Status,Workshop,Worksp")
        Add_Table("SJ_MMSISSE1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ActUseQty:Q,EffQty:Q,IssuedQty:Q,ItemCode,ItemName:N,PlanQty:Q,ReturnQty:Q,Warehouse")
        ' DocEntry and LineNum on SJ_MMSISSE2 are user fields stored as text.
        Add_Table("SJ_MMSISSE2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ActUseQty:Q,DocEntry,DocName:N,ItemCode,ItemName:N,LineNum,PlanQty:Q,ProDoc,Quantity:Q," &
            "ReturnQty:Q,WhsCode")
        AddUDO(SboApplication, SboCompany, "SJ_ISSE", "SJ_MMSISSE", "SJ_MMSISSE", "SJ_MMSISSE1", "SJ_MMSISSE2")
        ' SJ_MMSMDLS1 is bott_NoObject with one field, SItemName:N, and no UDO.
        Add_Table("SJ_MMSMDLS1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "SItemName:N")
        Add_Table("SJ_MMSMEIS", SAPbobsCOM.BoUTBTableType.bott_Document, "DocDate:D,DocUser,PrtDate:D,Replace,SFDoc,sSFDoc,Status")
        Add_Table("SJ_MMSMEIS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "HFeeQty:Q,ItemCode,ItemName:N,NFeeQty:Q,PlanQty:Q,ProDoc,WorkShop")
        Add_Table("SJ_MMSMEIS2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ActUseQty:Q,EffQty:Q,IssuedQty:Q,IssueQty:Q,ItemCode,ItemName:N,NFeeQty:Q,PlanQty:Q," &
            "PlanUseQty:Q,ReturnQty:Q,Warehouse,WorkShop")
        Add_Table("SJ_MMSMEIS3", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ActUseQty:Q,HasPick,ItemCode,ItemName:N,PickDoc,PlanUseQty:Q,ProDoc,ProLine,Warehouse")
        ' SJ_MEIS takes three line tables, SJ_MMSMEIS1, SJ_MMSMEIS2 and SJ_MMSMEIS3.
        AddUDO(SboApplication, SboCompany, "SJ_MEIS", "SJ_MMSMEIS", "SJ_MMSMEIS", "SJ_MMSMEIS1", "SJ_MMSMEIS2", "SJ_MMSMEIS3")
        Add_Table("SJ_MMSMMTS", SAPbobsCOM.BoUTBTableType.bott_Document, "CheckName:N,CraftCode,CraftName:N,DocDate:D,DocUser,ImageName:N,ImageTT,ProCode,ProName:N,QCTemp")
        ' This inspection line list is repeated unchanged for SJ_MMSQCLS1. TolLowLim, TolUpLim and
        ' RequirVal have no suffix and are stored as 50-character text.
        Add_Table("SJ_MMSMMTS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CheckPoint,FieldType,InspeCode,InspeName:N,InspeType,RequirVal,SubRemark:M,TolLowLim,TolUpLim")
        AddUDO(SboApplication, SboCompany, "SJ_MMTS", "SJ_MMSMMTS", "SJ_MMSMMTS", "SJ_MMSMMTS1")
        ' TaxCode and TaxName:N sit on the header, and DocToTal:S is its sum field.
        Add_Table("SJ_MMSOEPY", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DocDate:D,DocDueDate:D,DocToTal:S,DocUser,OutType,PurREDoc,Remark:M,Status," &
            "TaxCode,TaxName:N")
        ' The line fields include OutDoc, OutLine, NOutQty, PriceBefDi and LineTotal, the column
        ' names typed into the matrix in Example. NOutQty:Q and LineTotal:S are floats, but
        ' PriceBefDi has no suffix and is 50-character text.
        Add_Table("SJ_MMSOEPY1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Acreage:Q,AffiType,BaseTime:Q,CardCode,CardName:N,CostType,CtlAccount,DocDueDate:D," &
            "DocType,HInQty:Q,IsCreate,ItemCode,ItemName:N,LineTotal:S,NOutQty:Q,OPCode,OPName:N,OutDoc,OutLine,OutQty:Q," &
            "OutReDoc,OutReLine,PriceBefDi,PurFBDoc,PurREDoc,Remark:M,RTCode,RTName:N,SalesDoc,SalesLine,SetWay,SGDoc," &
            "SQty:Q,Weight:Q,WODoc")
        ' SJ_OEPY registers SJ_MMSOEPY1 as its line table.
        AddUDO(SboApplication, SboCompany, "SJ_OEPY", "SJ_MMSOEPY", "SJ_MMSOEPY", "SJ_MMSOEPY1")
        Add_Table("SJ_MMSOICK", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DocDate:D,DocUser,OutType,Remark:M,Status")
        Add_Table("SJ_MMSOICK1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,CheckQty:Q,DeteDate:D,DeteDesc:M,DeteLevl,DetePro,DeteTool,DeteType," &
            "DueDate:D,FaiQty:Q,GoodQty:Q,ItemCode,ItemName:N,OUFBQty:Q,OutDoc,OutQty:Q,OutReDoc,OutReLine,OWORNO,PassCaps," &
            "PassLow,PlanTDate:D,SalesDoc,SalesLine,SGDoc,WhsCode")
        AddUDO(SboApplication, SboCompany, "SJ_OICK", "SJ_MMSOICK", "SJ_MMSOICK", "SJ_MMSOICK1")
        ' SJ_MMSOPRE is bott_MasterData, so its line table below is typed bott_MasterDataLines
        ' rather than bott_DocumentLines.
        Add_Table("SJ_MMSOPRE", SAPbobsCOM.BoUTBTableType.bott_MasterData, "CardCode,CardName:N,InspProc,InspRec,IsPR,OPTeam,QCTemp,Remark:M,Shift,SubOper,TeamName:N," &
            "WCRes,WCResName:N")
        ' Variable to Variable5 have no suffix and are text.
        Add_Table("SJ_MMSOPRE1", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines, "PCode,PName:N,Remark:M,Unit,Variable,Variable2,Variable3,Variable4,Variable5")
        ' AddMasterUDO here takes a line table after the header, the same kind of trailing
        ' argument that AddUDO takes.
        AddMasterUDO(SboApplication, SboCompany, "SJ_OPRE", "SJ_MMSOPRE", "SJ_MMSOPRE", "SJ_MMSOPRE1")
        ' NAME:N is passed in capitals, as on SJ_INVC.
        Add_Table("SJ_MMSOUCK", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,CheckUser,DocDate:D,DocUser,DueDate:D,NAME:N,OutType,PrtDate:D,Remark:M," &
            "Status")
        Add_Table("SJ_MMSOUCK1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "BatchNo,CardCode,CardName:N,CheckQty:Q,CheckUser,Choose,ClaimDate:D,ClaimTime,DueDate:D,DueTime,FaiQty:Q," &
            "FResult,GoodQty:Q,GoodQty2,IsCheck,IsConfirm,IsCreate,IsDefault,IsReturn,ItemCode,ItemName:N,Location," &
            "OUFBQty:Q,OWORNO,PlanTDate:D,PlanTTime,PurDoc,PurFBDoc,PurLine,RetDoc,SalesDoc,SQty:Q,SResult,TransLot,WhsCode")
        AddUDO(SboApplication, SboCompany, "SJ_OUCK", "SJ_MMSOUCK", "SJ_MMSOUCK", "SJ_MMSOUCK1")
        Add_Table("SJ_MMSOUDE", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DocDate:D,DocDueDate:D,DocTotal:S,OutType,Remark:M,Status")
        ' iscreate is passed in lower case here, while SJ_MMSOEPY1 and SJ_MMSOUPY1 use IsCreate.
        Add_Table("SJ_MMSOUDE1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Acreage:Q,AffiType,BaseTime:Q,CardCode,CardName:N,CostType,CtlAccount,DocDueDate:D,DocType,HInQty:Q," &
            "HNInQty:Q,iscreate,ItemCode,ItemName:N,LineTotal:S,NOutQty:Q,OPCode,OPName:N,OutQty:Q,OutReDoc,OutReLine," &
            "PRDoc,PriceBefDi,PurFBDoc,Remark:M,RInQty:Q,RTCode,RTName:N,SalesDoc,SalesLine,SetWay,SGDoc,SQty:Q,Weight:Q," &
            "WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_OUDE", "SJ_MMSOUDE", "SJ_MMSOUDE", "SJ_MMSOUDE1")
        ' The SJ_MMSOUPY header has TaxCode but no TaxName.
        Add_Table("SJ_MMSOUPY", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,DocDate:D,DocToTal:S,DocUser,OutType,PurFBDoc,Remark:M,Status,TaxCode")
        Add_Table("SJ_MMSOUPY1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Acreage:Q,AffiType,BaseTime:Q,CardCode,CardName:N,CheckQty:Q,CostType,CtlAccount," &
            "DeteDate:D,DeteDesc:M,DeteLevl,DetePro,DeteTool,DeteType,DueDate:D,FaiQty:Q,GoodQty:Q,IsCreate,ItemCode," &
            "ItemName:N,LineTotal:S,NOutQty:Q,OPCode,OUFBQty:Q,OutDoc,OutQty:Q,OutReDoc,OutReLine,OWORNO,PassCaps,PassLow," &
            "PlanTDate:D,PriceBefDi,PurFBDoc,SalesDoc,SalesLine,SetWay,SGDoc,Weight:Q")
        AddUDO(SboApplication, SboCompany, "SJ_OUPY", "SJ_MMSOUPY", "SJ_MMSOUPY", "SJ_MMSOUPY1")
        ' PurQuote and OutDoc are text, and ReDate:D is the one date besides DocDate and
        ' DocDueDate.
        Add_Table("SJ_MMSOURE", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,DocDate:D,DocDueDate:D,OutDoc,OutType,PurQuote,ReDate:D,Remark:M,Status")
        Add_Table("SJ_MMSOURE1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Acreage:Q,AffiType,BaseTime:Q,CardCode,CardName:N,DocDueDate:D,DocType,GoodQty:Q,HCkQty:Q,HInQty:Q,HNInQty:Q," &
            "ItemCode,ItemName:N,JQty:Q,LineTotal:S,NBackQty:Q,NInQty:Q,NOutQty:Q,NowDueDate:D,OPCode,OPName:N,OPType2," &
            "OutDoc,OutLine,PriceBefDi,QuaQty:Q,Remark:M,RTCode,RTName:N,SalesDoc,SalesLine,SCQty:Q,SetWay,SGDoc,SQty:Q," &
            "Weight:Q,WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_OURE", "SJ_MMSOURE", "SJ_MMSOURE", "SJ_MMSOURE1")
        Add_Table("SJ_MMSPRCV", SAPbobsCOM.BoUTBTableType.bott_Document, "Status,DocUser,DocDate:D")
        ' Names starting with Fr and To pair off, such as FrFDate and ToFDate or FrOPCode and
        ' ToOPCode; only the :D ones are dates.
        Add_Table("SJ_MMSPRCV1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,CVType,DocType,DODCode,FrFDate:D,FrOPCode,FrSCHDoc,FrSCHLine,FrSDoc," &
            "FrSGDoc,FrTDate:D,FrWODoc,HCVQty:Q,IsAss,ItemArea,ItemCode,ItemName:N,NCVQty:Q,Remark:M,ToBaseTime:Q," &
            "ToCheckDoc,ToFDate:D,ToIsCheck,ToOPCode,ToPTime:Q,ToSGDoc,ToShift,ToSubcont,ToTDate:D,ToWCRes")
        AddUDO(SboApplication, SboCompany, "SJ_PRCV", "SJ_MMSPRCV", "SJ_MMSPRCV", "SJ_MMSPRCV1")
        ' SJ_MMSPRFB has no line table. Hour:Q and Minute:Q are floats, while Second has no suffix
        ' and is text.
        Add_Table("SJ_MMSPRFB", SAPbobsCOM.BoUTBTableType.bott_Document, "Barcode,CardCode,CardCodeC,CardName:N,CardNameC,CheckDoc,crQty2,DeptCode,DocType,DODCode,DSPHDoc,DTL010," &
            "EndTime,FAIHDoc,FAIHLine,FaiQty:Q,FeeQty:Q,Hour:Q,IsCheck,ItemArea,ItemCode,ItemName:N,Minute:Q,NFeeQty:Q," &
            "NOPCode,NSumTime:Q,OPCode,OPDesc:M,OPName:N,OPOrder,OPType,OPType2,ORNO,PerDoc,PlanFDate:D,PlanFTime," &
            "PlanTDate:D,PlanTTime,PLDoc,ProQty:Q,PTime:Q,QuaQty:Q,Remark:M,RTCode,RTName:N,SalesDoc,SalesLine,Second," &
            "SGDoc,Shift,SODoc,STime,Subcont,TeamName:N,ToDate:D,ToFBAKDoc,WCenter,WCRes,WCResName:N,WIPQty:Q,WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_PRFB", "SJ_MMSPRFB", "SJ_MMSPRFB")
        ' SJ_MMSPRLO is bott_MasterData with a bott_MasterDataLines table, SJ_MMSPRLO1, which is
        ' passed to AddMasterUDO below.
        Add_Table("SJ_MMSPRLO", SAPbobsCOM.BoUTBTableType.bott_MasterData, "IsMoldRT,PlSumTime:Q,Status")
        Add_Table("SJ_MMSPRLO1", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines, "BaseTime:Q,ItemCode,NowBsTime:Q,PlFeeQty:Q,PLLineId,PlProQty:Q,SGDoc")
        AddMasterUDO(SboApplication, SboCompany, "SJ_PRLO", "SJ_MMSPRLO", "SJ_MMSPRLO", "SJ_MMSPRLO1")
        Add_Table("SJ_MMSPROM", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_PROM", "SJ_MMSPROM", "SJ_MMSPROM")
        ' ScrQty, QuaQty and ChkQty are quantity floats, while RWLineId has no suffix and is text.
        Add_Table("SJ_MMSQCLS", SAPbobsCOM.BoUTBTableType.bott_Document, "ChkDate:D,ChkQty:Q,ChkTime,DocDate:D,DocType,DocUser,DODCode,EndResult,FaiQty:Q,FrPRFB,HFaiQty:Q,ImageName:N," &
            "IsCheck,ItemArea,ItemCode,ItemName:N,JobDoc,ModeSpec,NFeeQty:Q,NSumTime:Q,OPCode,OPName:N,OPOrder,OPType," &
            "PLDoc,PTime:Q,QuaQty:Q,RTCode,RTName:N,RWDoc,RWLineId,ScrQty:Q,Shift,SQty:Q,SteelNo,STime,WCRes,WODoc")
        Add_Table("SJ_MMSQCLS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CheckPoint,FieldType,InspeCode,InspeName:N,InspeType,RequirVal,SubRemark:M,TolLowLim,TolUpLim")
        AddUDO(SboApplication, SboCompany, "SJ_QCLS", "SJ_MMSQCLS", "SJ_MMSQCLS", "SJ_MMSQCLS1")
        ' SJ_MMSREFB has AccCost and CAccCost as sums and no line table.
        Add_Table("SJ_MMSREFB", SAPbobsCOM.BoUTBTableType.bott_Document, "AccCost:S,BaseTime:Q,CAccCost:S,CCheckQty:Q,CFaiQty:Q,CheckQty:Q,CNFeeQty:Q,CNSumTime:Q,CQuaQty:Q,CScrQty:Q," &
            "FaiQty:Q,IsCheck,NFeeQty:Q,NSumTime:Q,OPCode,PTime:Q,QuaQty:Q,RTCode,RWDoc,RWLine,ScrQty:Q,SGDoc,Status,WODoc")
        AddUDO(SboApplication, SboCompany, "SJ_REFB", "SJ_MMSREFB", "SJ_MMSREFB")
        ' SJ_MMSRETM has the single text field DEPT.
        Add_Table("SJ_MMSRETM", SAPbobsCOM.BoUTBTableType.bott_MasterData, "DEPT")
        AddMasterUDO(SboApplication, SboCompany, "SJ_RETM", "SJ_MMSRETM", "SJ_MMSRETM")
        ' SJ_MMSROUM is a bott_Document header with Active, BOMVer, ItemCode and RTType and no
        ' lines.
        Add_Table("SJ_MMSROUM", SAPbobsCOM.BoUTBTableType.bott_Document, "Active,BOMVer,ItemCode,RTType")
        AddUDO(SboApplication, SboCompany, "SJ_ROUM", "SJ_MMSROUM", "SJ_MMSROUM")
        ' AccRate:Q and LossRate:Q are the rate fields and are stored as quantity floats. PTime:Q
        ' and SQty:Q are the only other numeric fields.
        Add_Table("SJ_MMSROUT", SAPbobsCOM.BoUTBTableType.bott_MasterData, "AccMode,AccRate:Q,ACode,AcTimes,BendNum,BendSide,ByBitNum,CardCode,CardName:N,CheckDoc,CheckName:N,CutNum," &
            "DODCode,DrawFace,DrawView,HowMany,InspProc,InspRec,IsAss,IsCheck,IsFC,IsMoldRT,ItemArea,JoinLgth,JoinNum," &
            "LossRate:Q,LowMold,NOPCode,OPCode,OPDesc:M,OPName:N,OPOrder,OPTeam,OPType,OPType2,OWORHL,PackLay,PackNorm," &
            "PITTime,PolLgth,PolNum,PTime:Q,PuSdFace,RollView,ROUTNum,ScrView,SecShape,SGLUTime,Shift,SowNum,Specoef," &
            "SQty:Q,STime,Subcont,SubRemark:M,TeamName:N,TestCont,ToolNum,TType,UpMold,WCRes,WCResName:N,Worklgth,WorkTime")
        ' SJ_MMSROUT1 gets no user fields, yet it is still passed to AddMasterUDO as a line table.
        Add_Table("SJ_MMSROUT1", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines, "")
        Add_Table("SJ_MMSROUT2", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines, "ACode,ISDY,OPCode,OPName:N,OPOrder,PCode,PName:N,Remark:M,Unit,Variable")
        ' SJ_ROUT registers two line tables, SJ_MMSROUT1 and SJ_MMSROUT2.
        AddMasterUDO(SboApplication, SboCompany, "SJ_ROUT", "SJ_MMSROUT", "SJ_MMSROUT", "SJ_MMSROUT1", "SJ_MMSROUT2")
        Add_Table("SJ_MMSSCT", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_SCT", "SJ_MMSSCT", "SJ_MMSSCT")
        ' SJ_MMSTDIS holds DocTotal:S on the header, and its lines hold the per-line fees as sums.
        Add_Table("SJ_MMSTDIS", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,CntctCode,DocDate:D,DocTotal:S,DocUser,DueDate:D,PurInvo,Remark:M,Status," &
            "TranType,TaxDate:D")
        ' UnitPricV, UnitPricW, ActPricV and ActPricW use :S like the fees, not :P. Volume and
        ' Weight are quantity floats.
        Add_Table("SJ_MMSTDIS1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ActFee:S,ActPricV:S,ActPricW:S,Address:M,CardCode,CardName:N,DAddress:M,DelivFee:S,DiffPerc,DisFee:S,DocFee:S," &
            "ForkFee:S,GetFee:S,InsFee:S,IsZY,ReceFee:S,Remark:M,SOBase,SOrder,Status,TaxDate:D,TranType,UnitFee:S," &
            "UnitPricV:S,UnitPricW:S,Volume:Q,Weight:Q")
        AddUDO(SboApplication, SboCompany, "SJ_TDIS", "SJ_MMSTDIS", "SJ_MMSTDIS", "SJ_MMSTDIS1")
        ' SJ_MMSTEPS1 is bott_NoObject with only ProCode and no UDO.
        Add_Table("SJ_MMSTEPS1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "ProCode")
        ' ChkQty:Q and ProQty:Q are the only numbers on the SJ_MMSTFAI header.
        Add_Table("SJ_MMSTFAI", SAPbobsCOM.BoUTBTableType.bott_Document, "CardCode,CardName:N,CheckDoc,ChkDate:D,ChkQty:Q,ChkTime,ChkUser,DeptCode,DocDate:D,DocType," &
            "DocUser,EndResult,ItemCode,ItemName:N,OPCode,OPDesc:M,OPName:N,ProQty:Q,RTCode,RTName:N,SalesDoc,SalesLine," &
            "SGDoc,Shift,TeamName:N,WCenter,WcRes,WODoc")
        ' SJ_MMSTFAI1 carries a shorter inspection list than SJ_MMSMMTS1, without the limit fields
        ' or RequirVal.
        Add_Table("SJ_MMSTFAI1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "FieldType,InspeCode,InspeName:N,InspeType,SubRemark:M")
        AddUDO(SboApplication, SboCompany, "SJ_TFAI", "SJ_MMSTFAI", "SJ_MMSTFAI", "SJ_MMSTFAI1")
        Add_Table("SJ_MMSTIMI", SAPbobsCOM.BoUTBTableType.bott_Document, "BTeamCode,BTeamName:N,DocDate:D,DocUser,DueDate:D,TeamCode,TeamName:N")
        Add_Table("SJ_MMSTIMI1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,EmpID,EndDate:D,FromDate:D,ImplDoc,ItemCode,ItemName:N,ProUser")
        ' The fields One to Twelve have no suffix and are 50-character text. BaseBrPay, BrPay,
        ' FuelCost, MealCost, ParkFee, RepCost and SumTotal are sums.
        Add_Table("SJ_MMSUCAR", SAPbobsCOM.BoUTBTableType.bott_Document, "ALLTime:Q,BackDate:D,BackTime,BaseBrPay:S,BaseTime:Q,BestMpg,BrPay:S,CallName:N,CarNO,CarNOs,CarTime:Q," &
            "Competent,Driver,EatTime:Q,Eight,Eleven,Five,Four,FuelCon,FuelCost:S,GBTime:Q,GoDate:D,GoTime,MatRow," &
            "MealCost:S,Nine,Note:M,One,Other,ParkFee:S,Partners,PayTime,Remark:M,RepCost:S,Seven,Six,SMiles,SSecName:N," &
            "Status,SumMiles,SumTotal:S,Ten,Three,TMiles,TrnspCode,TSecName:N,Twelve,Two,Volation,WaitTime,WorkTime")
        Add_Table("SJ_MMSUCAR1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "Address2:M,AsLocalSL,AsLocalSO,AVolume:Q,BaseEntry,BaseLine,BaseNum,BaseType,BoxQty:Q,CardCode,CardName:N," &
            "FrdDNDoc,FrdPUDoc,FromDB,FrQty:Q,FrWhsCode,GVolume:Q,InvenDoc,IsCreate,IsFrdDN,IsFrdPU,IsInvened,ItemCode," &
            "ItemName:N,Onhand:Q,Qty:Q,RefType,SDOrder,ShipTo,SoEntry,SoLine,SOrder,tOnHand:Q,TreeType,Volume:Q,WhsCode")
        ' SJ_MMSUCAR2 repeats most of the SJ_MMSUCAR header fields, One to Twelve included.
        Add_Table("SJ_MMSUCAR2", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ALLTime:Q,BackDate:D,BackTime,BaseBrPay:S,BaseTime:Q,BestMpg,BrPay:S,CallName:N,CarNO,CarTime:Q,Competent," &
            "Driver,EatTime:Q,Eight,Eleven,Five,Four,FuelCon,FuelCost:S,GBTime:Q,GoDate:D,GoTime,MealCost:S,Nine,One,Other," &
            "ParkFee:S,Partners,PayTime,Remark:M,RepCost:S,Seven,Six,SMiles,SSecName:N,SumMiles,SumTotal:S,Ten,Three," &
            "TMiles,TSecName:N,Twelve,Two,Volation,WaitTime,WorkTime")
        ' SJ_UCAR registers both SJ_MMSUCAR1 and SJ_MMSUCAR2.
        AddUDO(SboApplication, SboCompany, "SJ_UCAR", "SJ_MMSUCAR", "SJ_MMSUCAR", "SJ_MMSUCAR1", "SJ_MMSUCAR2")
        ' SJ_MMSWCGP is master data with two bott_MasterDataLines tables, which are registered
        ' together below.
        Add_Table("SJ_MMSWCGP", SAPbobsCOM.BoUTBTableType.bott_MasterData, "WCCode")
        Add_Table("SJ_MMSWCGP1", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines, "OPCode,QTY:Q")
        ' Cycle:Q is a quantity float and EndDate a date, and BYContent:M holds up to 254
        ' characters.
        Add_Table("SJ_MMSWCGP2", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines, "BYContent:M,BYLevel,Cycle:Q,EndDate:D,IsBY")
        AddMasterUDO(SboApplication, SboCompany, "SJ_WCGP", "SJ_MMSWCGP", "SJ_MMSWCGP", "SJ_MMSWCGP1", "SJ_MMSWCGP2")
        ' The UDO code SJ_WOPAH keeps the trailing H of the header name, unlike SJ_010, whose code
        ' drops it from SJ_MMS010H.
        Add_Table("SJ_MMSWOPAH", SAPbobsCOM.BoUTBTableType.bott_Document, "DocType,FromDate:D,Status,ToDate:D")
        Add_Table("SJ_MMSWOPAL", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "ItemCode,OPCode,OPOrder,OWORNO,QTY:Q,Rout")
        Add_Table("SJ_MMSWOPAT", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "AccMode,AccRate:Q,BaseQty:Q,BOM,CardCode,CardCodeC,CardName:N,CheckDoc,Choose,DEPT,DEPTNO,DODCode,DSPHDoc," &
            "DTL010,DueDate:D,EDate:D,EffWTime:Q,ETime,FAIHDoc,FAIHLine,HowMany,IsApp,IsCancel,IsCheck,IsFC,ItemArea," &
            "ItemCode,ItemName:N,NOPCode,OPCode,OPDesc:M,OPName:N,OPOrder,OPType,OPType2,OWORHL,OWORNO,PerDoc,PO,PrdEntry," &
            "PTime:Q,QTY:Q,Rout,RTName:N,SalesDoc,SalesLine,SDate:D,Shift,StartDate:D,STime,Subcont,SubRemark:M,TeamName:N," &
            "TestCont,TType,UnitTime:Q,WCRes,WCResName:N,WOCE")
        ' SJ_WOPAH takes SJ_MMSWOPAL and SJ_MMSWOPAT as its lines.
        AddUDO(SboApplication, SboCompany, "SJ_WOPAH", "SJ_MMSWOPAH", "SJ_MMSWOPAH", "SJ_MMSWOPAL", "SJ_MMSWOPAT")
        ' SJ_MMSWQCF1 is bott_NoObject. BZFee, ESFee and SFee are sums, and SVolume is a quantity
        ' float.
        Add_Table("SJ_MMSWQCF1", SAPbobsCOM.BoUTBTableType.bott_NoObject, "BZFee:S,CardCode,CardName:N,CateA,CateB,ESFee:S,Qty:Q,SFee:S,SVolume:Q")
        Add_Table("SJ_OURT", SAPbobsCOM.BoUTBTableType.bott_Document, "CadsGroup,CardCode,CardName:N,CheckUser,DocDate:D,DocTime,DocUser,PrtDate:D,Status")
        ' OutQty, SChkQty and LQty are quantity floats, while PassCaps and PassLow are text.
        Add_Table("SJ_OURT1", SAPbobsCOM.BoUTBTableType.bott_DocumentLines, "CardCode,CardName:N,ChkQty:Q,Choose,ClaimDate:D,ClaimTime,ComQty:Q,DelDoc,DeteDate:D," &
            "DeteDesc:M,DeteLevl,DetePro,DeteTool,DeteType,FLocation,FWarehouse,FWhsCode,GoodQty:Q,GoodQty2,InQty:Q," &
            "IsCheck,IsConfirm,IsCreate,IsReturn,ItemCode,ItemName:N,LQty:Q,OutQty:Q,PassCaps,PassLow,PchkDoc,PchkLine," &
            "PurDoc,PurLine,SChkQty:Q,SQty:Q,TWarehouse")
        AddUDO(SboApplication, SboCompany, "SJ_OURT", "SJ_OURT", "SJ_OURT", "SJ_OURT1")
        ' SJ_PRDL is master data with no user fields.
        Add_Table("SJ_PRDL", SAPbobsCOM.BoUTBTableType.bott_MasterData, "")
        AddMasterUDO(SboApplication, SboCompany, "SJ_PRDL", "SJ_PRDL", "SJ_PRDL")
        ' SJ_SCJL is the last APS table: a bott_Document header without lines, registered with its
        ' header alone.
        Add_Table("SJ_SCJL", SAPbobsCOM.BoUTBTableType.bott_Document, "BoxNo,CreDate:D,CZUser,ISFG,ISKG,ISWG,ISXJJG,ResCode,SGDoc,SJFrDate:D,SJFrTime,SJToDate:D,SJToTime,User")
        AddUDO(SboApplication, SboCompany, "SJ_SCJL", "SJ_SCJL", "SJ_SCJL")
    End Sub

    ''' <summary>
    ''' 建用户表 sTable(不带 @), 再按 sFields 建字段。
    ''' </summary>
    Private Shared Sub Add_Table(ByVal sTable As String, ByVal TableType As SAPbobsCOM.BoUTBTableType, ByVal sFields As String)
        ' The table is created under the bare name, and its description is that name in
        ' parentheses. For example, SJ_BCPS is described as (SJ_BCPS).
        AddUserTable(SboApplication, SboCompany, sTable, "(" & sTable & ")", TableType)
        ' Fields are added only after the table exists and are addressed by the @ name. For
        ' example, SJ_BCPS gets its fields on @SJ_BCPS.
        Add_Fields("@" & sTable, sFields)
    End Sub

    ''' <summary>
    ''' sFields: 逗号分隔的字段名(不带 U_), 可带类型后缀: :D 日期, :Q 数量, :S 金额, :P 价格, :N 名称(100 位), :M 备注(254 位);
    ''' 不带后缀的为 50 位字符。字段描述即字段名。
    ''' </summary>
    Private Shared Sub Add_Fields(ByVal sTable As String, ByVal sFields As String)
        ' RemoveEmptyEntries drops empty pieces, so an empty list adds no fields and a doubled or
        ' trailing comma is skipped. For example, "Qty:Q,,Remark:M" creates only Qty and Remark.
        For Each sField As String In sFields.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            ' The suffix is what follows the first colon: "ItemName:N" splits into ItemName and N.
            ' Only s(1) is read, so anything after a second colon is ignored.
            Dim s() As String = sField.Split(":"c)
            ' Without a colon s has one element, and the If yields an empty string instead of
            ' reading past the end of the array. That case, and any suffix not listed below, falls
            ' to Case Else.
            Select Case If(s.Length > 1, s(1), "")
                Case "D"
                    ' Dates are db_Date, given size 10.
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Date, 10)
                Case "Q"
                    ' Q, S and P all make a db_Float of size 10 and differ only in subtype:
                    ' quantity, sum or price.
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Quantity)
                Case "S"
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Sum)
                Case "P"
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Float, 10, SAPbobsCOM.BoFldSubTypes.st_Price)
                Case "N"
                    ' :N names get 100 characters, double the default.
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
                Case "M"
                    ' :M gives a 254-character db_Alpha, not a memo-type field, so the text has a
                    ' 254-character cap.
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Alpha, 254)
                Case Else
                    ' Unsuffixed names get 50 characters, and so do names with an unknown suffix.
                    ' For example, Status and Status:X both land here, and each creates a field
                    ' named Status.
                    AddUserField(SboApplication, SboCompany, sTable, s(0), s(0), SAPbobsCOM.BoFieldTypes.db_Alpha, 50)
            End Select
        Next
    End Sub

End Class
End Namespace
