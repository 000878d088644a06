<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.CoreKniftMT" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>模仁刀具维护</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="ToolkitScriptManager1" runat="server" />
<asp:Label ID="Label11" runat="server" Text="刀号：" /><asp:TextBox ID="TextBox3" runat="server" />
<asp:Label ID="Label12" runat="server" Text="规格：" /><asp:TextBox ID="TextBox2" runat="server" /><asp:TextBox ID="TextBox1" runat="server" />
<asp:Label ID="lblMaintainUser" runat="server" Text="设备：" /><asp:DropDownList ID="DropDownList2" runat="server" />
<asp:Label ID="lblDateStart" runat="server" Text="日期：" /><asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblDateEnd" runat="server" Text="至" /><asp:TextBox ID="txtDateEnd" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
    <uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
    <asp:GridView ID="GridView1" runat="server" />
    <asp:LinqDataSource ID="LinqDataSource1" runat="server" />
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
