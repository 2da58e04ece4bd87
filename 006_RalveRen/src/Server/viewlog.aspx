<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="viewlog.aspx.cs" Inherits="RalveRen.Server.ViewLog" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Server Log</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    Last <asp:TextBox ID="txtNumRows" runat="server" Text="100" /> rows
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtNumRows" ErrorMessage="Number of rows is required." />
    <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtNumRows" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Number of rows must be a number." />
    <asp:Button ID="butRefresh" runat="server" Text="Refresh" OnClick="butRefresh_Click" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT TOP (@NumRows) * FROM ErrorLog ORDER BY ID DESC">
        <SelectParameters><asp:ControlParameter Name="NumRows" ControlID="txtNumRows" PropertyName="Text" Type="Int32" /></SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
