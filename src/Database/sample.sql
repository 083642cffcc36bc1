-- Sample data for trying the screens (README) and for the tests: a bank, two menus (M_DATASRC
-- needs one approval), a screen with two fields, and a business operation with two heads.
INSERT INTO "SAM_tBanksysInit" VALUES ('WELBANK', '2026-12-14', 'Core banking', '1.0', '0', 'INR', 'Welnono Bank Ltd', '0.01', 'N');
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_BANK', 'Bank settings', 0, 'N'), ('M_DATASRC', 'Screen data source', 1, 'Y');
INSERT INTO "SAM_tScrMst" VALUES ('SCR01', 'Deposit entry');
INSERT INTO "SAM_tScrFldMst" VALUES ('SCR01', 'TXTAcctId', 'Account'), ('SCR01', 'TXTAmt', 'Amount');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES ('OP01', 'Cash deposit', 'M_DATASRC'), ('OP02', 'Cash withdrawal', 'M_DATASRC');
INSERT INTO "SAM_tBusnsOprtnDetls" VALUES ('OP01', 'Amt'), ('OP01', 'Cur'), ('OP02', 'Amt');

-- Users (U1 has a session open), and the menus of the user screens; changes to users, roles,
-- leave blocks and user rights need one approval.
INSERT INTO "SAM_tUsr" ("UsrId", "UsrName", "BrId", "DefaultRoleId", "UsrGroups", "Lang", "EmpId", "DEmpId", "LogInStatus", "LogInTime", "CrtdBy", "CrtdDt")
VALUES ('U1', 'First user', 'BR01', 'TELLER', 'TELLER|', 'en-US', 'E001', 'First employee', 'Y', '2026-12-14 09:30', 'AUTO', '2026-12-14'),
       ('CHECKER', 'Checker', 'BR01', 'ADMIN', 'ADMIN|TELLER|', 'en-US', 'E002', 'Second employee', 'N', NULL, 'AUTO', '2026-12-14'),
       ('MAKER', 'Maker', 'BR01', 'TELLER', 'TELLER|', 'en-US', 'E003', 'Third employee', 'N', NULL, 'AUTO', '2026-12-14');
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES
    ('M_USRADM', 'User administration', 1, 'Y'), ('M_FLOGOUT', 'Force logout', 0, 'N'),
    ('M_LVBLK', 'User leave block', 1, 'N'), ('M_LVUNBLK', 'User leave unblock', 1, 'N'),
    ('M_USRROLE', 'User role change', 1, 'Y'), ('M_USRPRIV', 'User rights', 1, 'Y');

-- The menu tree: M_SAM holds the bank, data source and the six screens of roles, rights, menus,
-- screens, UI mapping and business operations (each needs one approval and keeps history).
UPDATE "SAM_tMenu" SET "HLevel" = 'M_SAM', "MenuSlNo" = '1' WHERE "MnuId" IN ('M_BANK', 'M_DATASRC');
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory", "HLevel", "MnuType", "MenuSlNo") VALUES
    ('M_SAM', 'System administration', 0, 'N', '', 'M', '1'),
    ('M_ROLE', 'Roles', 1, 'Y', 'M_SAM', 'S', '2'),
    ('M_ROLEPRV', 'Role rights', 1, 'Y', 'M_SAM', 'S', '3'),
    ('M_MENU', 'Menus', 1, 'Y', 'M_SAM', 'S', '4'),
    ('M_SCREEN', 'Screens', 1, 'Y', 'M_SAM', 'S', '5'),
    ('M_UIMAP', 'UI mapping', 1, 'Y', 'M_SAM', 'S', '6'),
    ('M_BUSOPR', 'Business operations', 1, 'Y', 'M_SAM', 'S', '7');
INSERT INTO "SAM_tOprtnMst" VALUES ('N', 'New'), ('M', 'Modify'), ('D', 'Delete'), ('V', 'View'), ('A', 'Approve'), ('R', 'Reject');
INSERT INTO "SAM_tMnuOprtn" SELECT "MnuId", "OprtnId" FROM "SAM_tMenu", "SAM_tOprtnMst" WHERE "MnuType" = 'S';
INSERT INTO "SAM_tRole" ("UsrRoleID", "Description", "KeyFields", "CrtdBy", "CrtdDt") VALUES
    ('ADMIN', 'System administrators', 'BR01', 'SYSTEM', '2026-12-14'), ('TELLER', 'Tellers', 'BR01', 'SYSTEM', '2026-12-14');
