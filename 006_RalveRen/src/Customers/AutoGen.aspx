<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="AutoGen.aspx.cs" Inherits="RalveRen.Customers.AutoGen" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Generate Customers</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:Panel ID="pnlControls" runat="server">
        First serial number <asp:TextBox ID="txtStart" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtStart" ErrorMessage="First serial number is required." />
        <asp:CompareValidator ID="CompareValidator3" runat="server" ControlToValidate="txtStart" Operator="DataTypeCheck" Type="Integer" ErrorMessage="First serial number must be a number." /><br />
        Number of customers <asp:TextBox ID="txtCount" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtCount" ErrorMessage="Number of customers is required." />
        <asp:CompareValidator ID="CompareValidator4" runat="server" ControlToValidate="txtCount" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Number of customers must be a number." /><br />
        Serial number at the <asp:RadioButtonList ID="optSerialPos" runat="server" RepeatDirection="Horizontal">
            <asp:ListItem Value="Beginning" Selected="True">Beginning</asp:ListItem><asp:ListItem Value="End">End</asp:ListItem>
        </asp:RadioButtonList>
        of <asp:RadioButtonList ID="optSerialField" runat="server" RepeatDirection="Horizontal">
            <asp:ListItem Value="FirstName" Selected="True">First Name</asp:ListItem><asp:ListItem Value="LastName">Last Name</asp:ListItem>
        </asp:RadioButtonList>
        Login ID with <asp:RadioButtonList ID="optLoginID" runat="server" RepeatDirection="Horizontal">
            <asp:ListItem Value="SerialNumber" Selected="True">Serial Number</asp:ListItem><asp:ListItem Value="Password">Password</asp:ListItem>
        </asp:RadioButtonList>
        Password digits <asp:TextBox ID="txtPassLength" runat="server" Text="6" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="txtPassLength" ErrorMessage="Password length is required." />
        <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtPassLength" Type="Integer" MinimumValue="1" MaximumValue="20" ErrorMessage="Password length must be 1 to 20." /><br />
        First Name <asp:TextBox ID="txtFirstName" runat="server" />
        Last Name <asp:TextBox ID="txtLastName" runat="server" /><br />
        Service <asp:DropDownList ID="drpServices" runat="server" DataSourceID="SqlDataSource1" DataTextField="Name" DataValueField="ID" />
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT ID, Name FROM Services WHERE CompanyID = @CompanyID ORDER BY Name"><SelectParameters /></asp:SqlDataSource><br />
        Balance <asp:TextBox ID="txtBalance" runat="server" Text="0" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="txtBalance" ErrorMessage="Balance is required." />
        <asp:CompareValidator ID="CompareValidator5" runat="server" ControlToValidate="txtBalance" Operator="DataTypeCheck" Type="Currency" ErrorMessage="Balance must be an amount." /><br />
        Start Date <asp:TextBox ID="txtStartDate" runat="server" />
        <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtStartDate" Type="Date" MinimumValue="01/01/2000" MaximumValue="12/31/2099" CultureInvariantValues="true" ErrorMessage="Start Date must be a date." />
        End Date <asp:TextBox ID="txtEndDate" runat="server" />
        <asp:RangeValidator ID="RangeValidator3" runat="server" ControlToValidate="txtEndDate" Type="Date" MinimumValue="01/01/2000" MaximumValue="12/31/2099" CultureInvariantValues="true" ErrorMessage="End Date must be a date." /><br />
        Concurrent connections <asp:TextBox ID="txtMaxCon" runat="server" Text="1" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtMaxCon" ErrorMessage="Concurrent connections is required." />
        <asp:CompareValidator ID="CompareValidator2" runat="server" ControlToValidate="txtMaxCon" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Concurrent connections must be a number." /><br />
        First Login ID <asp:TextBox ID="txtLogin1" runat="server" />
        Second Login ID <asp:TextBox ID="txtLogin2" runat="server" />
        <asp:CompareValidator ID="CompareValidator8" runat="server" ControlToValidate="txtLogin2" ControlToCompare="txtLogin1" Operator="NotEqual" ErrorMessage="The two Login IDs must differ." /><br />
        <asp:Label ID="lblMessage" runat="server" />
        <asp:Button ID="btnSubmit" runat="server" Text="Submit" OnClick="btnSubmit_Click" />
    </asp:Panel>
    <asp:Panel ID="pnlConfirm" runat="server" Visible="false">
        <asp:Literal ID="litConfirm" runat="server" />
        <asp:Button ID="btnEdit" runat="server" Text="Edit" OnClick="btnEdit_Click" CausesValidation="false" />
        <asp:Button ID="btnContinue" runat="server" Text="Continue" OnClick="btnContinue_Click" />
    </asp:Panel>
    <asp:Panel ID="pnlResults" runat="server" Visible="false">
        <asp:Literal ID="litResults" runat="server" />
    </asp:Panel>
</asp:Content>
