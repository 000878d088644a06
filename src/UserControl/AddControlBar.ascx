<%@ Control Language="C#" AutoEventWireup="true" Inherits="SelteRia.UserControl.AddControlBar" %>
<asp:Panel ID="panel" runat="server">
    <asp:Label ID="lblFunctionTitle" runat="server" Font-Bold="true" />
    <asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" ToolTip="查询" />
    <asp:ImageButton ID="btnAdd" runat="server" AlternateText="新增" ToolTip="新增" />
    <asp:ImageButton ID="btnOK" runat="server" AlternateText="执行" ToolTip="执行" />
    <asp:ImageButton ID="btnHideShow" runat="server" AlternateText="隐藏/显示" ToolTip="隐藏/显示" />
    <asp:ImageButton ID="btnEdit" runat="server" AlternateText="编辑" ToolTip="编辑" />
    <asp:ImageButton ID="btnSave" runat="server" AlternateText="保存" ToolTip="保存" />
    <asp:ImageButton ID="btnDelete" runat="server" AlternateText="删除" ToolTip="删除" />
    <asp:ImageButton ID="btnCancel" runat="server" AlternateText="返回" ToolTip="返回" />
</asp:Panel>
