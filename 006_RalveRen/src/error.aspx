<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="error.aspx.cs" Inherits="RalveRen.error" ValidateRequest="false" %>
<html>
<head runat="server"><title>Error</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="An error occurred on the page" />
        <asp:HyperLink ID="lnkSource" runat="server" />:
        <asp:Label ID="lblMessage" runat="server" />
    </form>
</body>
</html>
