<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="Default.aspx.cs" Inherits="RalveRen.Default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Home</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">Welcome, <asp:LoginName ID="LoginName1" runat="server" />.</asp:Content>
