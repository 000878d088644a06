<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MoldCoreMang.AddCoreEquipMT" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>新增模仁设备</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="Label11" runat="server" Text="新增模仁设备" Font-Bold="true" />
<table>
    <tr><td><asp:Label ID="lbEqpNo" runat="server" Text="设备编号：" /></td>
        <td><asp:DropDownList ID="ddlEqpNo" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlEqpNo_SelectedIndexChanged" /></td></tr>
    <tr><td><asp:Label ID="lbEqpName" runat="server" Text="设备名称：" /></td><td><asp:TextBox ID="txtEqpName" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lblEqpType" runat="server" Text="设备类型：" /></td><td><asp:TextBox ID="txtEqpType" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lblEqpManufacturer" runat="server" Text="厂商：" /></td><td><asp:TextBox ID="txtEqpManufacturer" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lblEqpModel" runat="server" Text="型号：" /></td><td><asp:TextBox ID="txtEqpModel" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lblKnifeNum" runat="server" Text="刀数：" /></td>
        <td><asp:DropDownList ID="ddlKnifeNum" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlKnifeNum_SelectedIndexChanged">
            <asp:ListItem Value="1" /><asp:ListItem Value="2" /></asp:DropDownList></td></tr>
</table>
<div id="divKnifeNo1" runat="server"><asp:Label ID="lblKnifeNo1" runat="server" Text="刀号1：" /><asp:DropDownList ID="ddlKnifeNo1" runat="server" /></div>
<div id="divKnifeNo2" runat="server" visible="false"><asp:Label ID="lblKnifeNo2" runat="server" Text="刀号2：" /><asp:DropDownList ID="ddlKnifeNo2" runat="server" /></div>
<asp:Label ID="lblUserNo" runat="server" Text="人员：" /><asp:TextBox ID="txtUserNo" runat="server" />
<asp:Label ID="lblDate" runat="server" Text="日期：" /><asp:TextBox ID="txtDate" runat="server" />
<asp:Button ID="btnSave" runat="server" Text="保存" OnClick="btnSave_Click" />
<asp:Button ID="btnExit" runat="server" Text="关闭" OnClientClick="window.close();return false;" />
</form>
</body>
</html>
