<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.CoreEquipMT" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<%@ Register TagPrefix="uc" TagName="GridPagingControl" Src="~/UserControl/GridPagingControl.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>模仁设备维护</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="ToolkitScriptManager1" runat="server" />
<asp:Label ID="Label11" runat="server" Text="设备：" /><asp:DropDownList ID="DropDownList2" runat="server" />
<asp:Label ID="Label12" runat="server" Text="刀号：" /><asp:DropDownList ID="DropDownList1" runat="server" /><asp:DropDownList ID="DropDownList3" runat="server" />
<asp:Label ID="Label14" runat="server" Text="人员：" /><asp:TextBox ID="TextBox4" runat="server" />
<asp:Label ID="lblDateStart" runat="server" Text="日期：" /><asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblDateEnd" runat="server" Text="至" /><asp:TextBox ID="txtDateEnd" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
    <uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
    <asp:GridView ID="gvData" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSorting="gvData_Sorting"
        OnRowCreated="gvData_RowCreated" OnRowDataBound="gvData_RowDataBound">
        <Columns>
            <asp:TemplateField><ItemTemplate><asp:CheckBox ID="ckSelect" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="PropertyID" HeaderText="设备编号" SortExpression="PropertyID" />
            <asp:BoundField DataField="EqpName" HeaderText="设备名称" SortExpression="EqpName" />
            <asp:BoundField DataField="Manufacturer" HeaderText="厂商" />
            <asp:BoundField DataField="Model" HeaderText="型号" />
        </Columns>
    </asp:GridView>
    <uc:GridPagingControl ID="ucPaging" runat="server" OnonDataTableMovePaged="UpdatePanel1_AJAXRefresh" />
</ContentTemplate></asp:UpdatePanel>
<table>
    <tr><td><asp:Label ID="Label5" runat="server" Text="设备编号" /></td><td><asp:Label ID="Label1" runat="server" /></td>
        <td><asp:Label ID="Label2" runat="server" Text="设备名称" /></td><td><asp:Label ID="Label3" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label4" runat="server" Text="刀号" /></td><td><asp:Label ID="Label9" runat="server" /></td>
        <td><asp:Label ID="Label8" runat="server" Text="日期" /></td><td><asp:Label ID="Label10" runat="server" /></td></tr>
    <tr><td><asp:CheckBox ID="C2" runat="server" Text="刀1" /></td><td><asp:Button ID="Button5" runat="server" Text="更换" /></td>
        <td><asp:CheckBox ID="C3" runat="server" Text="刀2" /></td><td><asp:Button ID="Button6" runat="server" Text="更换" /></td></tr>
</table>
<asp:Button ID="Button4" runat="server" Text="新增" />
<asp:Button ID="Button3" runat="server" Text="保存" />
<asp:Button ID="Button2" runat="server" Text="关闭" />
</form>
</body>
</html>
