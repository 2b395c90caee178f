<%@ Page Language="VB" AutoEventWireup="false" Inherits="Inventory_Report_CRPrintBarcode" %>
<%@ Register Assembly="CrystalDecisions" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head><title>Print Barcode</title></head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrReport" runat="server" />
        <div id="resultText" runat="server"></div>
        <asp:Label ID="resultHTML" runat="server"></asp:Label>
    </form>
</body>
</html>
