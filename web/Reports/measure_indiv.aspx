<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="measure_indiv.aspx.vb" Inherits="Reports_measure_indiv" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title>Measure Status</title>
</head>
<body>
    <form id="form1" runat="server">
    <div>
        <h3><asp:Label ID="SessionTitle" runat="server" /></h3>
        <h2><asp:Label ID="ReportTitle" runat="server" /></h2>
        <asp:ImageButton ID="pdfLink" runat="server" ImageUrl="~/images/pdf.gif" AlternateText="PDF" ToolTip="The measure as PDF" />
        <asp:ImageButton ID="htmlLink" runat="server" ImageUrl="~/images/html.gif" AlternateText="HTML" ToolTip="The measure as HTML" />
        <asp:Button ID="ButtonClose" runat="server" Text="Close" />
        <asp:Button ID="ButtonTestimony" runat="server" Text="Testimony" />
        <asp:Button ID="ButtonCommitteeReports" runat="server" Text="Committee Reports" />
    </div>
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:ObjectDataSource ID="GetBillInfo" runat="server" TypeName="Webreports" SelectMethod="GetBillInfo">
        <SelectParameters>
            <asp:QueryStringParameter Name="BillType" QueryStringField="billtype" Type="String" />
            <asp:QueryStringParameter Name="BillNumber" QueryStringField="billnumber" Type="Int32" />
        </SelectParameters>
    </asp:ObjectDataSource>
    <asp:ObjectDataSource ID="GetIntroducer" runat="server" TypeName="Webreports" SelectMethod="getIntroducer">
        <SelectParameters>
            <asp:QueryStringParameter Name="BillType" QueryStringField="billtype" Type="String" />
            <asp:QueryStringParameter Name="BillNumber" QueryStringField="billnumber" Type="Int32" />
        </SelectParameters>
    </asp:ObjectDataSource>
    <asp:ObjectDataSource ID="GetBillStatus" runat="server" TypeName="Webreports" SelectMethod="GetBillStatus">
        <SelectParameters>
            <asp:QueryStringParameter Name="BillType" QueryStringField="billtype" Type="String" />
            <asp:QueryStringParameter Name="BillNumber" QueryStringField="billnumber" Type="Int32" />
        </SelectParameters>
    </asp:ObjectDataSource>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <asp:ListView ID="ListView1" runat="server" DataSourceID="GetBillInfo">
                <LayoutTemplate>
                    <table><tr runat="server" id="itemPlaceholder" /></table>
                </LayoutTemplate>
                <ItemTemplate>
                    <tr><th>Measure Title:</th><td><%# Eval("measure_title") %></td></tr>
                    <tr><th>Report Title:</th><td><%# Eval("report_title") %></td></tr>
                    <tr><th>Description:</th><td><%# Eval("description") %></td></tr>
                    <tr><th>Current Status:</th><td><%# Eval("status_text") %></td></tr>
                </ItemTemplate>
            </asp:ListView>
            <asp:ListView ID="ListView2" runat="server" DataSourceID="GetIntroducer">
                <LayoutTemplate>
                    <table><tr runat="server" id="itemPlaceholder" /></table>
                </LayoutTemplate>
                <ItemTemplate>
                    <tr><th>Introducer(s):</th><td><%# Eval("introString") %></td></tr>
                </ItemTemplate>
            </asp:ListView>
            <asp:GridView ID="GridView1" runat="server" DataSourceID="GetBillStatus" AutoGenerateColumns="False">
                <Columns>
                    <asp:TemplateField HeaderText="Date"><ItemTemplate><%# Eval("status_date", "{0:d}") %></ItemTemplate></asp:TemplateField>
                    <asp:TemplateField HeaderText="Status Text"><ItemTemplate><%# Eval("status_text") %></ItemTemplate></asp:TemplateField>
                </Columns>
            </asp:GridView>
        </ContentTemplate>
    </asp:UpdatePanel>
    <div>
        <asp:Label ID="lblDateTime" runat="server" /><br />
        <asp:Label ID="ReportTitleFooter" runat="server" />
    </div>
    </form>
</body>
</html>
