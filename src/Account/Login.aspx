<%@ Page Title="登录" Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="true" Inherits="MMS.Account.Login" %>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server" />
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>登录</h2>
    <p>请输入用户名和密码。没有帐户请先 <asp:HyperLink ID="RegisterHyperLink" runat="server" EnableViewState="false">注册</asp:HyperLink>。</p>
    <asp:Login ID="LoginUser" runat="server" EnableViewState="false" />
</asp:Content>
