<%@ Page AutoEventWireup="false" ContentType="text/html; charset=utf-8" CodeBehind="FrmCopyData.aspx.vb" Inherits="UI.SelteZa.Web.FrmCopyData" %>
<%@ Register Assembly="WebStandIns" Namespace="ComponentArt.Web.UI" TagPrefix="ca" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>彙整資料</title></head>
<body>
<form id="form1" runat="server">
<table>
  <tr><td>年度</td><td><asp:Label ID="lbAcmYear" runat="server" /></td></tr>
  <tr><td>報表</td><td><asp:DropDownList ID="DDLRptName" runat="server">
    <asp:ListItem Value="Report06.xls">報表6 委託辦理計畫(事項)經費明細表</asp:ListItem>
    <asp:ListItem Value="Report07.xls">報表7 補助經費明細表</asp:ListItem></asp:DropDownList></td></tr>
</table>
<ca:Calendar ID="UCBDate" runat="server" /><ca:Calendar ID="UCEDate" runat="server" />
<asp:Button ID="BtnPrint" runat="server" Text="彙整" />
<asp:DataGrid ID="DataGrid1" runat="server" /><asp:DataGrid ID="DataGrid2" runat="server" />
</form>
</body>
</html>
