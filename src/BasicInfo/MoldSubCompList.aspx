<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MoldSubCompList" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具子件清单</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="toolkitScriptManager1" runat="server" />
机种：<asp:DropDownList ID="DropDownList2" runat="server" />
模别：<asp:DropDownList ID="DropDownList3" runat="server" />
类别：<asp:DropDownList ID="DropDownList4" runat="server" />
<asp:Label ID="lblMaintainUser" runat="server" Text="零配件名称：" /><asp:DropDownList ID="ddlStationName0" runat="server" />
状态：<asp:DropDownList ID="DropDownList1" runat="server" />
<asp:Label ID="lblDateStart" runat="server" Text="日期：" /><asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblDateEnd" runat="server" Text="至" /><asp:TextBox ID="txtDateEnd" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" />
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
    <uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
    <asp:Panel ID="pnlGVDate" runat="server">
        <asp:GridView ID="gvData" runat="server" AllowSorting="true" OnSorting="gvData_Sorting" OnRowCreated="gvData_RowCreated" OnRowDataBound="gvData_RowDataBound" />
        <asp:HiddenField ID="hf" runat="server" />
        <asp:GridView ID="GridView1" runat="server" />
    </asp:Panel>
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
