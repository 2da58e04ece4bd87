<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="VoIPPrices.aspx.cs" Inherits="RalveRen.Services.VoIPPrices" %>
<html>
<head runat="server"><title>VoIP Prices</title></head>
<body>
    <form id="form1" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Text="Help" />
        <asp:HyperLink ID="lnkAdd" runat="server" Text="Add Price" />
        <asp:LinkButton ID="lnkDeleteAll" runat="server" Text="Delete All" OnClick="lnkDeleteAll_Click" />
        <asp:HyperLink ID="lnkUpload" runat="server" Text="Upload" />
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="ID" AutoGenerateColumns="False" EnableViewState="false">
            <Columns>
                <asp:HyperLinkField DataTextField="CountryCode" HeaderText="Country Code" DataNavigateUrlFields="ID,ServiceID" DataNavigateUrlFormatString="editVoIP.aspx?ID={0}&amp;ServiceID={1}" />
                <asp:BoundField DataField="Price" HeaderText="Price" DataFormatString="{0:0.####}" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT ID, ServiceID, CountryCode, Price FROM VoIPPrices WHERE ServiceID = @ServiceID ORDER BY CountryCode">
            <SelectParameters><asp:QueryStringParameter Name="ServiceID" QueryStringField="ServiceID" Type="Int32" /></SelectParameters>
        </asp:SqlDataSource>
    </form>
</body>
</html>
