-- Sample data for trying the screens (README) and for the tests: a bank, two menus (M_DATASRC
-- needs one approval), a screen with two fields, and a business operation with two heads.
INSERT INTO "SAM_tBanksysInit" VALUES ('WELBANK', '2026-12-14', 'Core banking', '1.0', '0', 'INR', 'Welnono Bank Ltd', '0.01', 'N');
INSERT INTO "SAM_tMenu" ("MnuId", "MnuName", "ApprvLvls", "IsHistory") VALUES ('M_BANK', 'Bank settings', 0, 'N'), ('M_DATASRC', 'Screen data source', 1, 'Y');
INSERT INTO "SAM_tScrMst" VALUES ('SCR01', 'Deposit entry');
INSERT INTO "SAM_tScrFldMst" VALUES ('SCR01', 'TXTAcctId', 'Account'), ('SCR01', 'TXTAmt', 'Amount');
INSERT INTO "SAM_tBusnsOprtnMst" VALUES ('OP01', 'Cash deposit', 'M_DATASRC'), ('OP02', 'Cash withdrawal', 'M_DATASRC');
INSERT INTO "SAM_tBusnsOprtnDetls" VALUES ('OP01', 'Amt'), ('OP01', 'Cur'), ('OP02', 'Amt');

-- == issue 5 ==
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

-- == issue 6 ==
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

-- == issue 7 ==

-- == issue 8 ==

-- == issue 9 ==

-- == issue 10 ==

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
