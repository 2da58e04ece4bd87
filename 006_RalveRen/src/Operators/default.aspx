<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="default.aspx.cs" Inherits="RalveRen.Operators._default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Operators</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="edit.aspx" Text="Add Operator" />
    <asp:DataList ID="dlstCompanies" runat="server" DataSourceID="SqlDataSource1">
        <ItemTemplate><a href="edit.aspx?ID=<%# Eval("ID") %>"><%# Eval("UserID") %></a> <%# Eval("Name") %></ItemTemplate>
    </asp:DataList>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>" SelectCommand="SELECT ID, UserID, Name FROM Operators ORDER BY UserID" />
</asp:Content>
