<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Surcharges.aspx.cs" Inherits="RalveRen.Services.Surcharges" %>
<html>
<head runat="server"><title>Surcharges</title></head>
<body>
    <form id="form1" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Text="Help" />
        <asp:HyperLink ID="lnkAdd" runat="server" Text="Add Surcharge" />
        <asp:LinkButton ID="lnkDeleteAll" runat="server" Text="Delete All" OnClick="lnkDeleteAll_Click" />
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="ID" AutoGenerateColumns="False" EnableViewState="false">
            <Columns>
                <asp:BoundField DataField="OrderId" HeaderText="Order" />
                <asp:HyperLinkField DataTextField="Surcharge" DataTextFormatString="{0:0.####}" HeaderText="Surcharge" DataNavigateUrlFields="ID,ServiceID" DataNavigateUrlFormatString="editSurcharge.aspx?ID={0}&amp;ServiceID={1}" />
                <asp:BoundField DataField="SurchargeType" HeaderText="Type" />
                <asp:BoundField DataField="EvaluateAttribName" HeaderText="If Attribute" />
                <asp:BoundField DataField="EvaluateType" HeaderText="Evaluate Type" />
                <asp:BoundField DataField="EvaluateValue" HeaderText="Evaluate Value" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT * FROM Surcharges WHERE ServiceID = @ServiceID ORDER BY OrderId">
            <SelectParameters><asp:QueryStringParameter Name="ServiceID" QueryStringField="ServiceID" Type="Int32" /></SelectParameters>
        </asp:SqlDataSource>
    </form>
</body>
</html>
