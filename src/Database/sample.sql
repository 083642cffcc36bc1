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

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES
    ('M_ROIUPLD', 'Rates of interest upload', 1, 'N'), ('M_RECONUPLD', 'Reconciliation upload', 1, 'N'),
    ('M_REFINUPLD', 'Refinance upload', 1, 'N'), ('M_STAXUPLD', 'Service tax upload', 1, 'N'),
    ('M_SWEEPUPLD', 'Sweep in and out upload', 1, 'N'), ('M_TDSDEPUPLD', 'TDS on deposits upload', 1, 'N'),
    ('M_TDSOTHUPLD', 'TDS others upload', 1, 'N'), ('M_TKOVRUPLD', 'Take-over bulk upload', 1, 'N'),
    ('M_BULKUPLD', 'Bulk upload', 0, 'N'), ('M_DATAUPLD', 'Data upload', 0, 'N');
INSERT INTO "SAM_tUpldPurpose" VALUES
    ('ROI', 'ROIREV', 'Revised rates of interest'), ('RECON', 'BNKSTMT', 'Bank statement'),
    ('REFIN', 'REFINCLM', 'Refinance claim'), ('STAX', 'STAXMON', 'Monthly service tax'),
    ('SWEEP', 'SWEEPDAY', 'Daily sweep'), ('TDSDEP', 'TDSQTR', 'Quarterly TDS on deposits'),
    ('TDSOTH', 'TDSCONTR', 'TDS on contractors'), ('TKOVR', 'TKOVRLOAN', 'Loans taken over'),
    ('DATA', 'CUSTDATA', 'Customer data'), ('DATA', 'ACCTDATA', 'Account data');
