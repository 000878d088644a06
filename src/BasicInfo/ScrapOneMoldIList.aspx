<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.ScrapOneMoldIList" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具结构失效清单</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="toolkitScriptManager1" runat="server" />
机种：<asp:DropDownList ID="ddlStationName0" runat="server" />
模别：<asp:DropDownList ID="DropDownList1" runat="server" />
类别：<asp:DropDownList ID="DropDownList2" runat="server" />
状态：<asp:DropDownList ID="DropDownList3" runat="server" />
<asp:Label ID="lblDateStart" runat="server" Text="日期：" /><asp:TextBox ID="txtDate" runat="server" />
<asp:Label ID="lblDateEnd" runat="server" Text="至" /><asp:TextBox ID="txtDateEnd" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" />
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
    <uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
    <asp:Panel ID="pnlGVDate" runat="server">
        <asp:GridView ID="gvDisMoldList" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSorting="gvData_Sorting" OnRowCreated="gvData_RowCreated">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="ckSelect" runat="server" Checked='<%# Convert.ToString(Eval("Checked")) == "True" %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="MoldCode" HeaderText="模具编号" SortExpression="MoldCode" />
                <asp:BoundField DataField="ModelNo" HeaderText="机种" SortExpression="ModelNo" />
                <asp:BoundField DataField="MoldVer" HeaderText="模别" SortExpression="MoldVer" />
                <asp:BoundField DataField="MoldCategory" HeaderText="类别" />
                <asp:BoundField DataField="MoldCavs" HeaderText="穴数" />
                <asp:BoundField DataField="StatusCode" HeaderText="状态" />
                <asp:BoundField DataField="ModifyDate" HeaderText="修改日期" SortExpression="ModifyDate" />
            </Columns>
        </asp:GridView>
    </asp:Panel>
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
