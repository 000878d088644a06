<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.ComponentsListInfo" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<%@ Register TagPrefix="uc" TagName="GridPagingControl" Src="~/UserControl/GridPagingControl.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>模具零配件资料维护</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="toolkitScriptManager1" runat="server" />
<asp:Label ID="Label4" runat="server" Text="机种：" />
<asp:DropDownList ID="ddlModelNo" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlModelNo_SelectedIndexChanged" />
<asp:Label ID="Label3" runat="server" Text="模别：" />
<asp:DropDownList ID="ddlModelVer" runat="server" OnSelectedIndexChanged="ddlModelVer_SelectedIndexChanged" />
<asp:Label ID="Label1" runat="server" Text="镭雕码：" />
<asp:TextBox ID="TextLaserCode" runat="server" />
<asp:Label ID="lblMaintainUser" runat="server" Text="零配件名称：" />
<asp:DropDownList ID="ddlCompName" runat="server" OnTextChanged="MoldTypeDDL_TextChanged" />
<asp:Label ID="Label2" runat="server" Text="状态：" />
<asp:DropDownList ID="ddlStatus" runat="server" />
<asp:ImageButton ID="btnQuery" runat="server" AlternateText="查询" OnClick="btnQuery_Click" />
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
    <uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
    <asp:Panel ID="pnlGVDate" runat="server">
        <asp:GridView ID="gvCompsList" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSorting="gvData_Sorting"
            OnRowCreated="gvData_RowCreated" OnRowDataBound="gvData_RowDataBound">
            <Columns>
                <asp:TemplateField>
                    <HeaderTemplate><asp:CheckBox ID="ckAllCheck" runat="server" AutoPostBack="true" OnCheckedChanged="chkAll_CheckedChanged" /></HeaderTemplate>
                    <ItemTemplate><asp:CheckBox ID="ckSelect" runat="server" /><asp:HiddenField ID="hfckSelect" runat="server" Value='<%# Eval("SeqCode") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate><asp:Button ID="btnModify" runat="server" Text="编辑" CommandArgument='<%# Eval("SeqCode") %>'
                        OnClientClick='<%# "window.open(\"AddCavSubComp.aspx?SysNo=" + Eval("SeqCode") + "\");return false;" %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="SeqCode" HeaderText="系统编号" SortExpression="SeqCode" />
                <asp:BoundField DataField="CompName" HeaderText="零配件名称" SortExpression="CompName" />
                <asp:BoundField DataField="ModelNo" HeaderText="机种" SortExpression="ModelNo" />
                <asp:BoundField DataField="MoldVer" HeaderText="模别" SortExpression="MoldVer" />
                <asp:BoundField DataField="MoldSide" HeaderText="可固侧" />
                <asp:BoundField DataField="CavNo" HeaderText="穴号" />
                <asp:BoundField DataField="LaserCode" HeaderText="镭雕码" SortExpression="LaserCode" />
                <asp:TemplateField HeaderText="状态" SortExpression="StatusCode">
                    <ItemTemplate><asp:Label ID="lblStatusCode" runat="server" Text='<%# Eval("StatusCode") %>' Visible="false" /><%# getCompStatus(Convert.ToString(Eval("StatusCode"))) %></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="ModifyDate" HeaderText="修改日期" SortExpression="ModifyDate" />
            </Columns>
        </asp:GridView>
        <uc:GridPagingControl ID="ucPaging" runat="server" OnonDataTableMovePaged="UpdatePanel1_AJAXRefresh" />
        <asp:HiddenField ID="hf" runat="server" />
    </asp:Panel>
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
