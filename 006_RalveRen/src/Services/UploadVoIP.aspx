<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="UploadVoIP.aspx.cs" Inherits="RalveRen.Services.UploadVoIP" %>
<html>
<head runat="server"><title>Upload VoIP Prices</title></head>
<body>
    <form id="form1" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Text="Help" />
        <asp:Panel ID="pnlControls" runat="server">
            File (lines of CountryCode,Price): <asp:FileUpload ID="FileUpload1" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="FileUpload1" ErrorMessage="Select a file." />
            <asp:Button ID="btnUpload" runat="server" Text="Upload" OnClick="btnUpload_Click" />
        </asp:Panel>
        <asp:Label ID="lblMessage" runat="server" Visible="false" />
    </form>
</body>
</html>
