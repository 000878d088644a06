<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.Login" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>MMS 模具管理系统 - 登录</title></head>
<body>
<form id="form1" runat="server">
    <h3>MMS 模具管理系统</h3>
    <p><asp:Localize ID="lblID" runat="server" Text="帐号：" /><asp:TextBox ID="tbUserID" runat="server" /></p>
    <p><asp:Localize ID="lblPwd" runat="server" Text="密码：" /><asp:TextBox ID="tbPassword" runat="server" TextMode="Password" /></p>
    <asp:RadioButtonList ID="rbtCulture" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Text="中文" Value="zh-CN" Selected="True" />
        <asp:ListItem Text="English" Value="en-US" />
    </asp:RadioButtonList>
    <asp:Button ID="btnLoginIn" runat="server" Text="登录" OnClick="btnLoginIn_Click1" />
</form>
</body>
</html>
