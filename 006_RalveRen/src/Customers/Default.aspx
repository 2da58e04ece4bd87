<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="Default.aspx.cs" Inherits="RalveRen.Customers.Default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Customers</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="AutoGen.aspx" Text="Generate Customers" /><br />
    First Name <asp:TextBox ID="txtFirstName" runat="server" />
    Last Name <asp:TextBox ID="txtLastName" runat="server" />
    Login <asp:TextBox ID="txtLogin" runat="server" />
    <asp:Button ID="btnSearch" runat="server" Text="Search" />
    <asp:Button ID="btnClearFilters" runat="server" Text="Clear Filters" OnClick="btnClearFilters_Click" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="ID">
        <Columns>
            <asp:HyperLinkField Text="Usage" DataNavigateUrlFields="ID" DataNavigateUrlFormatString="CustomerUsage.aspx?ID={0}" Target="_blank" />
            <asp:HyperLinkField Text="Attributes" DataNavigateUrlFields="ID" DataNavigateUrlFormatString="../Services/Attribs.aspx?CustomerID={0}" Target="_blank" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, FName, LName, Balance, EndDate FROM Customers WHERE CompanyID = @CompanyID AND ISNULL(FName, '') LIKE @FirstName + '%' AND ISNULL(LName, '') LIKE @LastName + '%' AND (@Login = '' OR ID IN (SELECT CustomerID FROM Logins WHERE LoginID LIKE @Login + '%')) ORDER BY ID">
        <SelectParameters>
            <asp:ControlParameter Name="FirstName" ControlID="txtFirstName" PropertyName="Text" ConvertEmptyStringToNull="false" />
            <asp:ControlParameter Name="LastName" ControlID="txtLastName" PropertyName="Text" ConvertEmptyStringToNull="false" />
            <asp:ControlParameter Name="Login" ControlID="txtLogin" PropertyName="Text" ConvertEmptyStringToNull="false" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
