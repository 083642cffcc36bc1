-- WELNONO database (PostgreSQL). Tables and columns take the names the screens' DataSets use,
-- quoted to keep their case. Every screen value is text.

-- Framework: menus, the unauthorised (maker/checker) store, drafts, sequences, list items.
CREATE TABLE "SAM_tMenu" (
    "MnuId" varchar(40) PRIMARY KEY,
    "MnuName" varchar(200),
    "ApprvLvls" integer NOT NULL DEFAULT 0,     -- approvals a change needs; 0: none
    "IsHistory" varchar(1) NOT NULL DEFAULT 'N', -- Y: the menu keeps its records' history
    -- The menu tree (owner: issue 6, menu master): the parent menu, "M" for a menu that holds
    -- others or "S" for one that opens a screen, the order under the parent; a row inserted with
    -- only the columns above stands approved at the top of the tree.
    "HLevel" varchar(40) NOT NULL DEFAULT '',
    "MnuType" varchar(1) NOT NULL DEFAULT 'S',
    "ScrId" varchar(40),
    "ProgramName" varchar(200),
    "HelpPath" varchar(200),
    "MenuSlNo" varchar(20),
    "Acronym" varchar(40),
    "BrId" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tUnAuth" (
    "PKID" serial PRIMARY KEY,
    "MnuId" varchar(40) NOT NULL,
    "TblVal" varchar(400) NOT NULL,             -- the record's key, e.g. ScrID|OprtnID
    "BrId" varchar(40),
    "ExtVal" varchar(400),
    "ScreenXml" text,
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "ApprvCnt" integer NOT NULL DEFAULT 0,
    "ApprvdBy" varchar(400) NOT NULL DEFAULT ''  -- approvers so far, each followed by |
);

CREATE TABLE "SAM_tDraft" (
    "PKID" serial PRIMARY KEY,
    "MnuId" varchar(40) NOT NULL,
    "TblVal" varchar(400),
    "BrId" varchar(40),
    "ExtVal" varchar(400),
    "ScreenXml" text,
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40)
);

CREATE TABLE "SAM_tSeqInitial" (
    "Purpose" varchar(40) NOT NULL,
    "BrId" varchar(40) NOT NULL DEFAULT '',
    "Prefix" varchar(40) NOT NULL DEFAULT '',
    "Suffix" varchar(40) NOT NULL DEFAULT '',
    "IncrBy" bigint NOT NULL DEFAULT 1,
    "CurrVal" bigint NOT NULL DEFAULT 1,
    PRIMARY KEY ("Purpose", "BrId")
);

-- The query of each list purpose; @name marks a parameter the screen passes.
CREATE TABLE "SAM_tListItem" (
    "Purpose" varchar(40) PRIMARY KEY,
    "QryText" text NOT NULL
);

-- Bank settings.
CREATE TABLE "SAM_tBanksysInit" (
    "BnkName" varchar(100) PRIMARY KEY,
    "BussDt" varchar(20),
    "PrdDescr" varchar(200),
    "VerNo" varchar(20),
    "RevisionNo" varchar(20),
    "BnkCurr" varchar(10),
    "CmpName" varchar(200),
    "CurrRndFormat" varchar(20),
    "IsDenmReq" varchar(1)
);

-- Screen data source: screens, their fields, business operations and their heads.
CREATE TABLE "SAM_tScrMst" (
    "ScrID" varchar(40) PRIMARY KEY,
    "ScrName" varchar(200),
    -- The screen master (owner: issue 6): its table, schema text, key fields, approval levels,
    -- base table and product; a row inserted with only the columns above stands approved.
    "TblName" varchar(100),
    "SchTxt" text,
    "KeyFlds" varchar(400),
    "ApprvLvl" varchar(10),
    "BaseTbl" varchar(100),
    "PrdID" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tScrFldMst" (
    "ScrID" varchar(40) NOT NULL REFERENCES "SAM_tScrMst",
    "FldID" varchar(100) NOT NULL,
    "FldName" varchar(200),
    PRIMARY KEY ("ScrID", "FldID")
);

CREATE TABLE "SAM_tBusnsOprtnMst" (
    "OprtnId" varchar(40) PRIMARY KEY,
    "OprtnName" varchar(200),
    "MnuId" varchar(40),
    -- The business operations master (owner: issue 6): product, operation type, approval state;
    -- a row inserted with only the columns above stands approved.
    "PrdId" varchar(40),
    "OprtnTypeID" varchar(40),
    "OprtnType" varchar(100),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tBusnsOprtnDetls" (
    "OprtnId" varchar(40) NOT NULL REFERENCES "SAM_tBusnsOprtnMst",
    "HeadName" varchar(100) NOT NULL,
    -- The head's option number and order on the business operations screen (owner: issue 6).
    "OptnID" varchar(10),
    "SeqNo" varchar(10),
    PRIMARY KEY ("OprtnId", "HeadName")
);

CREATE TABLE "SAM_tBOGrdDetls" (
    "ScrID" varchar(40) NOT NULL,
    "OprtnID" varchar(40) NOT NULL,
    "XMLID" varchar(200),
    "XMLDet1" text,
    "XMLDet2" text,
    "XMLDet3" text,
    "Approve" varchar(1),
    "Reject" varchar(1),
    "SendtoEdit" varchar(1),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "ApprvdBy" varchar(40),
    "ApprvdDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    "RVersion" varchar(40),
    PRIMARY KEY ("ScrID", "OprtnID")
);

