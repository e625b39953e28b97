-- The menu entries of this module's pages (settings). Which account may open which menu is site data:
-- grant it with INSERT INTO sysUserMenu (usrAccount, PK_MnuNo) VALUES ('<account>', <menu>).
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES
 (1601, '報表6 業務單位作業區', 'FrmSearch.aspx', 'RptFlag=6&Mod=1'),
 (1602, '報表6 審核', 'FrmSearch.aspx', 'RptFlag=6&Mod=2&ShowPassFun=1'),
 (1603, '報表6 列印', 'FrmPrint.aspx', 'RptFlag=6&Mod=2'),
 (1604, '報表6 彙整', 'FrmCopyData.aspx', 'RptFlag=6&Mod=2'),
 (1701, '報表7 業務單位作業區', 'FrmSearch.aspx', 'RptFlag=7&Mod=1'),
 (1702, '報表7 審核', 'FrmSearch.aspx', 'RptFlag=7&Mod=2&ShowPassFun=1'),
 (1703, '報表7 列印', 'FrmPrint.aspx', 'RptFlag=7&Mod=2'),
 (1704, '報表7 彙整', 'FrmCopyData.aspx', 'RptFlag=7&Mod=2');
