-- WELNONO database (PostgreSQL). Tables and columns take the names the screens' DataSets use,
-- quoted to keep their case. Every screen value is text.

-- Framework: menus, the unauthorised (maker/checker) store, drafts, sequences, list items.
CREATE TABLE "SAM_tMenu" (
    "MnuId" varchar(40) PRIMARY KEY,
    "MnuName" varchar(200),
    "ApprvLvls" integer NOT NULL DEFAULT 0,     -- approvals a change needs; 0: none
    "IsHistory" varchar(1) NOT NULL DEFAULT 'N', -- Y: the menu keeps its records' history
    -- The menu tree (the menu master screen): the parent menu, "M" for a menu that holds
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
    -- The sequence creator: the first value and the record status of a defined
    -- sequence; a sequence that SetNextValue creates by itself counts as approved.
    "StartVal" bigint,
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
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
    -- The screen master: its table, schema text, key fields, approval levels,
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
    -- The business operations master: product, operation type, approval state;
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
    -- The head's option number and order on the business operations screen.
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

-- Tables several screens share: each is kept by one screen and read by the others.
-- Users (the user administration screen); every screen's evUsrId names one of them.
CREATE TABLE "SAM_tUsr" (
    "UsrId" varchar(40) PRIMARY KEY,
    "UsrName" varchar(200),
    "BrId" varchar(40),                         -- the user's branch
    "DefaultRoleId" varchar(40),                -- the user's role (a role of SAM_tRole)
    "UsrGroups" varchar(1000),                  -- the user's groups (roles of SAM_tRole), each ID followed by |
    "Lang" varchar(20),
    "Blocked" varchar(1) NOT NULL DEFAULT 'N',  -- Y: blocked, e.g. while on leave
    "EmpId" varchar(40),
    "DEmpId" varchar(200),
    "LogInStatus" varchar(1) NOT NULL DEFAULT 'N', -- Y: the user has a session open
    "LogInTime" varchar(40),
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

-- Branches (the branch entity screen); evBrId and the branch list items name them.
CREATE TABLE "SAM_tBrMst" (
    "BrId" varchar(40) PRIMARY KEY,
    "BrName" varchar(200),
    "BrType" varchar(20),
    "Category" varchar(20),
    "Grade" varchar(20),
    "IsParent" varchar(40),                     -- the parent branch's BrId; empty at the top
    "HLevel" varchar(10),                       -- hierarchy level: 1 at the top, larger below
    "LowLevel" varchar(1),                      -- Y: the lowest level, a branch that does business
    "BrRefCode" varchar(40),
    "BrLimit" varchar(30),
    "BrLCy" varchar(10),
    "BrMICR" varchar(20),
    "StatutoryId" varchar(40),
    "BrManager" varchar(100),
    "Designation" varchar(100),
    "DtofBegin" varchar(20),
    "AlterBrId" varchar(40),
    "GLHeadId" varchar(40),
    "BusinessDate" varchar(20),
    "CBSMigDate" varchar(20),
    "TBAType" varchar(20),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

-- List purposes.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BANKNAME', 'SELECT "BnkName", "CmpName" FROM "SAM_tBanksysInit" ORDER BY "BnkName"');

-- Users: the earlier versions of a user, kept on each approved change when the menu keeps history.
CREATE TABLE "SAM_tUsr_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tUsr"
);

-- Users' leave blocks: B while the user is blocked for the leave, U once the block is lifted.
CREATE TABLE "SAM_tUsrLeaveBlock" (
    "LeaveId" serial PRIMARY KEY,
    "UsrId" varchar(40) NOT NULL REFERENCES "SAM_tUsr" ON DELETE CASCADE,
    "FromDate" varchar(20) NOT NULL,
    "ToDate" varchar(20) NOT NULL,
    "BlockStatus" varchar(1) NOT NULL DEFAULT 'B',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "UnBlkBy" varchar(40),
    "UnBlkDt" varchar(40)
);
CREATE UNIQUE INDEX "SAM_tUsrLeaveBlock_Open" ON "SAM_tUsrLeaveBlock" ("UsrId") WHERE "BlockStatus" = 'B';

-- A user's own rights on a menu: the record (its approval state, keyed UserId|MnuId) and the
-- operations it grants (of those the menu offers, SAM_tMnuOprtn). Rights count once the record
-- is approved; the history keeps each approved record before a change, its operations as "N|M".
CREATE TABLE "SAM_tUsrPrvlg" (
    "UserId" varchar(40) NOT NULL REFERENCES "SAM_tUsr" ON DELETE CASCADE,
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
    PRIMARY KEY ("UserId", "MnuId")
);

CREATE TABLE "SAM_tUsrMnuOprtn" (
    "UserId" varchar(40) NOT NULL,
    "MnuId" varchar(40) NOT NULL,
    "OprtnId" varchar(10) NOT NULL,
    PRIMARY KEY ("UserId", "MnuId", "OprtnId"),
    FOREIGN KEY ("UserId", "MnuId") REFERENCES "SAM_tUsrPrvlg" ON DELETE CASCADE
);

CREATE TABLE "SAM_tUsrPrvlg_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tUsrPrvlg",
    "Oprtns" text
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('USRLIST', 'SELECT "UsrId", "UsrName" FROM "SAM_tUsr" ORDER BY "UsrId"'),
    ('USRRIGHTS', 'SELECT "UserId", "MnuId", "Approve" FROM "SAM_tUsrPrvlg" ORDER BY "UserId", "MnuId"'),
    ('USRLOGGEDIN', 'SELECT "UsrId", "UsrName", "LogInTime" FROM "SAM_tUsr" WHERE "LogInStatus" = ''Y'' ORDER BY "UsrId"'),
    ('USRLEAVEBLK', 'SELECT b."UsrId", u."UsrName", b."FromDate", b."ToDate" FROM "SAM_tUsrLeaveBlock" b JOIN "SAM_tUsr" u USING ("UsrId") WHERE b."BlockStatus" = ''B'' ORDER BY b."UsrId"');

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

-- GL heads, which the product links, marking, charge link and upload screens look up.
CREATE TABLE "SAM_tGLHeadMst" (
    "GLHeadId" varchar(40) PRIMARY KEY,
    "HeadName" varchar(200),
    "CyId" varchar(10)
);

-- Product links: the GL heads of a product, one row a head; history in _H (HistPKID a version).
CREATE TABLE "SAM_tPrdGlLnk" (
    "PrdId" varchar(40) NOT NULL,
    "GLHeadId" varchar(40) NOT NULL,
    "HeadName" varchar(200),
    "CyId" varchar(10),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'Y',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("PrdId", "GLHeadId")
);
CREATE TABLE "SAM_tPrdGlLnk_H" (
    "HistPKID" integer NOT NULL,
    LIKE "SAM_tPrdGlLnk"
);

-- Account-transfer mappings: the transfers of a business operation, one row a transfer.
CREATE TABLE "SAM_tBusnsAcctTrfmapng" (
    "OprtnID" varchar(40) NOT NULL,
    "SrlNo" integer NOT NULL,
    "DrGLHeadId" varchar(40),
    "CrGLHeadId" varchar(40),
    "Narration" varchar(200),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'Y',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("OprtnID", "SrlNo")
);
CREATE TABLE "SAM_tBusnsAcctTrfmapng_H" (
    "HistPKID" integer NOT NULL,
    LIKE "SAM_tBusnsAcctTrfmapng"
);

-- Sequence definitions: the history of SAM_tSeqInitial (above), one version a HistPKID.
CREATE TABLE "SAM_tSeqInitial_H" (
    "HistPKID" integer NOT NULL,
    LIKE "SAM_tSeqInitial"
);

-- Report definitions: a report and its parameters, one row a parameter; history in _H.
CREATE TABLE "FRW_tSchldRpts" (
    "RoutineRptCode" varchar(40) NOT NULL,
    "RptCode" varchar(40) NOT NULL,
    "RptName" varchar(200),
    "Frequency" varchar(20),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'Y',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("RoutineRptCode", "RptCode")
);
CREATE TABLE "FRW_tSchldRptsParams" (
    "RoutineRptCode" varchar(40) NOT NULL,
    "RptCode" varchar(40) NOT NULL,
    "SrlNo" integer NOT NULL,
    "ParamName" varchar(100),
    "ParamVal" varchar(400),
    "ParamTblName" varchar(100),
    PRIMARY KEY ("RoutineRptCode", "RptCode", "SrlNo"),
    FOREIGN KEY ("RoutineRptCode", "RptCode") REFERENCES "FRW_tSchldRpts"
);
CREATE TABLE "FRW_tSchldRpts_H" (
    "HistPKID" integer NOT NULL,
    LIKE "FRW_tSchldRpts"
);
CREATE TABLE "FRW_tSchldRptsParams_H" (
    "HistPKID" integer NOT NULL,
    LIKE "FRW_tSchldRptsParams"
);

-- Business rules and their sub-rules, one row a sub-rule; history in _H.
CREATE TABLE "FRW_tBusnsRulesEnt" (
    "BRuleId" varchar(40) PRIMARY KEY,
    "BRuleDesc" varchar(200),
    "PrdId" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'Y',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);
CREATE TABLE "FRW_tBusnssubRules" (
    "BRuleId" varchar(40) NOT NULL REFERENCES "FRW_tBusnsRulesEnt",
    "SubRuleID" varchar(40) NOT NULL,
    "SubRuleDesc" varchar(200),
    "FldName" varchar(100),
    "Oprtr" varchar(10),
    "FldVal" varchar(200),
    PRIMARY KEY ("BRuleId", "SubRuleID")
);
CREATE TABLE "FRW_tBusnsRulesEnt_H" (
    "HistPKID" integer NOT NULL,
    LIKE "FRW_tBusnsRulesEnt"
);
CREATE TABLE "FRW_tBusnssubRules_H" (
    "HistPKID" integer NOT NULL,
    LIKE "FRW_tBusnssubRules"
);

-- Business rules linked to callers (menus or business operations), one row a rule; history in _H.
CREATE TABLE "FRW_tBRuleLnk" (
    "CallerType" varchar(20) NOT NULL,
    "CallerTypeId" varchar(40) NOT NULL,
    "SrlNo" integer NOT NULL,
    "BruleId" varchar(40) NOT NULL,
    "SuccessAction" varchar(100),
    "FailureAction" varchar(100),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'Y',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("CallerType", "CallerTypeId", "SrlNo")
);
CREATE TABLE "FRW_tBRuleLnk_H" (
    "HistPKID" integer NOT NULL,
    LIKE "FRW_tBRuleLnk"
);

-- Approval levels of a branch: one row a screen and operation; history in _H (HistPKID a version).
CREATE TABLE "SAM_tBusnsOprtnLvls" (
    "BrID" varchar(40) NOT NULL,
    "ScreenId" varchar(40) NOT NULL,
    "OperationID" varchar(40) NOT NULL,
    "ApprvLvls" integer NOT NULL DEFAULT 1,
    "AllowOverride" varchar(1) NOT NULL DEFAULT 'N',
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendtoEdit" varchar(1) NOT NULL DEFAULT 'Y',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("BrID", "ScreenId", "OperationID")
);
CREATE TABLE "SAM_tBusnsOprtnLvls_H" (
    "HistPKID" integer NOT NULL,
    LIKE "SAM_tBusnsOprtnLvls"
);

-- Customers and the defaulters list, as far as the approval levels screen reads them.
CREATE TABLE "CUS_tCusMst" (
    "CusID" varchar(40) PRIMARY KEY,
    "MemberName" varchar(200),
    "BrID" varchar(40)
);
CREATE TABLE "LON_tDefaultersList" (
    "CusID" varchar(40) PRIMARY KEY REFERENCES "CUS_tCusMst",
    "Remarks" varchar(400),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40)
);

-- List purposes of the rules, report and product link screens.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BUSNSRULE', 'SELECT "BRuleId", "BRuleDesc" FROM "FRW_tBusnsRulesEnt" WHERE "Approve" = ''Y'' ORDER BY "BRuleId"'),
    ('GLHEAD', 'SELECT "GLHeadId", "HeadName", "CyId" FROM "SAM_tGLHeadMst" ORDER BY "GLHeadId"');

-- Menu and user time restrictions: a header row per menu (user), its time windows, and the
-- windows replaced by each change under one HistPKID.
CREATE TABLE "SAM_tScrTimeRstrctHdr" (
    "Menu_Id" varchar(40) PRIMARY KEY,
    "Approve" varchar(1),
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tScrTimeRstrctDtl" (
    "Menu_Id" varchar(40) NOT NULL REFERENCES "SAM_tScrTimeRstrctHdr",
    "FromTime" varchar(5) NOT NULL,
    "ToTime" varchar(5) NOT NULL
);

CREATE TABLE "SAM_tScrTimeRstrctHist" (
    "HistPKID" integer NOT NULL,
    "Menu_Id" varchar(40) NOT NULL,
    "FromTime" varchar(5),
    "ToTime" varchar(5),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40)
);

