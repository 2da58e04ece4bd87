<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="packetlog.aspx.cs" Inherits="RalveRen.Reports.packetlog" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Packet Log</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
        From <asp:TextBox ID="txtStartDate" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtStartDate" ErrorMessage="Start date is required." />
        <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtStartDate" Type="Date" MinimumValue="01/01/2000" MaximumValue="12/31/2099" CultureInvariantValues="true" ErrorMessage="Start date must be a date." />
        To <asp:TextBox ID="txtEndDate" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtEndDate" ErrorMessage="End date is required." />
        <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtEndDate" Type="Date" MinimumValue="01/01/2000" MaximumValue="12/31/2099" CultureInvariantValues="true" ErrorMessage="End date must be a date." />
        <asp:Button ID="butRun" runat="server" Text="Run" />
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT * FROM PacketLog WHERE [Date] >= @StartDate AND [Date] < DATEADD(d, 1, @EndDate) AND [User-Name] IN (SELECT L.LoginID FROM Logins L JOIN Customers C ON C.ID = L.CustomerID WHERE C.CompanyID = @CompanyID) ORDER BY [Date]">
        <SelectParameters>
            <asp:ControlParameter Name="StartDate" ControlID="txtStartDate" PropertyName="Text" Type="DateTime" />
            <asp:ControlParameter Name="EndDate" ControlID="txtEndDate" PropertyName="Text" Type="DateTime" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
