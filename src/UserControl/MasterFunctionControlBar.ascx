<%@ Control Language="C#" AutoEventWireup="true" Inherits="SelteRia.UserControl.MasterFunctionControlBar1" %>
<asp:Panel ID="panel" runat="server">
    <asp:Label ID="lblFunctionTitle" runat="server" Font-Bold="true" />
    <asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" ToolTip="查询" />
    <asp:ImageButton ID="btnAdd" runat="server" AlternateText="新增" ToolTip="新增" />
    <asp:ImageButton ID="btnOK" runat="server" AlternateText="执行" ToolTip="执行" />
    <asp:ImageButton ID="btnEdit" runat="server" AlternateText="编辑" ToolTip="编辑" />
    <asp:ImageButton ID="btnSave" runat="server" AlternateText="保存" ToolTip="保存" />
    <asp:ImageButton ID="btnSaveAs" runat="server" AlternateText="另存" ToolTip="另存" />
    <asp:ImageButton ID="btnExcel" runat="server" AlternateText="Excel" ToolTip="Excel" />
    <asp:ImageButton ID="btnDisable" runat="server" AlternateText="失效" ToolTip="失效" />
    <asp:ImageButton ID="btnEnable" runat="server" AlternateText="生效" ToolTip="生效" />
    <asp:ImageButton ID="btnDelete" runat="server" AlternateText="删除" ToolTip="删除" />
    <asp:ImageButton ID="btnPrint" runat="server" AlternateText="打印" ToolTip="打印" />
    <asp:ImageButton ID="btnReturn" runat="server" AlternateText="撤销" ToolTip="撤销" />
    <asp:ImageButton ID="btnExit" runat="server" AlternateText="返回" ToolTip="返回" />
    <asp:ImageButton ID="btnCopy" runat="server" AlternateText="复制" ToolTip="复制" />
    <asp:ImageButton ID="btnHelp" runat="server" AlternateText="帮助" ToolTip="帮助" />
    <asp:ImageButton ID="btnCancel" runat="server" AlternateText="取消" ToolTip="取消" />
</asp:Panel>
