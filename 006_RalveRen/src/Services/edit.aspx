<%@ Page Language="C#" MasterPageFile="~/RalveRen.master" AutoEventWireup="true" CodeBehind="edit.aspx.cs" Inherits="RalveRen.Services.edit" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Service</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Text="Help" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:Panel ID="Panel1" runat="server" GroupingText="Service">
        Name: <asp:TextBox ID="txtName" runat="server" MaxLength="50" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" ErrorMessage="Name is required." /><br />
        <asp:CheckBox ID="chkIsVoIP" runat="server" Text="VoIP" AutoPostBack="true" /><br />
        Sign-up fee: <asp:TextBox ID="txtSignUpFee" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtSignUpFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        Monthly fee: <asp:TextBox ID="txtMonthlyFee" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator2" runat="server" ControlToValidate="txtMonthlyFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        Duration: <asp:TextBox ID="txtDuration" runat="server" Text="0" />
        <asp:DropDownList ID="drpDurationType" runat="server">
            <asp:ListItem Value="D" Text="Days" /><asp:ListItem Value="M" Text="Months" /><asp:ListItem Value="Y" Text="Years" />
        </asp:DropDownList>
        <asp:CompareValidator ID="CompareValidator5" runat="server" ControlToValidate="txtDuration" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a whole number." /><br />
        <asp:CheckBox ID="chkActivateOnFirstLogin" runat="server" Text="Activate on first login" /><br />
        Billing mode: <asp:RadioButtonList ID="radBillingMode" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal">
            <asp:ListItem Value="Credit" Selected="True" /><asp:ListItem Value="Debit" />
        </asp:RadioButtonList><br />
        Billing day: <asp:TextBox ID="txtBillingDay" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator6" runat="server" ControlToValidate="txtBillingDay" Operator="LessThanEqual" ValueToCompare="31" Type="Integer" ErrorMessage="A day of the month." /><br />
        Max. connections: <asp:TextBox ID="txtMaxConnections" runat="server" Text="1" />
        <asp:CompareValidator ID="CompareValidator12" runat="server" ControlToValidate="txtMaxConnections" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a whole number." /><br />
        Max. logins: <asp:TextBox ID="txtMaxLogin" runat="server" Text="1" />
        <asp:CompareValidator ID="CompareValidator13" runat="server" ControlToValidate="txtMaxLogin" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a whole number." /><br />
        <asp:CheckBox ID="chkDisable" runat="server" Text="Disabled" /><br />
        EAP type: <asp:DropDownList ID="drpEAPType" runat="server">
            <asp:ListItem Value="0" Text="None" /><asp:ListItem Value="4" Text="MD5-Challenge" /><asp:ListItem Value="13" Text="EAP-TLS" /><asp:ListItem Value="29" Text="MS-CHAP-V2" />
        </asp:DropDownList><br />
        <asp:Button ID="btnAttribs" runat="server" Text="Custom Attributes" CausesValidation="false" />
        <asp:CheckBox ID="chkSurcharges" runat="server" Text="Enable surcharges" />
        <asp:Button ID="btnSurcharges" runat="server" Text="Surcharges" CausesValidation="false" />
    </asp:Panel>
    <asp:Panel ID="pnlPrimary" runat="server" GroupingText="Period 1">
        From: <asp:TextBox ID="txtStartTime" runat="server" Text="00:00:00" MaxLength="8" />
        <asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="txtStartTime" ValidationExpression="\d{1,2}:\d{2}(:\d{2})?" ErrorMessage="hh:mm:ss" />
        To: <asp:TextBox ID="txtEndTime" runat="server" Text="23:59:59" MaxLength="8" />
        <asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="txtEndTime" ValidationExpression="\d{1,2}:\d{2}(:\d{2})?" ErrorMessage="hh:mm:ss" /><br />
        Minute fee (negative: not allowed): <asp:TextBox ID="txtMinuteFee" runat="server" Text="0" />
        <asp:HyperLink ID="lnkVoIPPrices" runat="server" NavigateUrl="#" Text="VoIP Prices" />
        <asp:CompareValidator ID="CompareValidator8" runat="server" ControlToValidate="txtMinuteFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        Minimum time: <asp:TextBox ID="txtMinTime" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator7" runat="server" ControlToValidate="txtMinTime" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a whole number." /><br />
        KByte fee: <asp:TextBox ID="txtKByteFee" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator9" runat="server" ControlToValidate="txtKByteFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        <asp:Button ID="btnPeriod1Attribs" runat="server" Text="Period 1 Attributes" CausesValidation="false" />
    </asp:Panel>
    <asp:Panel ID="pnlSecondary" runat="server" GroupingText="Period 2">
        Minute fee (negative: not allowed): <asp:TextBox ID="txtMinuteFee2" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator10" runat="server" ControlToValidate="txtMinuteFee2" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        Minimum time: <asp:TextBox ID="txtMinTime2" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator11" runat="server" ControlToValidate="txtMinTime2" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a whole number." /><br />
        <asp:Button ID="btnPeriod2Attribs" runat="server" Text="Period 2 Attributes" CausesValidation="false" />
    </asp:Panel>
    <asp:Panel ID="pnlDeductions" runat="server" GroupingText="Deductions">
        First call fee: <asp:TextBox ID="txtFirstCallFee" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator4" runat="server" ControlToValidate="txtFirstCallFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        Connection fee: <asp:TextBox ID="txtConnectionFee" runat="server" Text="0" />
        <asp:CompareValidator ID="Comparevalidator14" runat="server" ControlToValidate="txtConnectionFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." /><br />
        Maintenance fee: <asp:TextBox ID="txtMaintenanceFee" runat="server" Text="0" />
        <asp:CompareValidator ID="CompareValidator3" runat="server" ControlToValidate="txtMaintenanceFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Not a number." />
        every <asp:TextBox ID="txtMaintenanceDays" runat="server" Text="0" /> days
        <asp:CompareValidator ID="CompareValidator15" runat="server" ControlToValidate="txtMaintenanceDays" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a whole number." />
    </asp:Panel>
    <asp:Button ID="btnSave" runat="server" Text="Save" OnClick="btnSave_Click" />
    <asp:Button ID="btnDelete" runat="server" Text="Delete" OnClick="btnDelete_Click" CausesValidation="false" />
    <asp:Literal ID="litMessage" runat="server" />
</asp:Content>
