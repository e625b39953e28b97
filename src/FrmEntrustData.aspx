<%@ Page AutoEventWireup="false" ContentType="text/html; charset=utf-8" CodeBehind="FrmEntrustData.aspx.vb" Inherits="UI.SelteZa.Web.FrmEntrustData" %>
<%@ Register Assembly="UISelteZaLibs" Namespace="Sys.FileUploadManager.ServerControl" TagPrefix="fum" %>
<%@ Register Assembly="WebStandIns" Namespace="ComponentArt.Web.UI" TagPrefix="ca" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>委託辦理事項</title></head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<table id="Table1" runat="server">
  <tr><td><asp:Button ID="BtnSave" runat="server" Text="存檔" /> <asp:Label ID="LBMsg" runat="server" /> <asp:Label ID="LBGrpSetMsg" runat="server" /></td></tr>
</table>
<asp:Label ID="Label1" runat="server" Text="動支編號" /> <asp:Label ID="LBAcmWordNum" runat="server" />
<table id="TabRpt6" runat="server">
  <tr><td>年度/案號</td><td><asp:TextBox ID="TBPrjYear" runat="server" ReadOnly="true" /> <asp:TextBox ID="TBPrjCaseNo" runat="server" ReadOnly="true" /> 計畫 <asp:TextBox ID="TBAcvPlanCode" runat="server" ReadOnly="true" /></td></tr>
</table>
<table>
  <tr><td>廠商</td><td><asp:TextBox ID="TBPayName" runat="server" /> <asp:CheckBox ID="CBAccPass" runat="server" Text="通過檢核" /></td></tr>
  <tr><td>摘要</td><td><asp:TextBox ID="TBacmMemo" runat="server" TextMode="MultiLine" /></td></tr>
  <tr><td>相關備忘錄</td><td><input type="text" id="TBMemoKeys" runat="server" /> <input type="button" id="btnOpenMemo" runat="server" value="備忘錄" /></td></tr>
  <tr><td>合約金額</td><td><asp:TextBox ID="TBV2Money" runat="server" /> <asp:CheckBox ID="CBNoV2MoneyFlag" runat="server" Text="無合約金額(註2)" /></td></tr>
  <tr><td>訂約日期</td><td><asp:TextBox ID="TBContractDate" runat="server" /> <input type="button" id="Button2" runat="server" value="..." /><ca:Calendar ID="UCContractDate" runat="server" />
    <asp:CheckBox ID="CBNoContractDateFlag" runat="server" Text="無訂約日期(註3)" /></td></tr>
  <tr><td>完成預定日期</td><td><asp:TextBox ID="TBContractBDate" runat="server" /> <input type="button" id="Button1" runat="server" value="..." /><ca:Calendar ID="UCContractBDate" runat="server" />
    <asp:CheckBox ID="CBNoContractBDateFlag" runat="server" Text="無預定日期(註4)" /></td></tr>
  <tr><td>完成實際日期</td><td><asp:TextBox ID="TBContractEDate" runat="server" /> <input type="button" id="Button3" runat="server" value="..." /><ca:Calendar ID="UCContractEDate" runat="server" />
    <asp:CheckBox ID="CBNoContractEDateFlag" runat="server" Text="無實際日期(註5)" /></td></tr>
  <tr><td>按政府採購法辦理</td><td><asp:CheckBox ID="CBgov_y" runat="server" Text="是" /> <asp:CheckBox ID="CBgov_n" runat="server" Text="否(註1)" /></td></tr>
  <tr><td>委託辦理事項類別</td><td><asp:CheckBox ID="CBauth_a" runat="server" Text="報告事項" /> <asp:CheckBox ID="CBauth_s" runat="server" Text="評審事項" /> <asp:CheckBox ID="CBauth_o" runat="server" Text="其他委託事項(註6)" /></td></tr>
  <tr><td>報告</td><td><asp:CheckBox ID="CBreport_y" runat="server" Text="有" /> <asp:CheckBox ID="CBreport_n" runat="server" Text="無" /></td></tr>
  <tr><td>評審</td><td><asp:CheckBox ID="CBjudge_y" runat="server" Text="有" /> <asp:CheckBox ID="CBjudge_n" runat="server" Text="無" /></td></tr>
  <tr><td>委託事項(報告)處理</td><td><asp:CheckBox ID="CBproc_s" runat="server" Text="採行" /> <asp:CheckBox ID="CBproc_p" runat="server" Text="部分採行" />
    <asp:CheckBox ID="CBproc_o" runat="server" Text="其他委託事項" /> <asp:TextBox ID="TBproc_o" runat="server" /></td></tr>
  <tr><td>是否派員就地抽查</td><td><asp:CheckBox ID="CBcheck_y" runat="server" Text="是" /> <asp:CheckBox ID="CBcheck_n" runat="server" Text="否(註7)" /></td></tr>
  <tr><td>備註</td><td><asp:TextBox ID="TBmemo1" runat="server" TextMode="MultiLine" /></td></tr>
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