CREATE TABLE "SAM_tUsrTimeRstrct_h" (
    "UsrId" varchar(40) PRIMARY KEY,
    "AllowHolidayAccess" varchar(1),
    "Approve" varchar(1),
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tUsrTimeRstrctDtl" (
    "UsrId" varchar(40) NOT NULL REFERENCES "SAM_tUsrTimeRstrct_h",
    "FromTime" varchar(5) NOT NULL,
    "ToTime" varchar(5) NOT NULL
);

CREATE TABLE "SAM_tUsrTimeRstrctHist" (
    "HistPKID" integer NOT NULL,
    "UsrId" varchar(40) NOT NULL,
    "FromTime" varchar(5),
    "ToTime" varchar(5),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40)
);

-- Charges linked to a business operation, by version: the link, its charges, and the charges a
-- change replaced (ChrgDetls_GrdXml as the screen shows them). SAM_tChargeEntity: the charges.
CREATE TABLE "SAM_tChargeEntity" (
    "ChrgID" varchar(40) PRIMARY KEY,
    "ChrgName" varchar(200)
);

CREATE TABLE "SAM_tChrgBOLnk" (
    "BrId" varchar(40),
    "OprtnId" varchar(40) NOT NULL,
    "OprtnName" varchar(200),
    "VrsnNo" varchar(20) NOT NULL,
    "Approve" varchar(1),
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("OprtnId", "VrsnNo")
);

