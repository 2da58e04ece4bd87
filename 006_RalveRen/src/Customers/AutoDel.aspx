<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="AutoDel.aspx.cs" Inherits="RalveRen.Customers.AutoDel" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Delete Customers</asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:Label ID="lblMessage" runat="server" Visible="false" /><br />
    First Name <asp:RadioButtonList ID="optFirst" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Selected="True">starts with</asp:ListItem><asp:ListItem>ends with</asp:ListItem><asp:ListItem>contains</asp:ListItem>
    </asp:RadioButtonList>
    <asp:TextBox ID="txtFirstName" runat="server" /><br />
    Last Name <asp:RadioButtonList ID="optLast" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Selected="True">starts with</asp:ListItem><asp:ListItem>ends with</asp:ListItem><asp:ListItem>contains</asp:ListItem>
    </asp:RadioButtonList>
    <asp:TextBox ID="txtLastName" runat="server" /><br />
    <asp:Button ID="btnSubmit" runat="server" Text="Delete" OnClick="btnSubmit_Click" />
</asp:Content>
