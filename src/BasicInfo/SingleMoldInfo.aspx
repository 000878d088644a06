<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.SingleMoldInfo" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<%@ Register TagPrefix="uc" TagName="MasterFunctionControlBarMMS" Src="~/UserControl/MasterFunctionControlBarMMS.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>模具资料</title></head>
<body>
<form id="form1" runat="server">
<ajaxToolkit:ToolkitScriptManager ID="ToolkitScriptManager1" runat="server" />
<asp:HiddenField ID="hfMoldCode" runat="server" />
<uc:MasterFunctionControlBarMMS ID="MasterFunctionControlBarMMS" runat="server" />
<table>
    <tr><td>模具类型：</td><td colspan="3">
        <asp:RadioButtonList ID="rbMoldType" runat="server" RepeatDirection="Horizontal" AutoPostBack="true" OnSelectedIndexChanged="rbMoldType_OnSelectedIndexChanged">
            <asp:ListItem Text="镜片" Value="LENS" Selected="True" />
            <asp:ListItem Value="HD" />
            <asp:ListItem Value="DW" />
            <asp:ListItem Value="CA" />
        </asp:RadioButtonList></td></tr>
    <tr><td><asp:Label ID="Label1" runat="server" Text="机种：" /></td><td><asp:TextBox ID="txtModelNo" runat="server" /></td>
        <td><asp:Label ID="Label6" runat="server" Text="模别：" /></td><td><asp:TextBox ID="txtMoldVer" runat="server" />
        <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender2" runat="server" TargetControlID="txtMoldVer" FilterType="Numbers, UppercaseLetters, LowercaseLetters" /></td></tr>
    <tr><td><asp:Label ID="Label3" runat="server" Text="P数：" /></td><td><asp:TextBox ID="txtPNum" runat="server" />
        <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender" runat="server" TargetControlID="txtPNum" FilterType="Numbers" /></td>
        <td><asp:Label ID="Label7" runat="server" Text="产品名称：" /></td><td><asp:TextBox ID="txtProName" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label2" runat="server" Text="穴数：" /></td><td><asp:TextBox ID="txtCaveNum" runat="server" AutoPostBack="true" OnTextChanged="CaveNumber_Textchanged" />
        <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" TargetControlID="txtCaveNum" FilterType="Numbers" /></td>
        <td><asp:Label ID="Label5" runat="server" Text="状态：" /></td><td><asp:DropDownList ID="ddlStatus" runat="server" /></td></tr>
    <tr><td><asp:Label ID="Label4" runat="server" Text="启用：" /></td><td><asp:DropDownList ID="ddlEnabled" runat="server">
            <asp:ListItem Text="是" Value="Y" /><asp:ListItem Text="否" Value="N" /></asp:DropDownList></td>
        <td>备注：</td><td><asp:TextBox ID="Txt_Comment" runat="server" TextMode="MultiLine" /></td></tr>
</table>
<asp:Menu ID="LensMenu" runat="server" Orientation="Horizontal">
    <Items><asp:MenuItem Text="模仁" Value="0" Selected="true" /></Items>
</asp:Menu>
<asp:MultiView ID="MultiView1" runat="server" ActiveViewIndex="0">
    <asp:View ID="View1" runat="server">
        <asp:GridView ID="gvCompList1" runat="server" AutoGenerateColumns="false" OnDataBound="gv_DataBound_C"
            OnRowCreated="gvData_RowCreated_C" OnRowDataBound="gvData_RowDataBound_C" OnSorting="gvData_Sorting_C">
            <Columns>
                <asp:BoundField DataField="CavNo" HeaderText="穴号" />
                <asp:TemplateField HeaderText="镭雕码"><ItemTemplate><asp:TextBox ID="txtLaserCode" runat="server" Text='<%# Eval("LaserCode") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="图面版本"><ItemTemplate><asp:TextBox ID="txtMoldDrawVer" runat="server" Text='<%# Eval("MoldDrawVer") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="状态"><ItemTemplate>
                    <asp:Label ID="lblStatusCode" runat="server" Text='<%# Eval("StatusCode") %>' Visible="false" />
                    <asp:TextBox ID="txtStatus" runat="server" Text='<%# getCompStatus(Convert.ToString(Eval("StatusCode"))) %>' ReadOnly="true" />
                    <asp:DropDownList ID="ddlStatus2" runat="server" /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:GridView ID="gvCompList2" runat="server" AutoGenerateColumns="false" OnDataBound="gv_DataBound_F"
            OnRowCreated="gvData_RowCreated_F" OnRowDataBound="gvData_RowDataBound_F" OnSorting="gvData_Sorting_F">
            <Columns>
                <asp:BoundField DataField="CavNo" HeaderText="穴号" />
                <asp:TemplateField HeaderText="镭雕码"><ItemTemplate><asp:TextBox ID="txtLaserCode" runat="server" Text='<%# Eval("LaserCode") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="图面版本"><ItemTemplate><asp:TextBox ID="txtMoldDrawVer" runat="server" Text='<%# Eval("MoldDrawVer") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="状态"><ItemTemplate>
                    <asp:Label ID="lblStatusCode" runat="server" Text='<%# Eval("StatusCode") %>' Visible="false" />
                    <asp:TextBox ID="txtStatus" runat="server" Text='<%# getCompStatus(Convert.ToString(Eval("StatusCode"))) %>' ReadOnly="true" />
                    <asp:DropDownList ID="ddlStatus2" runat="server" /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
    </asp:View>
    <asp:View ID="View2" runat="server" />
    <asp:View ID="View3" runat="server" />
</asp:MultiView>
</form>
</body>
</html>
