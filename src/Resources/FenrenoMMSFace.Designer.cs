namespace Resources {
    /// <summary>
    ///   一個強型別的資源類別，be used for looking up localized strings, etc.
    /// </summary>
    // 這個類別是利用 StronglyTypedResourceBuilder
    // 類別透過像是 ResGen 或 Visual Studio 的工具自動產生的。
    // 若要加入或移除成員，請編輯您的 .ResX 檔然後
    // 重新執行 ResGen 以產生新的 .Designer.cs 檔。
    // 或者您可以使用 /str 選項重新執行 ResGen，或重新
    // 建置 VS 專案。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "10.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class FenrenoMMSFace {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FenrenoMMSFace() {
        }
        
        /// <summary>
        ///   傳回這個類別使用的快取的 ResourceManager 執行個體。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Resources.FenrenoMMSFace", global::System.Reflection.Assembly.Load("App_GlobalResources"));
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   覆寫目前執行緒的 CurrentUICulture 屬性，對
        ///   所有資源查閱(Resource Lookup) 使用這個強型別的資源類別。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   查詢類似 新增 的當地語系化字串。
        /// </summary>
        internal static string btnAdd {
            get {
                return ResourceManager.GetString("btnAdd", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 返回 的當地語系化字串。
        /// </summary>
        internal static string btnBack {
            get {
                return ResourceManager.GetString("btnBack", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 取消 的當地語系化字串。
        /// </summary>
        internal static string btnCancel {
            get {
                return ResourceManager.GetString("btnCancel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 關閉 的當地語系化字串。
        /// </summary>
        internal static string btnClose {
            get {
                return ResourceManager.GetString("btnClose", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 删除 的當地語系化字串。
        /// </summary>
        internal static string btnDelete {
            get {
                return ResourceManager.GetString("btnDelete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 修改 的當地語系化字串。
        /// </summary>
        internal static string btnEdit {
            get {
                return ResourceManager.GetString("btnEdit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 退出 的當地語系化字串。
        /// </summary>
        internal static string btnExit {
            get {
                return ResourceManager.GetString("btnExit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 帮助 的當地語系化字串。
        /// </summary>
        internal static string btnHelp {
            get {
                return ResourceManager.GetString("btnHelp", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 详情 的當地語系化字串。
        /// </summary>
        internal static string btnInfo {
            get {
                return ResourceManager.GetString("btnInfo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 入库 的當地語系化字串。
        /// </summary>
        internal static string btnInStation {
            get {
                return ResourceManager.GetString("btnInStation", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 修改 的當地語系化字串。
        /// </summary>
        internal static string btnModify {
            get {
                return ResourceManager.GetString("btnModify", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 第一页 的當地語系化字串。
        /// </summary>
        internal static string btnMoveFirst {
            get {
                return ResourceManager.GetString("btnMoveFirst", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 最后一页 的當地語系化字串。
        /// </summary>
        internal static string btnMoveLast {
            get {
                return ResourceManager.GetString("btnMoveLast", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 下一页 的當地語系化字串。
        /// </summary>
        internal static string btnMoveNext {
            get {
                return ResourceManager.GetString("btnMoveNext", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 上一页 的當地語系化字串。
        /// </summary>
        internal static string btnMovePrevious {
            get {
                return ResourceManager.GetString("btnMovePrevious", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 下一步 的當地語系化字串。
        /// </summary>
        internal static string btnNext {
            get {
                return ResourceManager.GetString("btnNext", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 确定 的當地語系化字串。
        /// </summary>
        internal static string btnOk {
            get {
                return ResourceManager.GetString("btnOk", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 出库 的當地語系化字串。
        /// </summary>
        internal static string btnOutStation {
            get {
                return ResourceManager.GetString("btnOutStation", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 刷新 的當地語系化字串。
        /// </summary>
        internal static string btnRefresh {
            get {
                return ResourceManager.GetString("btnRefresh", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 保存 的當地語系化字串。
        /// </summary>
        internal static string btnSave {
            get {
                return ResourceManager.GetString("btnSave", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 查詢 的當地語系化字串。
        /// </summary>
        internal static string btnSearch {
            get {
                return ResourceManager.GetString("btnSearch", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 操作类型 的當地語系化字串。
        /// </summary>
        internal static string fActionType {
            get {
                return ResourceManager.GetString("fActionType", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 附件 的當地語系化字串。
        /// </summary>
        internal static string fAttachFile {
            get {
                return ResourceManager.GetString("fAttachFile", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 品牌 的當地語系化字串。
        /// </summary>
        internal static string fBrand {
            get {
                return ResourceManager.GetString("fBrand", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 Cavity 號碼 的當地語系化字串。
        /// </summary>
        internal static string fCavNo {
            get {
                return ResourceManager.GetString("fCavNo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 備注 的當地語系化字串。
        /// </summary>
        internal static string fComment {
            get {
                return ResourceManager.GetString("fComment", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 零件名稱 的當地語系化字串。
        /// </summary>
        internal static string fCompName {
            get {
                return ResourceManager.GetString("fCompName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 零件流水號 的當地語系化字串。
        /// </summary>
        internal static string fCompsSeqCode {
            get {
                return ResourceManager.GetString("fCompsSeqCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 芯工作狀態 的當地語系化字串。
        /// </summary>
        internal static string fCoreWorkStatus {
            get {
                return ResourceManager.GetString("fCoreWorkStatus", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 數量 的當地語系化字串。
        /// </summary>
        internal static string fCount {
            get {
                return ResourceManager.GetString("fCount", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 建立日期 的當地語系化字串。
        /// </summary>
        internal static string fCreateDate {
            get {
                return ResourceManager.GetString("fCreateDate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 建立人 的當地語系化字串。
        /// </summary>
        internal static string fCreator {
            get {
                return ResourceManager.GetString("fCreator", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 使用狀態 的當地語系化字串。
        /// </summary>
        internal static string fEffectStatus {
            get {
                return ResourceManager.GetString("fEffectStatus", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 设备類別 的當地語系化字串。
        /// </summary>
        internal static string fEquipCategory {
            get {
                return ResourceManager.GetString("fEquipCategory", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 设备編號 的當地語系化字串。
        /// </summary>
        internal static string fEquipCode {
            get {
                return ResourceManager.GetString("fEquipCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 ERP Code的原始類型是 nvarchar(20)。 的當地語系化字串。
        /// </summary>
        internal static string fEquipErpCode {
            get {
                return ResourceManager.GetString("fEquipErpCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 设备名稱 的當地語系化字串。
        /// </summary>
        internal static string fEquipName {
            get {
                return ResourceManager.GetString("fEquipName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 配套数量 的當地語系化字串。
        /// </summary>
        internal static string fEquipQty {
            get {
                return ResourceManager.GetString("fEquipQty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 设备类型 的當地語系化字串。
        /// </summary>
        internal static string fEquipType {
            get {
                return ResourceManager.GetString("fEquipType", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 工廠別 的當地語系化字串。
        /// </summary>
        internal static string fFactory {
            get {
                return ResourceManager.GetString("fFactory", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 存储路径 的當地語系化字串。
        /// </summary>
        internal static string fFilePath {
            get {
                return ResourceManager.GetString("fFilePath", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 刀具编号 的當地語系化字串。
        /// </summary>
        internal static string fKniftCode {
            get {
                return ResourceManager.GetString("fKniftCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 产品数量 的當地語系化字串。
        /// </summary>
        internal static string fKniftNum {
            get {
                return ResourceManager.GetString("fKniftNum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 收刀人 的當地語系化字串。
        /// </summary>
        internal static string fKniftOperator {
            get {
                return ResourceManager.GetString("fKniftOperator", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 加工規格 的當地語系化字串。
        /// </summary>
        internal static string fKniftSpec {
            get {
                return ResourceManager.GetString("fKniftSpec", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 设备編號 的當地語系化字串。
        /// </summary>
        internal static string fLaserCode {
            get {
                return ResourceManager.GetString("fLaserCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 產品尺寸 的當地語系化字串。
        /// </summary>
        internal static string fLensNum {
            get {
                return ResourceManager.GetString("fLensNum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 库位 的當地語系化字串。
        /// </summary>
        internal static string fLocation {
            get {
                return ResourceManager.GetString("fLocation", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目下限說明 的當地語系化字串。
        /// </summary>
        internal static string fLowerLimit {
            get {
                return ResourceManager.GetString("fLowerLimit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 制造設備 的當地語系化字串。
        /// </summary>
        internal static string fManufactureEquip {
            get {
                return ResourceManager.GetString("fManufactureEquip", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 材質 的當地語系化字串。
        /// </summary>
        internal static string fMaterialType {
            get {
                return ResourceManager.GetString("fMaterialType", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目編號 的當地語系化字串。
        /// </summary>
        internal static string fMeasItemCode {
            get {
                return ResourceManager.GetString("fMeasItemCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目名稱 的當地語系化字串。
        /// </summary>
        internal static string fMeasItemName {
            get {
                return ResourceManager.GetString("fMeasItemName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目標準 的當地語系化字串。
        /// </summary>
        internal static string fMeasStandard {
            get {
                return ResourceManager.GetString("fMeasStandard", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測單號 的當地語系化字串。
        /// </summary>
        internal static string fMeasureCode {
            get {
                return ResourceManager.GetString("fMeasureCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測時間 的當地語系化字串。
        /// </summary>
        internal static string fMeasureDate {
            get {
                return ResourceManager.GetString("fMeasureDate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目數量 的當地語系化字串。
        /// </summary>
        internal static string fMeasureItemNum {
            get {
                return ResourceManager.GetString("fMeasureItemNum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 检测者 的當地語系化字串。
        /// </summary>
        internal static string fMeasureOperator {
            get {
                return ResourceManager.GetString("fMeasureOperator", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測値 的當地語系化字串。
        /// </summary>
        internal static string fMeasValue {
            get {
                return ResourceManager.GetString("fMeasValue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 型番號 的當地語系化字串。
        /// </summary>
        internal static string fModelNo {
            get {
                return ResourceManager.GetString("fModelNo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 机型 的當地語系化字串。
        /// </summary>
        internal static string fModelType {
            get {
                return ResourceManager.GetString("fModelType", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 修改人 的當地語系化字串。
        /// </summary>
        internal static string fModifier {
            get {
                return ResourceManager.GetString("fModifier", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 修改日期 的當地語系化字串。
        /// </summary>
        internal static string fModifyDate {
            get {
                return ResourceManager.GetString("fModifyDate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 模具分類 的當地語系化字串。
        /// </summary>
        internal static string fMoldCategory {
            get {
                return ResourceManager.GetString("fMoldCategory", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 Black Mold 的當地語系化字串。
        /// </summary>
        internal static string fMoldCategoryBlack {
            get {
                return ResourceManager.GetString("fMoldCategoryBlack", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 Lens Mold 的當地語系化字串。
        /// </summary>
        internal static string fMoldCategoryLens {
            get {
                return ResourceManager.GetString("fMoldCategoryLens", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 型腔數 的當地語系化字串。
        /// </summary>
        internal static string fMoldCavs {
            get {
                return ResourceManager.GetString("fMoldCavs", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 模號 的當地語系化字串。
        /// </summary>
        internal static string fMoldCode {
            get {
                return ResourceManager.GetString("fMoldCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 模具分圖版本 的當地語系化字串。
        /// </summary>
        internal static string fMoldDrawVer {
            get {
                return ResourceManager.GetString("fMoldDrawVer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 模具面次 的當地語系化字串。
        /// </summary>
        internal static string fMoldSide {
            get {
                return ResourceManager.GetString("fMoldSide", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 模具設計圖檔號碼 的當地語系化字串。
        /// </summary>
        internal static string fMoldVer {
            get {
                return ResourceManager.GetString("fMoldVer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目規格 的當地語系化字串。
        /// </summary>
        internal static string fMustValue {
            get {
                return ResourceManager.GetString("fMustValue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 使用方向 的當地語系化字串。
        /// </summary>
        internal static string fOpening {
            get {
                return ResourceManager.GetString("fOpening", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 备注 的當地語系化字串。
        /// </summary>
        internal static string fOutStockComment {
            get {
                return ResourceManager.GetString("fOutStockComment", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 領用人 的當地語系化字串。
        /// </summary>
        internal static string fOutStockUser {
            get {
                return ResourceManager.GetString("fOutStockUser", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 零件名稱 的當地語系化字串。
        /// </summary>
        internal static string fPartName {
            get {
                return ResourceManager.GetString("fPartName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 零件料號 的當地語系化字串。
        /// </summary>
        internal static string fPartNo {
            get {
                return ResourceManager.GetString("fPartNo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 產品名稱 的當地語系化字串。
        /// </summary>
        internal static string fProductName {
            get {
                return ResourceManager.GetString("fProductName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 產品料號 的當地語系化字串。
        /// </summary>
        internal static string fProductNum {
            get {
                return ResourceManager.GetString("fProductNum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 送修日期 的當地語系化字串。
        /// </summary>
        internal static string fRepairDate {
            get {
                return ResourceManager.GetString("fRepairDate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 狀態 的當地語系化字串。
        /// </summary>
        internal static string fStatus {
            get {
                return ResourceManager.GetString("fStatus", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量测项目单位 的當地語系化字串。
        /// </summary>
        internal static string fStatusCode {
            get {
                return ResourceManager.GetString("fStatusCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 存放區域 的當地語系化字串。
        /// </summary>
        internal static string fStockArea {
            get {
                return ResourceManager.GetString("fStockArea", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 库位编号 的當地語系化字串。
        /// </summary>
        internal static string fStockCode {
            get {
                return ResourceManager.GetString("fStockCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 库位名稱 的當地語系化字串。
        /// </summary>
        internal static string fStockName {
            get {
                return ResourceManager.GetString("fStockName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 操作狀態 的當地語系化字串。
        /// </summary>
        internal static string fStockStatus {
            get {
                return ResourceManager.GetString("fStockStatus", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 单位 的當地語系化字串。
        /// </summary>
        internal static string fUnit {
            get {
                return ResourceManager.GetString("fUnit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 量測項目上限說明 的當地語系化字串。
        /// </summary>
        internal static string fUpperLimit {
            get {
                return ResourceManager.GetString("fUpperLimit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 操作人 的當地語系化字串。
        /// </summary>
        internal static string fWorker {
            get {
                return ResourceManager.GetString("fWorker", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 操作時間 的當地語系化字串。
        /// </summary>
        internal static string fWorkingDate {
            get {
                return ResourceManager.GetString("fWorkingDate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 已选择 的當地語系化字串。
        /// </summary>
        internal static string lbChecked {
            get {
                return ResourceManager.GetString("lbChecked", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 当前第页 的當地語系化字串。
        /// </summary>
        internal static string lblCurrentPageText {
            get {
                return ResourceManager.GetString("lblCurrentPageText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 实际保养时间从： 的當地語系化字串。
        /// </summary>
        internal static string lblMaintainTimeFrom {
            get {
                return ResourceManager.GetString("lblMaintainTimeFrom", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 至： 的當地語系化字串。
        /// </summary>
        internal static string lblMaintainTimeTo {
            get {
                return ResourceManager.GetString("lblMaintainTimeTo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 吸塑模仁明細 的當地語系化字串。
        /// </summary>
        internal static string lblMoldCan {
            get {
                return ResourceManager.GetString("lblMoldCan", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 內模明細 的當地語系化字串。
        /// </summary>
        internal static string lblMoldCore {
            get {
                return ResourceManager.GetString("lblMoldCore", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 笔记录, 每页显示 的當地語系化字串。
        /// </summary>
        internal static string lblRecords {
            get {
                return ResourceManager.GetString("lblRecords", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 共有 的當地語系化字串。
        /// </summary>
        internal static string lblTotalPageText {
            get {
                return ResourceManager.GetString("lblTotalPageText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查詢類似 共有 的當地語系化字串。
        /// </summary>
        internal static string lbTotalRecordCountText {
            get {
                return ResourceManager.GetString("lbTotalRecordCountText", resourceCulture);
            }
        }
    }
}
