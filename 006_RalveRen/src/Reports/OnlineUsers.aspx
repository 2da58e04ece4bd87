<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="OnlineUsers.aspx.cs" Inherits="RalveRen.Reports.OnlineUsers" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Online Users</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" CausesValidation="false" />
    <asp:CheckBox ID="chkAutorefresh" runat="server" Text="Refresh every" />
    <asp:TextBox ID="txtSeconds" runat="server" Text="30" /> <asp:Label ID="Label1" runat="server" Text="seconds" />
    <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtSeconds" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Seconds must be a number." /><br />
    <asp:Label ID="Label2" runat="server" Text="Remove stale login" />
    <asp:TextBox ID="txtLoginID" runat="server" />
    <asp:Button ID="btnRemove" runat="server" Text="Remove" OnClick="btnRemove_Click" /><br />
    Online: <asp:Label ID="lblNumLogins" runat="server" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT LoginID, NasIP, NasPort, IP, AcctSessionID, CalledStationID, StartTime, LastUpdated, Minutes, Upload, Download FROM Connected ORDER BY StartTime" />
</asp:Content>
