<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.AddCoreInStation" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模仁入站</title></head>
<body>
<form id="form1" runat="server">
<table>
    <tr><td>模仁编号：</td><td><asp:TextBox ID="TextBox4" runat="server" /></td></tr>
    <tr><td>机种：</td><td><asp:DropDownList ID="ddpM_ProdMoudle_Name" runat="server" /></td></tr>
    <tr><td>模别：</td><td><asp:DropDownList ID="ddpM_ProdMoudle_CNum" runat="server" /></td></tr>
    <tr><td>穴号：</td><td><asp:DropDownList ID="ddpM_ProdMoudle_Num" runat="server" /><asp:DropDownList ID="ddpM_ProdMoudle_Num0" runat="server" /></td></tr>
    <tr><td>站别：</td><td><asp:DropDownList ID="DropDownList1" runat="server" /><asp:TextBox ID="TextBox1" runat="server" /></td></tr>
    <tr><td>规格：</td><td><asp:DropDownList ID="ddpM_ProdMoudle_Sig" runat="server" /><asp:TextBox ID="txtM_ProdMoudle_Std" runat="server" /><asp:TextBox ID="txtM_ProdMoudle_Upp" runat="server" /></td></tr>
    <tr><td>人员：</td><td><asp:DropDownList ID="DropDownList2" runat="server" /></td></tr>
    <tr><td>时间：</td><td><asp:TextBox ID="txtSystime" runat="server" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
<asp:Button ID="btnquitdata" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