-- ADMIN may do everything on the six screens of roles, rights, menus, screens, UI mapping and
-- business operations; TELLER may open the data source screen.
INSERT INTO "SAM_tRolePrvlg" ("UserRoleId", "MnuId", "BrId", "CrtdBy", "CrtdDt")
    SELECT 'ADMIN', "MnuId", 'BR01', 'SYSTEM', '2026-12-14' FROM "SAM_tMenu" WHERE "MnuId" IN ('M_ROLE', 'M_ROLEPRV', 'M_MENU', 'M_SCREEN', 'M_UIMAP', 'M_BUSOPR')
    UNION ALL SELECT 'TELLER', 'M_DATASRC', 'BR01', 'SYSTEM', '2026-12-14';
INSERT INTO "SAM_tRoleMnuOprtn" SELECT p."UserRoleId", p."MnuId", mo."OprtnId" FROM "SAM_tRolePrvlg" p JOIN "SAM_tMnuOprtn" mo ON mo."MnuId" = p."MnuId"
    WHERE p."UserRoleId" = 'ADMIN' OR mo."OprtnId" IN ('N', 'V');

-- Menus of the rules, sequence, report, product link and approval-level screens (each needs one approval and keeps history), GL heads.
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

INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_STREST', 'Menu time restriction', 1, 'Y'), ('M_UTREST', 'User time restriction', 1, 'Y');
INSERT INTO "SAM_tUsr" ("UsrId", "UsrName") VALUES ('U8A', 'Teller one'), ('U8B', 'Teller two') ON CONFLICT DO NOTHING;

INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory", "ScrId") VALUES ('M_CHRGBO', 'Charges of business operations', 1, 'Y', 'S_CHRGBO');
INSERT INTO "SAM_tChargeEntity" VALUES ('CH01', 'Cheque book charge'), ('CH02', 'SMS alert charge');
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_BODET', 'Business operation details', 1, 'N');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES ('OP81', 'Cheque deposit', 'M_BODET');
INSERT INTO "SAM_tBrMst" ("BrId", "BrName") VALUES ('BR81', 'Camp branch');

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

-- Payout types (M_PAYOUT needs one approval): two deposit products and the business operations above.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_PAYOUT', 'Payout types', 1, 'Y');
INSERT INTO "DEP_tPrdMst" VALUES ('FD01', 'Fixed deposit'), ('SB01', 'Savings');
INSERT INTO "DEP_tAcctMst" VALUES ('BR01', 'FD01', 'A1001', 'Asha Rao', 'A'), ('BR01', 'FD01', 'A1002', 'Ravi Iyer', 'A'), ('BR01', 'FD01', 'A1003', 'Closed one', 'C');

-- Automatic posting set-ups (one approval each), the clearing grids and the GL posting rule.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_AUTOPOST', 'Automatic posting purposes', 1, 'Y'), ('M_GLAUTOPOST', 'GL automatic posting', 1, 'Y');
INSERT INTO "SAM_tGLAutoPostPrps" VALUES ('GeneralClearing', 'Outward', 1, 'Dr', 'OWCLG', 'GL2001', 'Outward clearing'), ('GeneralClearing', 'Outward', 2, 'Cr', 'OWRTN', 'GL2002', 'Outward return'),
    ('GeneralClearing', 'Inward', 1, 'Cr', 'IWCLG', 'GL2101', 'Inward clearing');
INSERT INTO "SAM_tBusnsRuleChk" VALUES ('M_GLAUTOPOST', 1, 'SAM_tGLAutoPostDetls', 'GLHeadId', '<>', '', 'V013', 'N');
-- NACH reversal: a branch, claims on two accounts and the business rule on the claim criteria.
INSERT INTO "SAM_tBrMst" ("BrId", "BrName") VALUES ('BR01', 'Main branch') ON CONFLICT DO NOTHING;
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_NACHREV', 'NACH reversal', 0, 'N');
INSERT INTO "NACH_tClaim" ("BrID", "PrdID", "AcctID", "TxnType", "ClaimDt", "Amt") VALUES ('BR01', 'FD01', 'A1001', 'DR', '2026-12-01', 1500), ('BR01', 'FD01', 'A1001', 'DR', '2026-12-05', 1500),
    ('BR01', 'FD01', 'A1002', 'DR', '2026-12-03', 800), ('BR01', 'FD01', 'A1002', 'CR', '2026-12-04', 250);
