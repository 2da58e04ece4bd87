<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="CustomerUsage.aspx.cs" Inherits="RalveRen.Customers.CustomerUsage" %>
<html>
<head runat="server"><title>Customer Usage</title></head>
<body>
    <form id="aspnetForm" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /><br />
        From <asp:TextBox ID="txtStartDate" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtStartDate" ErrorMessage="Start date is required." />
        <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtStartDate" Type="Date" MinimumValue="01/01/2000" MaximumValue="12/31/2099" CultureInvariantValues="true" ErrorMessage="Start date must be a date." />
        To <asp:TextBox ID="txtEndDate" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtEndDate" ErrorMessage="End date is required." />
        <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtEndDate" Type="Date" MinimumValue="01/01/2000" MaximumValue="12/31/2099" CultureInvariantValues="true" ErrorMessage="End date must be a date." />
        <asp:Button ID="butRun" runat="server" Text="Run" />
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT LoginID, StartTime, StopTime, Seconds, Download, Upload, DialedNumber FROM Usage WHERE CustomerID = @CustomerID AND StopTime >= @StartDate AND StopTime < DATEADD(d, 1, @EndDate) ORDER BY StopTime">
            <SelectParameters>
            <asp:QueryStringParameter Name="CustomerID" QueryStringField="ID" Type="Int32" />
            <asp:ControlParameter Name="StartDate" ControlID="txtStartDate" PropertyName="Text" Type="DateTime" />
            <asp:ControlParameter Name="EndDate" ControlID="txtEndDate" PropertyName="Text" Type="DateTime" />
            </SelectParameters>
        </asp:SqlDataSource>
    </form>
</body>
</html>
