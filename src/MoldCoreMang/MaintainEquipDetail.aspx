<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MaintainEquipDetail" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>设备保养明细</title></head>
<body>
<form id="form1" runat="server">
<table>
    <tr><td>设备编号：</td><td><asp:TextBox ID="TextBox4" runat="server" /></td><td>设备名称：</td><td><asp:TextBox ID="TextBox5" runat="server" /></td></tr>
    <tr><td>保养项目：</td><td><asp:DropDownList ID="ddpM_ProdMoudle_Name" runat="server" /></td><td>保养人员：</td><td><asp:DropDownList ID="ddpM_ProdMoudle_Name0" runat="server" /></td></tr>
    <tr><td>上次保养：</td><td><asp:TextBox ID="txtDate" runat="server" /></td><td>下次保养：</td><td><asp:TextBox ID="txtDate0" runat="server" /></td></tr>
    <tr><td><asp:Button ID="Button3" runat="server" Text="开始" /></td><td><asp:TextBox ID="txtDate1" runat="server" /></td>
        <td><asp:Button ID="Button4" runat="server" Text="结束" /></td><td><asp:TextBox ID="txtDate2" runat="server" /></td></tr>
    <tr><td>备注：</td><td colspan="3"><asp:TextBox ID="txtDate3" runat="server" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
<asp:Button ID="btnquitdata" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
