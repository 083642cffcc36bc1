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
    ('M_BRULE', 'Business rules', 1, 'Y'), ('M_BRLNK', 'Business rule links', 1, 'Y');
-- Two approved business rules to link.
INSERT INTO "FRW_tBusnsRulesEnt" ("BRuleId", "BRuleDesc", "Approve", "SendtoEdit") VALUES ('BR1', 'Minimum balance', 'Y', 'N'), ('BR2', 'Daily limit', 'Y', 'N');
INSERT INTO "SAM_tGLHeadMst" VALUES ('GL100', 'Cash in hand', 'INR'), ('GL200', 'Savings deposits', 'INR'), ('GL300', 'Interest paid', 'INR');

-- == issue 8 ==

-- == issue 9 ==

-- == issue 10 ==

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