CREATE TABLE "SAM_tChrgBOLnkDtl" (
    "OprtnId" varchar(40) NOT NULL,
    "VrsnNo" varchar(20) NOT NULL,
    "ChrgID" varchar(40) NOT NULL REFERENCES "SAM_tChargeEntity",
    "ChrgAmt" varchar(20),
    PRIMARY KEY ("OprtnId", "VrsnNo", "ChrgID"),
    FOREIGN KEY ("OprtnId", "VrsnNo") REFERENCES "SAM_tChrgBOLnk"
);

CREATE TABLE "SAM_tChrgBOLnk_H" (
    "HistPKID" serial PRIMARY KEY,
    "OprtnId" varchar(40) NOT NULL,
    "VrsnNo" varchar(20) NOT NULL,
    "ChrgDetls_GrdXml" text,
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40)
);

-- Business-operation details: the profile of an operation at an operating branch and its rows.
CREATE TABLE "SAM_tBusnsOprtnBrchProfile" (
    "OprtngBrId" varchar(40) NOT NULL,
    "OprtnId" varchar(40) NOT NULL,
    "Approve" varchar(1),
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40),
    PRIMARY KEY ("OprtngBrId", "OprtnId")
);

CREATE TABLE "SAM_tBusnsOprtnBrchProfileDtl" (
    "OprtngBrId" varchar(40) NOT NULL,
    "OprtnId" varchar(40) NOT NULL,
    "PrdId" varchar(40) NOT NULL,
    "MaxAmt" varchar(20),
    PRIMARY KEY ("OprtngBrId", "OprtnId", "PrdId"),
    FOREIGN KEY ("OprtngBrId", "OprtnId") REFERENCES "SAM_tBusnsOprtnBrchProfile"
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BOOPRTN', 'SELECT "OprtnId", "OprtnName" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = @p_MnuID AND EXISTS (SELECT 1 FROM "SAM_tBrMst" WHERE "BrId" = @p_BrID) ORDER BY "OprtnId"');

-- Addresses of branches ("BRAN"), customers ("CUS") and other entities, one row an address type,
-- kept by purpose, key and sub key; the upper-case names are those the screens' address XML uses.
CREATE TABLE "SAM_tAddDetl" (
    "PURPOSE" varchar(10) NOT NULL,
    "ID" varchar(40) NOT NULL,
    "SUBID" varchar(40) NOT NULL DEFAULT '',
    "ADDTYPE" varchar(10) NOT NULL DEFAULT '',
    "ADDR1" varchar(200),
    "ADDR2" varchar(200),
    "ADDR3" varchar(200),
    "CITY" varchar(100),
    "STATE" varchar(100),
    "COUNTRY" varchar(100),
    "PINCODE" varchar(20),
    "PHONE" varchar(40),
    "EMAIL" varchar(100),
    "CRTDBY" varchar(40),
    "CRTDDT" varchar(40),
    "LSTMODBY" varchar(40),
    "LSTMODDT" varchar(40),
    "LSTAPPRVDBY" varchar(40),
    "LSTAPPRVDDT" varchar(40),
    "APPROVE" varchar(1),
    "REJECT" varchar(1),
    "SENDTOEDIT" varchar(1),
    PRIMARY KEY ("PURPOSE", "ID", "SUBID", "ADDTYPE")
);

-- Branch history: the branch as it was before each approved change.
CREATE TABLE "SAM_tBrMst_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tBrMst"
);

