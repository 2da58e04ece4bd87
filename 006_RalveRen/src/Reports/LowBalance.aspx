<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="LowBalance.aspx.cs" Inherits="RalveRen.Reports.LowBalance" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Low Balance</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    Balance below <asp:TextBox ID="txtBalance" runat="server" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtBalance" ErrorMessage="Balance is required." />
    <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtBalance" Operator="DataTypeCheck" Type="Currency" ErrorMessage="Balance must be an amount." />
    <asp:Button ID="butSubmit" runat="server" Text="Run" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, FName, LName, Balance, EndDate FROM Customers WHERE CompanyID = @CompanyID AND Balance < @Balance AND EndDate > @CurrentDate AND Disable = 0 AND Deleted = 0 ORDER BY Balance">
        <SelectParameters>
            <asp:ControlParameter Name="Balance" ControlID="txtBalance" PropertyName="Text" Type="Decimal" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