INSERT INTO "SAM_tBusnsRuleChk" VALUES ('M_NACHREV', 1, 'SAM_tClaim', 'TotNoPrint', '>', '0', 'V082', 'N');
-- Marking and receipt numbers (one approval each, with history) and GL heads.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_FMARK', 'Marking', 1, 'Y'), ('M_RCPTMOD', 'Receipt number modification', 1, 'Y');
INSERT INTO "SAM_tGLHeadMst" VALUES ('GL2001', 'Clearing adjustment', 'INR'), ('GL3001', 'Interest payable', 'INR');
-- Upload menus, each needing one approval; the upload purposes.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_BRSUPLD', 'Bank statement upload', 1, 'N'),
    ('M_BRPOST', 'Branch posting upload', 1, 'N'), ('M_CLOSEUP', 'Account closure upload', 1, 'N'), ('M_COROUP', 'Corporate account upload', 1, 'N'),
    ('M_DIFFINT', 'Interest difference upload', 1, 'N'), ('M_EDUCESS', 'Education cess upload', 1, 'N'), ('M_ECSUPLD', 'ECS upload', 1, 'N');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES ('BRS', 'Bank statement upload', 'M_BRSUPLD'), ('BRPOST', 'Branch posting', 'M_BRPOST'),
    ('CLOSE', 'Account closure', 'M_CLOSEUP'), ('CORP', 'Corporate account', 'M_COROUP'), ('DIFFINT', 'Interest difference', 'M_DIFFINT'),
    ('ECS', 'ECS debit', 'M_ECSUPLD');
-- Savings accounts (A: open, C: closed) that the upload rows name.
INSERT INTO "DEP_tAcctMst" VALUES ('BR01', 'SB01', 'SB1001', 'Anil Rao', 'A'), ('BR01', 'SB01', 'SB1002', 'Meena Iyer', 'A'), ('BR02', 'SB01', 'SB2001', 'Ravi Das', 'A'),
    ('BR01', 'SB01', 'SB1003', 'Old account', 'C');

-- Upload menus, each needing one approval (FUTMRK: future marking posted by its maker at once);
-- the upload purposes.
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_FAUPLD', 'Fixed asset upload', 1, 'N'),
    ('M_FUTMRK', 'Future marking upload', 1, 'N'), ('FUTMRK', 'Future marking upload, direct', 0, 'N'), ('M_HIGHEDU', 'Higher education upload', 1, 'N'),
    ('M_LSWANT', 'LS want upload', 1, 'N'), ('M_MICR', 'MICR upload', 1, 'N'), ('M_NHBCLM', 'NHB claim upload', 1, 'N'), ('M_NACH', 'NACH upload', 1, 'N');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES ('FA', 'Fixed asset upload', 'M_FAUPLD'), ('FUTMRK', 'Future marking upload', 'M_FUTMRK'),
    ('HIGHEDU', 'Higher education upload', 'M_HIGHEDU'), ('LSWANT', 'LS want upload', 'M_LSWANT'), ('MICR', 'MICR upload', 'M_MICR'),
    ('NHB', 'NHB claim upload', 'M_NHBCLM'), ('NACH', 'NACH upload', 'M_NACH');

INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES
    ('M_ROIUPLD', 'Rates of interest upload', 1, 'N'), ('M_RECONUPLD', 'Reconciliation upload', 1, 'N'),
    ('M_REFINUPLD', 'Refinance upload', 1, 'N'), ('M_STAXUPLD', 'Service tax upload', 1, 'N'),
    ('M_SWEEPUPLD', 'Sweep in and out upload', 1, 'N'), ('M_TDSDEPUPLD', 'TDS on deposits upload', 1, 'N'),
    ('M_TDSOTHUPLD', 'TDS others upload', 1, 'N'), ('M_TKOVRUPLD', 'Take-over bulk upload', 1, 'N'),
    ('M_BULKUPLD', 'Bulk upload', 0, 'N'), ('M_DATAUPLD', 'Data upload', 0, 'N');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES
    ('ROIREV', 'Revised rates of interest', 'M_ROIUPLD'), ('BNKSTMT', 'Bank statement', 'M_RECONUPLD'),
    ('REFINCLM', 'Refinance claim', 'M_REFINUPLD'), ('STAXMON', 'Monthly service tax', 'M_STAXUPLD'),
    ('SWEEPDAY', 'Daily sweep', 'M_SWEEPUPLD'), ('TDSQTR', 'Quarterly TDS on deposits', 'M_TDSDEPUPLD'),
    ('TDSCONTR', 'TDS on contractors', 'M_TDSOTHUPLD'), ('TKOVRLOAN', 'Loans taken over', 'M_TKOVRUPLD'),
    ('CUSTDATA', 'Customer data', 'M_DATAUPLD'), ('ACCTDATA', 'Account data', 'M_DATAUPLD');
