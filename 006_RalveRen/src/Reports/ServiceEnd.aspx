<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="ServiceEnd.aspx.cs" Inherits="RalveRen.Reports.ServiceEnd" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Service End</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    Service ends within <asp:TextBox ID="txtDays" runat="server" /> days
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtDays" ErrorMessage="Days are required." />
    <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtDays" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Days must be a number." />
    <asp:Button ID="butSubmit" runat="server" Text="Run" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, FName, LName, Balance, EndDate FROM Customers WHERE CompanyID = @CompanyID AND EndDate > @CurrentDate AND EndDate < DATEADD(d, @Days, @CurrentDate) ORDER BY EndDate">
        <SelectParameters>
            <asp:ControlParameter Name="Days" ControlID="txtDays" PropertyName="Text" Type="Int32" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