-- Bank start-up: what the start-up screen keeps of a bank beyond its SAM_tBanksysInit row, with
-- its first branch and its approval state (a bank without a row here counts as approved).
CREATE TABLE "SAM_tBanksysInitDetl" (
    "BnkName" varchar(100) PRIMARY KEY REFERENCES "SAM_tBanksysInit",
    "BankLogo" varchar(200),
    "EnableNewAcctId" varchar(1),
    "AcctBridLength" varchar(5),
    "AcctPridLength" varchar(5),
    "AcctSeqidLength" varchar(5),
    "AcctSeqidGenSP" varchar(100),
    "IsDDAutoGen" varchar(1),
    "FirstBrId" varchar(40),
    "Approve" varchar(1) NOT NULL DEFAULT 'Y',
    "Reject" varchar(1) NOT NULL DEFAULT 'N',
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

-- The bank's start-up record as it was before each approved change.
CREATE TABLE "SAM_tBanksysInit_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tBanksysInit",
    "BankLogo" varchar(200),
    "EnableNewAcctId" varchar(1),
    "AcctBridLength" varchar(5),
    "AcctPridLength" varchar(5),
    "AcctSeqidLength" varchar(5),
    "AcctSeqidGenSP" varchar(100),
    "IsDDAutoGen" varchar(1),
    "FirstBrId" varchar(40),
    "Approve" varchar(1),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

-- User creation: the employee behind each user (the user itself is its SAM_tUsr row).
CREATE TABLE "SAM_tUsrEmp" (
    "EmpId" varchar(40) PRIMARY KEY,
    "UsrID" varchar(40) NOT NULL UNIQUE,
    "BrId" varchar(40),
    "EmpLName" varchar(200),
    "DOB" varchar(20),
    "DOJ" varchar(20),
    "Desgn" varchar(100),
    "Grade" varchar(20),
    "DefaultRoleId" varchar(40),
    "Gender" varchar(1),
    "StatFlg" varchar(10),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N'
);

-- General codes: a code with its items (the screen's ITEMDET grid rows).
CREATE TABLE "SAM_tGeneral" (
    "Code" varchar(40) PRIMARY KEY,
    "DCode" varchar(200),
    "BrID" varchar(40),
    "BRDID" varchar(40),                        -- the code's own number within its branch
    "IsActive" varchar(1) NOT NULL DEFAULT 'Y', -- N: deleted
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1),
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tGeneralDet" (
    "Code" varchar(40) NOT NULL REFERENCES "SAM_tGeneral",
    "ItemCode" varchar(40) NOT NULL,
    "ItemDesc" varchar(200),
    PRIMARY KEY ("Code", "ItemCode")
);

-- Instrument look-ups of the general codes screen: the accounts linked to an operation for
-- instruments, with their customer's name, and the bills receivable entries.
CREATE TABLE "BRS_tInstrAcctLink" (
    "BrID" varchar(40) NOT NULL,
    "OprtnID" varchar(40) NOT NULL,
    "AcctID" varchar(40) NOT NULL,
    "CusName" varchar(200),
    PRIMARY KEY ("BrID", "OprtnID", "AcctID")
);

CREATE TABLE "BRS_tBillsReceivDet" (
    "BrID" varchar(40) NOT NULL,
    "BRSPrdId" varchar(40) NOT NULL,
    "BRSAcctID" varchar(40) NOT NULL,
    "DrawnBnk" varchar(40) NOT NULL,
    "BRSPrdDesc" varchar(200),
    "BRSAcctName" varchar(200),
    "BankName" varchar(200),
    PRIMARY KEY ("BrID", "BRSPrdId", "BRSAcctID", "DrawnBnk")
);

-- Targets: a branch's target for a purpose over a month of a year (TargetID from sequence
-- purpose TETargetID), with its history.
CREATE TABLE "SAM_tTargetEnt" (
    "TargetID" varchar(40) PRIMARY KEY,
    "BrID" varchar(40),
    "Month" varchar(2),
    "Year" varchar(4),
    "Purpose" varchar(40),
    "FreqOption" varchar(10),                   -- the duration the target covers, e.g. M, Q, Y
    "TargetAmt" varchar(30),
    "Approve" varchar(1) NOT NULL DEFAULT 'N',
    "Deleted" varchar(1) NOT NULL DEFAULT 'N',
    "Reject" varchar(1),
    "SendToEdit" varchar(1) NOT NULL DEFAULT 'N',
    "RVersion" varchar(40),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "ApprvdBy" varchar(40),
    "ApprvdDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tTargetEnt_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tTargetEnt"
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BRANCH', 'SELECT "BrId", "BrName" FROM "SAM_tBrMst" WHERE "Approve" = ''Y'' ORDER BY "BrId"'),
    ('TARGETPURPOSE', 'SELECT "ItemCode", "ItemDesc" FROM "SAM_tGeneralDet" WHERE "Code" = ''TARGETPURPOSE'' ORDER BY "ItemCode"');

-- Deposit products and accounts, which the payout type, marking and receipt-number screens check.
CREATE TABLE "DEP_tPrdMst" (
    "PrdID" varchar(40) PRIMARY KEY,
    "PrdName" varchar(200)
);

CREATE TABLE "DEP_tAcctMst" (
    "BrID" varchar(40) NOT NULL,
    "PrdID" varchar(40) NOT NULL REFERENCES "DEP_tPrdMst",
    "AcctID" varchar(40) NOT NULL,
    "AcctName" varchar(200),
    "Status" varchar(1) NOT NULL DEFAULT 'A',  -- A: active, C: closed
    PRIMARY KEY ("BrID", "PrdID", "AcctID")
);

-- Payout types: the debit and credit product and business operation of each.
CREATE TABLE "SAM_tAcctPayOutTypeEnt" (
    "PayOutTypeID" varchar(40) PRIMARY KEY,
    "PayOutTypeName" varchar(200),
    "DrPrdID" varchar(40),
    "DrBOId" varchar(40),
    "CrPrdID" varchar(40),
    "CrBOId" varchar(40),
    "Approve" varchar(1),
    "Reject" varchar(1),
    "SendtoEdit" varchar(1),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tAcctPayOutTypeEnt_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tAcctPayOutTypeEnt"
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('PAYOUTPRD', 'SELECT "PrdID", "PrdName" FROM "DEP_tPrdMst" ORDER BY "PrdID"'),
    ('PAYOUTBO', 'SELECT "OprtnId", "OprtnName" FROM "SAM_tBusnsOprtnMst" ORDER BY "OprtnId"');

-- Automatic posting purposes, and the GL automatic posting of each clearing option (Outward,
-- Inward) with the default grid of its posting purposes by task.
CREATE TABLE "SAM_tAutoPostDetls" (
    "Purpose" varchar(40) PRIMARY KEY,
    "PurposeDescr" varchar(200),
    "GLHeadId" varchar(40),
    "Narration" varchar(200),
    "Approve" varchar(1),
    "Reject" varchar(1),
    "SendtoEdit" varchar(1),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tAutoPostDetls_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tAutoPostDetls"
);

CREATE TABLE "SAM_tGLAutoPostDetls" (
    "Option" varchar(20) PRIMARY KEY,
    "Task" varchar(40),
    "GLHeadId" varchar(40),
    "Details" varchar(200),
    "Approve" varchar(1),
    "Reject" varchar(1),
    "SendtoEdit" varchar(1),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "LstModBy" varchar(40),
    "LstModDt" varchar(40),
    "LstApprvdBy" varchar(40),
    "LstApprvdDt" varchar(40)
);

CREATE TABLE "SAM_tGLAutoPostDetls_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "SAM_tGLAutoPostDetls"
);

CREATE TABLE "SAM_tGLAutoPostPrps" (
    "Task" varchar(40) NOT NULL,
    "Option" varchar(20) NOT NULL,
    "Rownum" integer NOT NULL,
    "Type" varchar(10),                        -- Dr or Cr
    "Purpose" varchar(40),
    "GLHeadId" varchar(40),
    "Details" varchar(200),
    PRIMARY KEY ("Task", "Option", "Rownum")
);

-- Business rules that ClsBRValidation checks on a menu's screen XML: the value of TblName/ColName
-- compared with RuleVal by Oprtr (=, <>, >, <, >=, <=); a failed rule gives its message.
CREATE TABLE "SAM_tBusnsRuleChk" (
    "MnuId" varchar(40) NOT NULL,
    "RuleId" integer NOT NULL,
    "TblName" varchar(100) NOT NULL,
    "ColName" varchar(100) NOT NULL,
    "Oprtr" varchar(2) NOT NULL,
    "RuleVal" varchar(200) NOT NULL DEFAULT '',
    "MsgCode" varchar(20) NOT NULL,
    "Overridable" varchar(1) NOT NULL DEFAULT 'N', -- Y: the screen may override a failure
    PRIMARY KEY ("MnuId", "RuleId")
);

-- NACH claims presented on accounts and their reversal (Status P presented, R reversed).
CREATE TABLE "NACH_tClaim" (
    "ClaimID" serial PRIMARY KEY,
    "BrID" varchar(40) NOT NULL,
    "PrdID" varchar(40) NOT NULL,
    "AcctID" varchar(40) NOT NULL,
    "TxnType" varchar(10) NOT NULL,
    "ClaimDt" date NOT NULL,
    "Amt" numeric(18, 2) NOT NULL,
    "Status" varchar(1) NOT NULL DEFAULT 'P',
    "RevBy" varchar(40),
    "RevDt" varchar(40),
    "RevRsn" varchar(200)
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('NACHTXNTYPE', 'SELECT DISTINCT "TxnType" FROM "NACH_tClaim" ORDER BY "TxnType"');

-- The certificate details of a deposit account: its marking (lien, auto-renewal, tax slabs, payee
-- bank) from the marking screen, and its receipt number and old bank fields from the
-- receipt-number screen.
CREATE TABLE "DEP_tDupCertDetl" (
    "CustID" varchar(200),
    "BrID" varchar(40) NOT NULL,
    "BrName" varchar(200),
    "PrdID" varchar(40) NOT NULL,
    "PrdName" varchar(200),
    "AcctID" varchar(40) NOT NULL,
    "CertType" varchar(200),
    "SubmissionDate" varchar(200),
    "EndDate" varchar(200),
    "CBOAutoMaturity" varchar(200),
    "Autoreneval" varchar(200),
    "Renevaltype" varchar(200),
    "leanmarking" varchar(200),
    "leanmarktype" varchar(200),
    "CBOCertType" varchar(200),
    "CBOTaxReason" varchar(200),
    "SLAB1AMTFRM" varchar(200),
    "SLAB1AMTTO" varchar(200),
    "SLAB2AMTFRM" varchar(200),
    "SLAB2AMTTO" varchar(200),
    "SLAB1PERCENT" varchar(200),
    "SLAB2PERCENT" varchar(200),
    "TXTPAYTO" varchar(200),
    "TXTIFSC" varchar(200),
    "RcptNo" varchar(200),
    "CertIssDt" varchar(200),
    "TXTold_micrno" varchar(200),
    "TXTOLD_IFICCODE" varchar(200),
    "TXTOLD_BANKNAME" varchar(200),
    "TXTOLD_IFSCACCTID" varchar(200),
    "TXTOLD_BRNAME" varchar(200),
    "Approve" varchar(1),
    "Reject" varchar(1),
    "SendtoEdit" varchar(1),
    "CrtdBy" varchar(200),
    "CrtdDt" varchar(200),
    "LstModBy" varchar(200),
    "LstModDt" varchar(200),
    "LstApprvdBy" varchar(200),
    "LstApprvdDt" varchar(200),
    PRIMARY KEY ("BrID", "PrdID", "AcctID")
);

CREATE TABLE "DEP_tDupCertDetl_H" (
    "HistPKID" serial PRIMARY KEY,
    LIKE "DEP_tDupCertDetl"
);

-- The active accounts of the user's branch (@p_BrID), for the marking and receipt-number screens.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('MARKACCT', 'SELECT "PrdID", "AcctID", "AcctName" FROM "DEP_tAcctMst" WHERE "BrID" = @p_BrID AND "Status" = ''A'' ORDER BY "PrdID", "AcctID"');

-- Upload screens: one header a posted batch; each screen's rows
-- go to a table of its own, keyed by the batch and the row's place in it. The accounts and GL heads
-- that the rows name are DEP_tAcctMst and SAM_tGLHeadMst.
CREATE TABLE "SAM_tUpldHdr" (
    "BatchNo" serial PRIMARY KEY,
    "MnuId" varchar(40) NOT NULL,
    "Purpose" varchar(40),
    "ValueDt" varchar(20),
    "FileName" varchar(400),
    "TotRows" varchar(20),
    "TotAmt" varchar(40),
    "TotDrAmt" varchar(40),
    "CrtdBy" varchar(40),
    "CrtdDt" varchar(40),
    "ApprvdBy" varchar(40),
    "ApprvdDt" varchar(40)
);

-- Bank statement rows.
CREATE TABLE "SAM_tBRSUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "REF_CHQ_NO" varchar(40) NOT NULL,
    "TxnDt" varchar(20),
    "Narration" varchar(200),
    "DrCr" varchar(1),
    "Amount" numeric(18, 2) NOT NULL,
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- Account closures, corporate accounts, interest differences, education cess, ECS and branch
-- postings: one table a screen.
CREATE TABLE "SAM_tCloseAcctUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40) NOT NULL,
    "CloseDt" varchar(20),
    "Reason" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tCorpAcctUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40) NOT NULL,
    "CorpId" varchar(40),
    "CorpName" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tDiffIntUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40) NOT NULL,
    "FromDt" varchar(20),
    "ToDt" varchar(20),
    "DrCr" varchar(1),
    "IntDiff" numeric(18, 2) NOT NULL,
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tCessUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40) NOT NULL,
    "DrCr" varchar(1),
    "Amount" numeric(18, 2) NOT NULL,
    "Narration" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tECSUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Consumercode" varchar(40) NOT NULL,
    "AcctId" varchar(40),
    "DueDt" varchar(20),
    "Amount" numeric(18, 2) NOT NULL,
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tBrPostUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "BrId" varchar(40),
    "AcctId" varchar(40),
    "GLHeadId" varchar(40),
    "Consumercode" varchar(40) NOT NULL,
    "DrCr" varchar(1),
    "Amount" numeric(18, 2) NOT NULL,
    "Narration" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- The lists of business operations (the upload purposes) and currencies that the upload and GL
