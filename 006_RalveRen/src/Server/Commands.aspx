<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="Commands.aspx.cs" Inherits="RalveRen.Server.Commands" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Server Commands</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:Panel ID="pnlDefault" runat="server" DefaultButton="butChangeServer">
        Server: <asp:TextBox ID="txtServerName" runat="server" Text="." />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtServerName" ErrorMessage="Server name is required." />
        <asp:Button ID="butChangeServer" runat="server" Text="Change Server" OnClick="butChangeServer_Click" />
    </asp:Panel>
    Status: <asp:Label ID="lblStatus" runat="server" />
    <asp:Button ID="butRefresh" runat="server" Text="Refresh" OnClick="butRefresh_Click" CausesValidation="false" />
    <asp:Button ID="butStart" runat="server" Text="Start" OnClick="butStart_Click" CausesValidation="false" />
    <asp:Button ID="butStop" runat="server" Text="Stop" OnClick="butStop_Click" CausesValidation="false" /><br />
    <asp:Button ID="ButReloadConfig" runat="server" Text="Reload Configuration" OnClick="ButReloadConfig_Click" CausesValidation="false" />
    <asp:Button ID="butReloadClients" runat="server" Text="Reload Clients" OnClick="butReloadClients_Click" CausesValidation="false" />
    <asp:Button ID="butReloadDictionary" runat="server" Text="Reload Dictionary" OnClick="butReloadDictionary_Click" CausesValidation="false" />
    <asp:Button ID="butReloadProxy" runat="server" Text="Reload Proxy" OnClick="butReloadProxy_Click" CausesValidation="false" />
    <asp:Button ID="butClearLog" runat="server" Text="Clear Log" OnClick="butClearLog_Click" CausesValidation="false" />
    <asp:Button ID="butViewLog" runat="server" Text="View Log" OnClick="butViewLog_Click" CausesValidation="false" />
    <asp:Button ID="butNotifications" runat="server" Text="Send Notifications" OnClick="butNotifications_Click" CausesValidation="false" /><br />
    <asp:Label ID="lblError" runat="server" Visible="false" />
</asp:Content>
