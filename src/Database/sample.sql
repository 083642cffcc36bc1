-- Sample data for trying the screens (README) and for the tests: a bank, two menus (M_DATASRC
-- needs one approval), a screen with two fields, and a business operation with two heads.
INSERT INTO "SAM_tBanksysInit" VALUES ('WELBANK', '2026-12-14', 'Core banking', '1.0', '0', 'INR', 'Welnono Bank Ltd', '0.01', 'N');
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_BANK', 'Bank settings', 0, 'N'), ('M_DATASRC', 'Screen data source', 1, 'Y');
INSERT INTO "SAM_tScrMst" VALUES ('SCR01', 'Deposit entry');
INSERT INTO "SAM_tScrFldMst" VALUES ('SCR01', 'TXTAcctId', 'Account'), ('SCR01', 'TXTAmt', 'Amount');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES ('OP01', 'Cash deposit', 'M_DATASRC'), ('OP02', 'Cash withdrawal', 'M_DATASRC');
INSERT INTO "SAM_tBusnsOprtnDetls" VALUES ('OP01', 'Amt'), ('OP01', 'Cur'), ('OP02', 'Amt');

-- == issue 5 ==

-- == issue 6 ==

-- == issue 7 ==
-- Menus of the issue's screens (each needs one approval and keeps history), GL heads.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES
    ('M_PRDLNK', 'Product links', 1, 'Y'), ('M_ACTRF', 'Account-transfer mapping', 1, 'Y'),
    ('M_SEQ', 'Sequence creator', 1, 'Y'), ('M_RPTGEN', 'Report definitions', 1, 'Y'),
    ('M_BRULE', 'Business rules', 1, 'Y'), ('M_BRLNK', 'Business rule links', 1, 'Y'),
    ('M_OPRLVL', 'Approval levels', 1, 'Y');
-- Two customers, one on the defaulters list (not yet approved, so it may be deleted), with an address.
INSERT INTO "CUS_tCusMst" VALUES ('C001', 'Asha Rao', 'HO01'), ('C002', 'Ravi Kumar', 'BR02');
INSERT INTO "LON_tDefaultersList" VALUES ('C001', 'Two instalments overdue', 'N', 'SYSTEM', '2026-12-14'), ('C002', 'Verified', 'Y', 'SYSTEM', '2026-12-14');
INSERT INTO "SAM_tAddDetl" ("PURPOSE", "ID", "ADDTYPE", "ADDR1", "CITY", "PINCODE", "CRTDBY", "APPROVE") VALUES
    ('CUS', 'C001', 'R', '12 Lake view', 'Pune', '411002', 'SYSTEM', 'Y') ON CONFLICT DO NOTHING;
-- Two approved business rules to link.
INSERT INTO "FRW_tBusnsRulesEnt" ("BRuleId", "BRuleDesc", "Approve", "SendtoEdit") VALUES ('BR1', 'Minimum balance', 'Y', 'N'), ('BR2', 'Daily limit', 'Y', 'N');
INSERT INTO "SAM_tGLHeadMst" VALUES ('GL100', 'Cash in hand', 'INR'), ('GL200', 'Savings deposits', 'INR'), ('GL300', 'Interest paid', 'INR');

-- == issue 8 ==

-- == issue 9 ==
-- The menus of the six screens, each needing one approval (a test names a menu missing here,
-- such as M_BRANCH_AUTO, to save without approval); a head office with its address and a branch
-- below it; the target purposes; one instrument link and one bills receivable entry.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_BRANCH', 'Branches', 1, 'Y'),
    ('M_BANKINIT', 'Bank start-up', 1, 'Y'), ('M_BRCREATE', 'Branch setup', 1, 'N'),
    ('M_USRCREATE', 'User creation', 1, 'N'), ('M_GENERAL', 'General codes', 1, 'N'),
    ('M_TARGET', 'Targets', 1, 'Y');
INSERT INTO "SAM_tGeneral" ("Code", "DCode", "BrID", "BRDID", "Approve", "CrtdBy") VALUES ('TARGETPURPOSE', 'Target purposes', 'HO01', '0', 'Y', 'SYSTEM');
INSERT INTO "SAM_tGeneralDet" VALUES ('TARGETPURPOSE', 'DEP', 'Deposits'), ('TARGETPURPOSE', 'LOAN', 'Loans');
INSERT INTO "SAM_tBrMst" ("BrId", "BrName", "IsParent", "HLevel", "LowLevel", "GLHeadId", "CrtdBy", "LstApprvdBy") VALUES
    ('HO01', 'Head office', '', '1', 'N', 'GL100', 'SYSTEM', 'SYSTEM'),
    ('BR02', 'Market road', 'HO01', '2', 'Y', 'GL102', 'SYSTEM', 'SYSTEM') ON CONFLICT DO NOTHING;
INSERT INTO "SAM_tAddDetl" ("PURPOSE", "ID", "ADDTYPE", "ADDR1", "CITY", "PINCODE", "CRTDBY", "APPROVE") VALUES
    ('BRAN', 'HO01', 'R', '1 Bank street', 'Pune', '411001', 'SYSTEM', 'Y') ON CONFLICT DO NOTHING;
INSERT INTO "BRS_tInstrAcctLink" VALUES ('HO01', 'OP01', 'AC001', 'Meera Joshi');
INSERT INTO "BRS_tBillsReceivDet" VALUES ('HO01', 'BP01', 'AC001', 'SBIN', 'Bills purchased', 'Meera Joshi', 'State Bank');

-- == issue 10 ==

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