-- automatic posting screens offer.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BSOPR', 'SELECT "OprtnId", "OprtnName" FROM "SAM_tBusnsOprtnMst" ORDER BY "OprtnId"'),
    ('CY', 'SELECT DISTINCT "BnkCurr" FROM "SAM_tBanksysInit" ORDER BY "BnkCurr"');

-- Upload screens: the header of a posted batch is SAM_tUpldHdr; each screen's rows go
-- to a table of its own, keyed by the batch and the row's place in it.

-- Fixed assets.
CREATE TABLE "SAM_tFAUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "AssetId" varchar(40),
    "AssetDesc" varchar(200),
    "BrId" varchar(40),
    "PurchDt" varchar(20),
    "Amount" varchar(40),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- Future markings on accounts.
CREATE TABLE "SAM_tFutMrkUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40),
    "MarkAmt" varchar(40),
    "MarkDt" varchar(20),
    "Remarks" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- Higher education postings (GL head, account, debit or credit).
CREATE TABLE "SAM_tHighEduUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40),
    "Acctid" varchar(40),
    "DrCr" varchar(1),
    "Amount" varchar(40),
    "Narration" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- LS want rows by account and branch.
CREATE TABLE "SAM_tLSWantUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40),
    "BrId" varchar(40),
    "Amount" varchar(40),
    "Remarks" varchar(200),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- MICR cheques posted to GL heads.
