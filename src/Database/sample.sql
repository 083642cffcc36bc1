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

-- == issue 8 ==

-- == issue 9 ==

-- == issue 10 ==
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
INSERT INTO "GL_tGLHeadMst" VALUES ('GL2001', 'Clearing adjustment'), ('GL3001', 'Interest payable');
-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
