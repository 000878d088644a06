<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.MoldInfoList" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<%@ Register TagPrefix="uc" TagName="GridPagingControl" Src="~/UserControl/GridPagingControl.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具基本资料维护</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="ToolkitScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
    <asp:Label ID="lblProduct" runat="server" Text="机种：" />
    <asp:DropDownList ID="ddlProduct" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlProduct_SelectedIndexChanged" />
    <asp:Label ID="lblMold" runat="server" Text="模别：" />
    <asp:DropDownList ID="ddlMold" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlMold_SelectedIndexChanged" />
    <asp:Label ID="lblFanNo" runat="server" Text="类别：" />
    <asp:DropDownList ID="ddlFanNo" runat="server" />
    <asp:Label ID="lblStatus" runat="server" Text="状态：" />
    <asp:DropDownList ID="ddlStatus" runat="server" />
    <asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" OnClick="btnQuery_Click" />
</ContentTemplate></asp:UpdatePanel>
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
    <uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
    <asp:GridView ID="gvMoldList" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSorting="gvData_Sorting"
        OnRowCreated="gvData_RowCreated" OnRowDataBound="gvData_RowDataBound">
        <Columns>
            <asp:TemplateField>
                <HeaderTemplate><asp:CheckBox ID="ckAllCheck" runat="server" AutoPostBack="true" OnCheckedChanged="chkAll_CheckedChanged" /></HeaderTemplate>
                <ItemTemplate><asp:CheckBox ID="ckSelect" runat="server" /></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField>
                <ItemTemplate><asp:Button ID="btnModify" runat="server" Text="编辑" CommandArgument='<%# Eval("MoldCode") %>'
                    OnClientClick='<%# "window.open(\"SingleMoldInfo.aspx?Mno=" + Eval("MoldCode") + "\");return false;" %>' /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="MoldCode" HeaderText="模具编号" SortExpression="MoldCode" />
            <asp:BoundField DataField="ModelNo" HeaderText="机种" SortExpression="ModelNo" />
            <asp:BoundField DataField="MoldVer" HeaderText="模别" SortExpression="MoldVer" />
            <asp:BoundField DataField="MoldCategory" HeaderText="类别" SortExpression="MoldCategory" />
            <asp:BoundField DataField="ProductName" HeaderText="产品名称" />
            <asp:BoundField DataField="MoldCavs" HeaderText="穴数" />
            <asp:TemplateField HeaderText="状态" SortExpression="StatusCode">
                <ItemTemplate><%# getMoldStatus(Convert.ToString(Eval("StatusCode"))) %></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="Opening" HeaderText="启用" />
            <asp:BoundField DataField="Comment" HeaderText="备注" />
            <asp:BoundField DataField="ModifyDate" HeaderText="修改日期" SortExpression="ModifyDate" />
        </Columns>
    </asp:GridView>
    <uc:GridPagingControl ID="ucPaging" runat="server" OnonDataTableMovePaged="UpdatePanel1_AJAXRefresh" />
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