CREATE TABLE "SAM_tMicrUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40),
    "MicrCode" varchar(20),
    "ChqNo" varchar(20),
    "DrCr" varchar(1),
    "Amount" varchar(40),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- NHB refinance claims.
CREATE TABLE "SAM_tNHBClaimUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40),
    "ClaimAmt" varchar(40),
    "ClaimDt" varchar(20),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- NACH mandates; the UMRN is posted once.
CREATE TABLE "SAM_tNachUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Umrn" varchar(40) NOT NULL,
    "Acctid" varchar(40),
    "Amount" varchar(40),
    "DueDt" varchar(20),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

-- Uploads (rates of interest, reconciliation, refinance, service tax, sweeps, TDS, take-overs, bulk
-- and data uploads): one table a screen for the rows it posts. A batch waits in SAM_tUnAuth until
-- approved. The upload purposes each screen offers are the business operations of its menu
-- (SAM_tBusnsOprtnMst, as BSOPR), one list a screen (DATAUPLD: the bulk and data uploads).

-- Each screen's rows, keyed by the batch header SAM_tUpldHdr and the row's place in the batch.
CREATE TABLE "SAM_tROIUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Consumercode" varchar(40),
    "IntRate" numeric(9, 4),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tReconUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "TransactionDt" date,
    "BrID" varchar(40),
    "RefNo" varchar(40),
    "DrCr" varchar(1),
    "Amount" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tRefinUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Pk_Id" varchar(40),
    "AcctId" varchar(40),
    "Amount" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tSTaxUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40),
    "DrCr" varchar(1),
    "Amount" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tSweepUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40),
    "AcctId" varchar(40),
    "SweepType" varchar(1),                     -- I: sweep in, O: sweep out
    "Amount" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tTDSDepUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40),
    "AcctId" varchar(40),
    "TDSAmt" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tTDSOthUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "GLHeadId" varchar(40),
    "PartyName" varchar(200),
    "TDSAmt" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

