<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Attribs.aspx.cs" Inherits="RalveRen.Services.Attribs" %>
<html>
<head runat="server"><title>Custom Attributes</title></head>
<body>
    <form id="form1" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Text="Help" />
        <asp:HyperLink ID="lnkAdd" runat="server" Text="Add Attribute" />
        <asp:LinkButton ID="lnkDeleteAll" runat="server" Text="Delete All" OnClick="lnkDeleteAll_Click" />
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="ID" AutoGenerateColumns="False" EnableViewState="false">
            <Columns>
                <asp:HyperLinkField DataTextField="AttribName" HeaderText="Attribute" DataNavigateUrlFields="ID,ServiceID,PeriodID,CustomerID" DataNavigateUrlFormatString="editAttrib.aspx?ID={0}&amp;ServiceID={1}&amp;PeriodID={2}&amp;CustomerID={3}" />
                <asp:BoundField DataField="AttribValue" HeaderText="Value" />
                <asp:BoundField DataField="EvaluateAttribName" HeaderText="If Attribute" />
                <asp:BoundField DataField="EvaluateType" HeaderText="Evaluate Type" />
                <asp:BoundField DataField="EvaluateValue" HeaderText="Evaluate Value" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>" CancelSelectOnNullParameter="false"
            SelectCommand="SELECT * FROM CustomAttribs WHERE (@ServiceID IS NULL OR ServiceID = @ServiceID) AND (PeriodID = @PeriodID OR (@PeriodID IS NULL AND PeriodID IS NULL)) AND (@CustomerID IS NULL OR CustomerID = @CustomerID) ORDER BY ID">
            <SelectParameters>
                <asp:QueryStringParameter Name="ServiceID" QueryStringField="ServiceID" Type="Int32" />
                <asp:QueryStringParameter Name="PeriodID" QueryStringField="PeriodID" Type="Int32" />
                <asp:QueryStringParameter Name="CustomerID" QueryStringField="CustomerID" Type="Int32" />
            </SelectParameters>
        </asp:SqlDataSource>
    </form>
</body>
</html>
