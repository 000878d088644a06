<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MoldBasic" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具基本资料维护</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="ToolkitScriptManager1" runat="server" />
<asp:Label ID="lblProduct" runat="server" Text="机种：" />
<asp:DropDownList ID="ddlProduct" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlProduct_SelectedIndexChanged" />
<asp:Label ID="lblMold" runat="server" Text="模别：" />
<asp:DropDownList ID="ddlMold" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlMold_SelectedIndexChanged" />
<asp:Label ID="lblFanNo" runat="server" Text="类别：" />
<asp:DropDownList ID="ddlFanNo" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" OnClick="btnQuery_Click" />
<asp:HiddenField ID="hfMoldCode" runat="server" />
<uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
<asp:Label ID="lblMsg" runat="server" ForeColor="Red" />
<table id="tbData" runat="server">
    <tr><td>模具类型：</td><td colspan="3">
        <asp:RadioButtonList ID="rbMoldType" runat="server" RepeatDirection="Horizontal" AutoPostBack="true" OnSelectedIndexChanged="rbMoldType_OnSelectedIndexChanged">
            <asp:ListItem Text="镜片" Value="LENS" Selected="True" />
            <asp:ListItem Value="HD" />
            <asp:ListItem Value="DW" />
            <asp:ListItem Value="CA" />
        </asp:RadioButtonList></td></tr>
    <tr><td><asp:Label ID="Label1" runat="server" Text="机种：" /></td><td><asp:TextBox ID="txtProduct" runat="server" /></td>
        <td><asp:Label ID="Label6" runat="server" Text="模别：" /></td><td><asp:TextBox ID="txtMold" runat="server" />
        <ajaxToolkit:FilteredTextBoxExtender ID="txtMold_FilteredTextBoxExtender" runat="server" TargetControlID="txtMold" FilterType="Numbers, UppercaseLetters, LowercaseLetters" /></td></tr>
    <tr><td><asp:Label ID="Label8" runat="server" Text="穴数：" /></td><td><asp:TextBox ID="txtCaveNum" runat="server" />
        <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender" runat="server" TargetControlID="txtCaveNum" FilterType="Numbers" /></td>
        <td><asp:Label ID="Label3" runat="server" Text="P数：" /></td><td><asp:TextBox ID="txtPNum" runat="server" OnTextChanged="PNum_TextChanged" />
        <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" TargetControlID="txtPNum" FilterType="Numbers" />
        <asp:Button ID="BtnOpenProductName" runat="server" Text="产品名称" OnClick="BtnOpenProductName_Click" /></td></tr>
    <tr><td><asp:Label ID="Label7" runat="server" Text="状态：" /></td><td><asp:DropDownList ID="ddlStatus" runat="server" /></td>
        <td><asp:Label ID="Label4" runat="server" Text="启用：" /></td><td><asp:DropDownList ID="ddlEnabled" runat="server">
            <asp:ListItem Text="是" Value="Y" /><asp:ListItem Text="否" Value="N" /></asp:DropDownList></td></tr>
</table>
<asp:Menu ID="Menu1" runat="server" Orientation="Horizontal" OnMenuItemClick="Menu1_MenuItemClick">
    <Items><asp:MenuItem Text="模具" Value="0" Selected="true" /></Items>
</asp:Menu>
<asp:MultiView ID="MultiView1" runat="server" ActiveViewIndex="0">
    <asp:View ID="View1" runat="server" />
    <asp:View ID="View2" runat="server" />
    <asp:View ID="View3" runat="server" />
    <asp:View ID="View4" runat="server" />
    <asp:View ID="View5" runat="server" />
</asp:MultiView>
</form>
</body>
</html>