CREATE TABLE "SAM_tTakeOverUpldDtl" (
    "BatchNo" integer NOT NULL REFERENCES "SAM_tUpldHdr",
    "RowNumber" integer NOT NULL,
    "Acctid" varchar(40),
    "FromBank" varchar(200),
    "Amount" numeric(18, 2),
    PRIMARY KEY ("BatchNo", "RowNumber")
);

INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('ROIUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_ROIUPLD'' ORDER BY "OprtnId"'),
    ('RECONUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_RECONUPLD'' ORDER BY "OprtnId"'),
    ('REFINUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_REFINUPLD'' ORDER BY "OprtnId"'),
    ('STAXUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_STAXUPLD'' ORDER BY "OprtnId"'),
    ('SWEEPUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_SWEEPUPLD'' ORDER BY "OprtnId"'),
    ('TDSDEPUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_TDSDEPUPLD'' ORDER BY "OprtnId"'),
    ('TDSOTHUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_TDSOTHUPLD'' ORDER BY "OprtnId"'),
    ('TKOVRUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_TKOVRUPLD'' ORDER BY "OprtnId"'),
    ('DATAUPLD', 'SELECT "OprtnId" AS "Purpose", "OprtnName" AS "DPurpose" FROM "SAM_tBusnsOprtnMst" WHERE "MnuId" = ''M_DATAUPLD'' ORDER BY "OprtnId"');
