<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.AddCavSubComp" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>零配件资料</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="toolkitScriptManager1" runat="server" />
<asp:HiddenField ID="hfSeqCode" runat="server" />
<uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
<asp:Label ID="lblMsg" runat="server" ForeColor="Red" />
<table>
    <tr><td><asp:Label ID="Lbl_CompName" runat="server" Text="零配件名称：" /></td>
        <td><asp:DropDownList ID="ddlCompName" runat="server" AutoPostBack="true" OnSelectedIndexChanged="CompName_SelectedIndexChanged" /></td>
        <td><asp:Label ID="Lbl_MoldSide" runat="server" Text="可固侧：" /></td>
        <td><asp:DropDownList ID="ddlMoldSide" runat="server">
            <asp:ListItem Text="" Value="" /><asp:ListItem Text="可侧" Value="C" /><asp:ListItem Text="固侧" Value="F" /></asp:DropDownList></td></tr>
    <tr><td><asp:Label ID="Label6" runat="server" Text="镭雕码：" /></td><td><asp:TextBox ID="TxtLaserCode" runat="server" /></td>
        <td><asp:Label ID="Lbl_DrawVer" runat="server" Text="图面版本：" /></td><td><asp:TextBox ID="TxtDrawVer" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Lbl_ModelNo" runat="server" Text="机种：" /></td>
        <td><asp:DropDownList ID="ddlModelNo" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlModelNo_SelectedIndexChanged" /></td>
        <td><asp:Label ID="Lbl_ModelVer" runat="server" Text="模别：" /></td><td><asp:DropDownList ID="ddlModelVer" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Lbl_MoldCategory" runat="server" Text="类别：" /></td><td><asp:DropDownList ID="ddlMoldCategory" runat="server" /></td>
        <td><asp:Label ID="Label5" runat="server" Text="产品名称：" /></td><td><asp:DropDownList ID="ddlProductName" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label13" runat="server" Text="穴号：" /></td><td><asp:TextBox ID="TxtCavityNum" runat="server" /></td>
        <td><asp:Label ID="Label16" runat="server" Text="状态：" /></td><td><asp:DropDownList ID="ddlStatus" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label7" runat="server" Text="加工日期：" /></td><td><asp:TextBox ID="txtManuDate" runat="server" /></td>
        <td><asp:Label ID="Label14" runat="server" Text="加工人员：" /></td><td><asp:TextBox ID="TxtWorker" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label15" runat="server" Text="加工机台：" /></td><td><asp:TextBox ID="txtManuEquip" runat="server" /></td>
        <td>备注：</td><td><asp:TextBox ID="txt_Comment" runat="server" TextMode="MultiLine" /></td></tr>
</table>
</form>
</body>
</html>
