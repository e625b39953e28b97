<%@ Page AutoEventWireup="false" ContentType="text/html; charset=utf-8" CodeBehind="FrmPrint.aspx.vb" Inherits="UI.SelteZa.Web.FrmPrint" %>
<%@ Register Assembly="WebStandIns" Namespace="ComponentArt.Web.UI" TagPrefix="ca" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>報表列印</title></head>
<body>
<form id="form1" runat="server">
<table>
  <tr><td>報表</td><td><asp:DropDownList ID="DDLRptName" runat="server">
    <asp:ListItem Value="Report06.xls">報表6 委託辦理計畫(事項)經費明細表</asp:ListItem>
    <asp:ListItem Value="Report07.xls">報表7 補助經費明細表</asp:ListItem></asp:DropDownList></td></tr>
  <tr><td>日期</td><td><asp:TextBox ID="TBBDate" runat="server" /> ~ <asp:TextBox ID="TBEDate" runat="server" /><asp:Label ID="Label2" runat="server" />
    <ca:Calendar ID="UCBDate" runat="server" /><ca:Calendar ID="UCEDate" runat="server" /></td></tr>
  <tr><td>預算單位</td><td><asp:DropDownList ID="DDLBgtDepName" runat="server" /></td></tr>
  <tr><td>單位</td><td><asp:DropDownList ID="DDLWorkDepName" runat="server" /></td></tr>
  <tr><td>承辦人</td><td><asp:TextBox ID="TBAcmWorkUserName" runat="server" /></td></tr>
  <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlanName" runat="server" /></td></tr>
  <tr><td>科目</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
  <tr><td>廠商</td><td><asp:TextBox ID="TBPayName" runat="server" /></td></tr>
  <tr><td>案號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td></tr>
  <tr><td>審核</td><td><asp:DropDownList ID="DDLPassFlag" runat="server">
    <asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="1">已通過</asp:ListItem><asp:ListItem Value="0">未通過</asp:ListItem></asp:DropDownList></td></tr>
  <tr style="<%= strShowFlag.GetValue(0) %>"><td>款項</td><td><asp:DropDownList ID="DDLMoneyKind" runat="server">
    <asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="1">已撥</asp:ListItem><asp:ListItem Value="2">保留</asp:ListItem></asp:DropDownList></td></tr>
</table>
<asp:Button ID="BtnRptCover" runat="server" Text="封面" />
<asp:Button ID="BtnPrint" runat="server" Text="列印" />
<asp:DataGrid ID="DataGrid1" runat="server" /><asp:DataGrid ID="DataGrid2" runat="server" />
</form>
</body>
</html>
