<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="login.aspx.cs" Inherits="RalveRen.login" %>
<html>
<head runat="server"><title>Login</title></head>
<body>
    <form id="form1" runat="server">
        User ID: <asp:TextBox ID="txtUserID" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtUserID" ErrorMessage="User ID is required." /><br />
        Password: <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtPassword" ErrorMessage="Password is required." /><br />
        <asp:CheckBox ID="chkRemember" runat="server" Text="Remember me" /><br />
        <asp:Button ID="butLogin" runat="server" Text="Login" OnClick="butLogin_Click" />
        <asp:Label ID="lblMessage" runat="server" />
    </form>
</body>
</html>
