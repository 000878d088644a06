<%@ Page Language="C#" AutoEventWireup="true" Inherits="MMS.Default" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>MMS 模具管理系统</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lbl_Welcome" runat="server" />
    <asp:LinkButton ID="Lnk_Btn_Manage" runat="server" Text="管理" />
    <asp:LinkButton ID="Lnk_Btn_Help" runat="server" Text="帮助" OnClick="Lnk_Btn_Help_Click" />
    <asp:LinkButton ID="Lnk_Btn_Logout" runat="server" Text="注销" OnClick="Lnk_Btn_Logout_Click" />
    <table style="width:100%"><tr>
        <td style="width:220px;vertical-align:top"><div id="accordion1" runat="server"></div></td>
        <td><iframe name="main" style="width:100%;height:800px;border:0"></iframe></td>
    </tr></table>
</form>
<script>
    // A menu item carries its page in its url attribute; clicking it opens the page beside the menu.
    document.getElementById('accordion1').onclick = function (e) {
        var url = e.target.parentNode.getAttribute('url');
        if (url) window.open(url, 'main');
    };
</script>
</body>
</html>
