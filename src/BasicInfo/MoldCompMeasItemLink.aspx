<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MoldCompMeasItemLink" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具零配件量测项目</title></head>
<body>
<form id="form1" runat="server">
机种：<asp:DropDownList ID="DropDownList6" runat="server" />
<asp:Label ID="lblMaintainUser" runat="server" Text="零配件名称：" /><asp:DropDownList ID="DropDownList3" runat="server" />
<asp:Label ID="Label14" runat="server" Text="量测项目：" /><asp:DropDownList ID="DropDownList4" runat="server" />
<asp:Label ID="lblDateStart" runat="server" Text="日期：" /><asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblDateEnd" runat="server" Text="至" /><asp:TextBox ID="txtDateEnd" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" />
<table>
    <tr><td><asp:Label ID="Label5" runat="server" Text="机种：" /></td><td><asp:TextBox ID="txtMachine" runat="server" /></td>
        <td><asp:Label ID="Label1" runat="server" Text="零配件：" /></td><td><asp:TextBox ID="txtMachine0" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label6" runat="server" Text="量测站：" /></td><td><asp:DropDownList ID="ddlStationName0" runat="server" /></td>
        <td><asp:Label ID="Label7" runat="server" Text="量测项目：" /></td><td><asp:TextBox ID="txtMachine2" runat="server" />
        <asp:DropDownList ID="DropDownList2" runat="server" /><asp:DropDownList ID="ddlStationName1" runat="server" /></td></tr>
    <tr><td colspan="4"><asp:CheckBox ID="CheckBox1" runat="server" Text="可侧" /><asp:CheckBox ID="CheckBox2" runat="server" Text="固侧" /></td></tr>
    <tr><td><asp:CheckBox ID="C2" runat="server" /></td><td><asp:TextBox ID="txtMachine3" runat="server" /></td>
        <td><asp:CheckBox ID="C3" runat="server" /></td><td><asp:TextBox ID="txtMachine4" runat="server" /></td></tr>
    <tr><td><asp:CheckBox ID="C4" runat="server" /></td><td><asp:TextBox ID="txtMachine5" runat="server" /></td>
        <td><asp:CheckBox ID="C5" runat="server" /></td><td><asp:TextBox ID="txtMachine6" runat="server" /></td></tr>
</table>
<asp:Button ID="Button3" runat="server" Text="保存" />
<asp:Button ID="Button4" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
