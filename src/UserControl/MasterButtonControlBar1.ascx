<%@ Control Language="C#" AutoEventWireup="true" Inherits="SelteRia.UserControl.MasterButtonControlBar1" %>
<asp:Panel ID="panel" runat="server">
    <asp:Button ID="btnQuery" runat="server" Text="查询" />
    <asp:Button ID="btnAdd" runat="server" Text="新增" />
    <asp:Button ID="btnEdit" runat="server" Text="编辑" />
    <asp:Button ID="btnSave" runat="server" Text="保存" />
    <asp:Button ID="btnExcel" runat="server" Text="Excel" />
    <asp:Button ID="btnDelete" runat="server" Text="删除" />
    <asp:Button ID="btnPrint" runat="server" Text="打印" />
    <asp:Button ID="btnCopy" runat="server" Text="复制" />
    <asp:Button ID="btnReport" runat="server" Text="报表" />
    <asp:Button ID="btnClosePrint" runat="server" Text="关闭打印" />
    <asp:Button ID="btnCancel" runat="server" Text="取消" />
    <asp:Button ID="btnReset" runat="server" Text="重置" />
    <asp:Button ID="btnReturn" runat="server" Text="撤销" />
    <asp:Button ID="btnHelp" runat="server" Text="帮助" />
    <asp:Button ID="btnExit" runat="server" Text="离开" />
</asp:Panel>
