<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="RadiologyResultPrintPreview.aspx.vb" Inherits="Radiology_RadiologyResultPrintPreview" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>|| Radiology Result ||</title>
</head>
<body>
    <form id="form1" runat="server">
    <input type="button" value="Print" onclick="window.print();" />
    <asp:Repeater ID="rptReport" runat="server">
        <ItemTemplate>
            <h3>
                <%#Container.DataItem("PDC_DESC") %></h3>
            <pre style="white-space: pre-wrap;"><%#HttpUtility.HtmlEncode(Container.DataItem("REPORT")) %></pre>
        </ItemTemplate>
    </asp:Repeater>
    <div runat="server" id="divMessage" style="color: red; margin: 10px; font-weight: bold;">
    </div>
    </form>
</body>
</html>
