<%@ Page AutoEventWireup="false" ContentType="text/html; charset=utf-8" CodeBehind="FrmSubsidyData.aspx.vb" Inherits="UI.SelteZa.Web.FrmSubsidyData" %>
<%@ Register Assembly="UISelteZaLibs" Namespace="Sys.FileUploadManager.ServerControl" TagPrefix="fum" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>補助事項</title></head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<input type="hidden" id="TBModFlag" runat="server" /><input type="hidden" id="TBOrderTxt" runat="server" /><input type="hidden" id="TBFindSql" runat="server" />
<table id="Table1" runat="server">
  <tr><td><asp:Button ID="BtnSave" runat="server" Text="存檔" /> <asp:Label ID="LBMsg" runat="server" /> <asp:Label ID="LBGrpSetMsg" runat="server" /></td></tr>
</table>
<table id="Table9" runat="server">
  <tr><td><asp:Label ID="Label1" runat="server" Text="動支編號" /> <asp:Label ID="LBAcmWordNum" runat="server" /></td></tr>
</table>
<table id="TabRpt7" runat="server">
  <tr><td>年度/案號</td><td><asp:TextBox ID="TBPrjYear" runat="server" ReadOnly="true" /> <asp:TextBox ID="TBPrjCaseNo" runat="server" ReadOnly="true" /></td></tr>
</table>
<table>
  <tr><td>受補助單位</td><td><asp:TextBox ID="TBOulName" runat="server" /> <asp:CheckBox ID="CBAccPass" runat="server" Text="通過檢核" /></td></tr>
  <tr><td>計畫名稱</td><td><asp:TextBox ID="TBacmMemo" runat="server" TextMode="MultiLine" /></td></tr>
  <tr><td>相關備忘錄</td><td><input type="text" id="TBMemoKeys" runat="server" /> <input type="button" id="btnOpenMemo" runat="server" value="備忘錄" /></td></tr>
  <tr><td>補助地方</td><td id="td1" runat="server"><asp:CheckBox ID="CBsubsidy_y" runat="server" Text="是" /> <asp:CheckBox ID="CBsubsidy_n" runat="server" Text="否" /></td></tr>
  <tr><td>計畫執行情形</td><td><asp:CheckBox ID="CBfinish_y" runat="server" Text="已完成" /> <asp:CheckBox ID="CBfinish_n" runat="server" Text="未完成" /></td></tr>
  <tr><td>是否納入受補助單位預算</td><td><asp:CheckBox ID="CBbgt_y" runat="server" Text="是" /> <asp:CheckBox ID="CBbgt_n" runat="server" Text="否" /> <asp:CheckBox ID="CBbgt" runat="server" Text="不適用" /></td></tr>
  <tr><td>計畫未完成原因</td><td><asp:TextBox ID="TBunfinishmemo" runat="server" TextMode="MultiLine" /></td></tr>
  <tr><td>是否派員就地抽查</td><td><asp:CheckBox ID="CBcheck_y" runat="server" Text="是" /> <asp:CheckBox ID="CBcheck_n" runat="server" Text="否" /> <asp:CheckBox ID="CBcheck" runat="server" Text="不適用" /></td></tr>
  <tr><td>備註</td><td><asp:TextBox ID="TBmemo1" runat="server" TextMode="MultiLine" /></td></tr>
  <tr><td>肇災事故補助</td><td id="td2" runat="server"><asp:CheckBox ID="CBsubsidykind" runat="server" Text="是" /></td></tr>
  <tr><td>附件</td><td><fum:FileUploadManagerX ID="FileUploadManagerX1" runat="server" /> <fum:FileUploadedList ID="FileUploadedList1" runat="server" /></td></tr>
</table>
<table id="Table2" runat="server">
  <tr><td>
    <asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundField DataField="memoKeys" HeaderText="備忘錄" />
        <asp:BoundField DataField="memoContent" HeaderText="內容" />
      </Columns>
    </asp:GridView>
  </td></tr>
</table>
</form>
</body>
</html>
