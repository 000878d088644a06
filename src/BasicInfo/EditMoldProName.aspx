<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.EditMoldProName" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>产品名称</title></head>
<body>
<form id="form1" runat="server">
<%-- Mono renders ScriptManager.RegisterStartupScript (the closing scripts) only on a page that has one. --%>
<asp:ScriptManager runat="server" />
<asp:HiddenField ID="hid1" runat="server" />
<asp:Label ID="lbl_ProNumHeader" runat="server" Text="P数" />
<asp:Label ID="Label1" runat="server" Text="产品名称" />
<table>
    <tr><td><asp:Label ID="lbl_len1" runat="server" Visible="false" /></td><td><asp:TextBox ID="txt_Lens1" runat="server" Visible="false" /></td></tr>
    <tr><td><asp:Label ID="lbl_len2" runat="server" Visible="false" /></td><td><asp:TextBox ID="txt_Lens2" runat="server" Visible="false" /></td></tr>
    <tr><td><asp:Label ID="lbl_len3" runat="server" Visible="false" /></td><td><asp:TextBox ID="txt_Lens3" runat="server" Visible="false" /></td></tr>
    <tr><td><asp:Label ID="lbl_len4" runat="server" Visible="false" /></td><td><asp:TextBox ID="txt_Lens4" runat="server" Visible="false" /></td></tr>
    <tr><td><asp:Label ID="lbl_len5" runat="server" Visible="false" /></td><td><asp:TextBox ID="txt_Lens5" runat="server" Visible="false" /></td></tr>
</table>
<asp:ImageButton ID="ImgBtnOK" runat="server" AlternateText="确定" OnClick="btnSave_Click" />
<asp:ImageButton ID="ImgBtnCancel" runat="server" AlternateText="取消" OnClick="btnCancel_Click" />
</form>
</body>
</html>
