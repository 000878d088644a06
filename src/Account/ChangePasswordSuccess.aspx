<%@ Page Title="更改密码" Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="true" Inherits="MMS.Account.ChangePasswordSuccess" %>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server" />
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>更改密码</h2>
    <p>您的密码已成功更改。</p>
</asp:Content>
