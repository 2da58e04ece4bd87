<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="Default.aspx.cs" Inherits="RalveRen.Services.Default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Services</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="edit.aspx" Text="Add Service" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="ID" AutoGenerateColumns="False">
        <Columns>
            <asp:HyperLinkField DataTextField="Name" DataNavigateUrlFields="ID" DataNavigateUrlFormatString="edit.aspx?ID={0}" HeaderText="Name" />
            <asp:BoundField DataField="MonthlyFee" HeaderText="Monthly Fee" DataFormatString="{0:0.####}" />
            <asp:BoundField DataField="MinuteFee" HeaderText="Minute Fee" DataFormatString="{0:0.####}" />
            <asp:CheckBoxField DataField="IsVoIP" HeaderText="VoIP" />
            <asp:CheckBoxField DataField="Disable" HeaderText="Disabled" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, Name, MonthlyFee, MinuteFee, IsVoIP, Disable FROM Services WHERE CompanyID = @CompanyID ORDER BY Name" />
</asp:Content>