CREATE TABLE "SAM_tBOGrdDetls_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tBOGrdDetls"
);

-- Tables several screens share. Each has one owning issue that may add columns (nullable or with
-- a default) to it; the other screens only use the columns already here.
-- Users (owner: issue 5, user administration); every screen's evUsrId names one of them.
CREATE TABLE "SAM_tUsr" (
    "UsrId" varchar(40) PRIMARY KEY,
    "UsrName" varchar(200)
);

-- Branches (owner: issue 9, branch entity); evBrId and the branch list items name them.
CREATE TABLE "SAM_tBrMst" (
    "BrId" varchar(40) PRIMARY KEY,
    "BrName" varchar(200)
);

-- List purposes.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BANKNAME', 'SELECT "BnkName", "CmpName" FROM "SAM_tBanksysInit" ORDER BY "BnkName"');

-- == issue 5 ==

-- == issue 6 ==
-- Menu history (SAM_tMenu before each approved change, with its operations), the operations a
-- menu can offer (N new, M modify, A approve ...) and the ones each menu offers.
CREATE TABLE "SAM_tMenu_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tMenu",
    "Oprtns" text
);

CREATE TABLE "SAM_tOprtnMst" (
    "OprtnId" varchar(10) PRIMARY KEY,
    "OprtnName" varchar(100)
);

CREATE TABLE "SAM_tMnuOprtn" (
    "MnuId" varchar(40) NOT NULL,
    "OprtnId" varchar(10) NOT NULL REFERENCES "SAM_tOprtnMst",
    PRIMARY KEY ("MnuId", "OprtnId")
);

-- Roles (UsrRoleID; KeyFields the maker's branch) with their history.
CREATE TABLE "SAM_tRole" (
    "UsrRoleID" varchar(40) PRIMARY KEY,
    "Description" varchar(200),
    "KeyFields" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tRole_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tRole"
);

-- A role's rights on a menu: the record (its approval state, keyed UserRoleId|MnuId) and the
-- operations it grants. Rights count once the record is approved ("Approve" = 'Y'); the history
-- keeps each approved record before a change, its operations as a list "N|M".
CREATE TABLE "SAM_tRolePrvlg" (
    "UserRoleId" varchar(40) NOT NULL,
    "MnuId" varchar(40) NOT NULL,
    "BrId" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("UserRoleId", "MnuId")
);

CREATE TABLE "SAM_tRoleMnuOprtn" (
    "UserRoleId" varchar(40) NOT NULL,
    "MnuId" varchar(40) NOT NULL,
    "OprtnId" varchar(10) NOT NULL,
    PRIMARY KEY ("UserRoleId", "MnuId", "OprtnId"),
    FOREIGN KEY ("UserRoleId", "MnuId") REFERENCES "SAM_tRolePrvlg" ON DELETE CASCADE
);

CREATE TABLE "SAM_tRolePrvlg_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tRolePrvlg",
    "Oprtns" text
);

-- Screen master history.
CREATE TABLE "SAM_tScrMst_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tScrMst"
);

-- Which business operations (and so which menu operations) a screen serves, by screen; the
-- history keeps the header before each approved change with its operations as a list "OP01|OP02".
CREATE TABLE "SAM_tBusnsOprtnUIMapng" (
    "ScrID" varchar(40) PRIMARY KEY,
    "ShowApprop" varchar(1),
    "WOAcct" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tBusnsOprtnUIMapngDtl" (
    "ScrID" varchar(40) NOT NULL REFERENCES "SAM_tBusnsOprtnUIMapng" ON DELETE CASCADE,
    "OprtnId" varchar(40) NOT NULL,
    PRIMARY KEY ("ScrID", "OprtnId")
);

CREATE TABLE "SAM_tBusnsOprtnUIMapng_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tBusnsOprtnUIMapng",
    "Oprtns" text
);

-- The settlement options of a business operation, and the operations' history (the master row
-- before each approved change).
CREATE TABLE "SAM_tBusnsSetlmntOptns" (
    "OprtnId" varchar(40) NOT NULL REFERENCES "SAM_tBusnsOprtnMst" ON DELETE CASCADE,
    "SNo" varchar(10) NOT NULL,
    "SetlmntType" varchar(40),
    "SetlmntDesc" varchar(200),
    PRIMARY KEY ("OprtnId", "SNo")
);

CREATE TABLE "SAM_tBusnsOprtnMst_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tBusnsOprtnMst"
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('SAMROLE', 'SELECT "UsrRoleID", "Description" FROM "SAM_tRole" WHERE "Approve" = ''Y'' ORDER BY "UsrRoleID"'),
    ('SAMMENU', 'SELECT "MnuId", "MnuName" FROM "SAM_tMenu" WHERE "Approve" = ''Y'' AND "MnuType" = ''S'' ORDER BY "MnuId"'),
    ('SAMOPRTN', 'SELECT "OprtnId", "OprtnName" FROM "SAM_tOprtnMst" ORDER BY "OprtnId"');

-- == issue 7 ==

-- == issue 8 ==

-- == issue 9 ==

-- == issue 10 ==

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
