<%@ Page AutoEventWireup="false" ContentType="text/html; charset=utf-8" CodeBehind="FrmSearch.aspx.vb" Inherits="UI.SelteZa.Web.FrmSearch" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>業務單位作業區</title></head>
<body>
<form id="form1" runat="server">
<table>
  <tr><td>報表</td><td><asp:DropDownList ID="DDLRptName" runat="server">
    <asp:ListItem Value="6">委託</asp:ListItem><asp:ListItem Value="7">補助</asp:ListItem></asp:DropDownList></td></tr>
  <tr><td>日期</td><td><asp:TextBox ID="TBBDate" runat="server" /> ~ <asp:TextBox ID="TBEDate" runat="server" /><asp:Label ID="Label2" runat="server" /></td></tr>
  <tr><td>預算單位</td><td><asp:DropDownList ID="DDLBgtDepName" runat="server" /></td></tr>
  <tr><td>單位</td><td><asp:DropDownList ID="DDLWorkDepName" runat="server" /></td></tr>
  <tr><td>承辦人</td><td><asp:TextBox ID="TBWorkUserName" runat="server" /></td></tr>
  <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlanName" runat="server" /></td></tr>
  <tr><td>科目</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
  <tr><td>金額</td><td><asp:TextBox ID="TBMoney" runat="server" /></td></tr>
  <tr><td>廠商</td><td><asp:TextBox ID="TBPayName" runat="server" /></td></tr>
  <tr><td>案號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td></tr>
  <tr><td>狀態</td><td><asp:DropDownList ID="DDLStatus" runat="server">
    <asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="1">已完成</asp:ListItem><asp:ListItem Value="0">未完成</asp:ListItem></asp:DropDownList></td></tr>
  <tr style="<%= strShowFlag1 %>"><td>審核</td><td><asp:DropDownList ID="DDLPassStatus" runat="server">
    <asp:ListItem Value="0">未通過</asp:ListItem><asp:ListItem Value="1">已通過</asp:ListItem><asp:ListItem Value="">全部</asp:ListItem></asp:DropDownList></td></tr>
  <tr><td>摘要</td><td><asp:TextBox ID="TBAcmMemo" runat="server" /></td></tr>
</table>
<asp:Button ID="BtnPrint" runat="server" Text="查詢" />
<asp:Button ID="btnPassChk" runat="server" Text="審核" />
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="10">
  <Columns>
    <asp:TemplateColumn HeaderText="通過">
      <ItemTemplate>
        <asp:CheckBox ID="CBdgPass" runat="server" Checked='<%# Convert.ToString(Eval("PassFlag")).Equals("1") %>' ToolTip='<%# Convert.ToString(Eval("PassFlag")) %>' />
        <asp:Label ID="LBdgActKeys" runat="server" Visible="false" Text='<%# Eval("actKeys") %>' />
        <asp:Label ID="LBdgPrjCaseKeys" runat="server" Visible="false" Text='<%# String.Format("{0}:{1}", Eval("prjYear"), Eval("prjCaseNo")) %>' />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="案號">
      <ItemTemplate>
        <a href='<%# GetEditUrlTxt(String.Format("prjYear={0}&prjCaseNo={1}", Eval("prjYear"), Eval("prjCaseNo"))) %>'><%# Eval("acmWordNum") %></a>
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn DataField="PayName" HeaderText="廠商" />
    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
    <asp:BoundColumn DataField="acvPlanCode" HeaderText="計畫" />
    <asp:BoundColumn DataField="acvOutlayName" HeaderText="科目" />
    <asp:BoundColumn DataField="WorkDepName" HeaderText="單位" />
    <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="承辦人" />
    <asp:BoundColumn DataField="DoneFlag" HeaderText="完成" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
