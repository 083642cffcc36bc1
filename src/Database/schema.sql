-- WELNONO database (PostgreSQL). Tables and columns take the names the screens' DataSets use,
-- quoted to keep their case. Every screen value is text.

-- Framework: menus, the unauthorised (maker/checker) store, drafts, sequences, list items.
CREATE TABLE "SAM_tMenu" (
    "MnuId" varchar(40) PRIMARY KEY,
    "MnuName" varchar(200),
    "ApprvLvls" integer NOT NULL DEFAULT 0,     -- approvals a change needs; 0: none
    "IsHistory" varchar(1) NOT NULL DEFAULT 'N' -- Y: the menu keeps its records' history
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
    -- issue 7, the sequence creator: the first value and the record status of a defined
    -- sequence; a sequence that GetNextValue creates by itself counts as approved.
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
    "ScrName" varchar(200)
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
    "MnuId" varchar(40)
);

CREATE TABLE "SAM_tBusnsOprtnDetls" (
    "OprtnId" varchar(40) NOT NULL REFERENCES "SAM_tBusnsOprtnMst",
    "HeadName" varchar(100) NOT NULL,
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

-- == issue 5 ==

-- == issue 6 ==

-- == issue 7 ==
-- GL heads that the product links and the other issue 7 screens look up.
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

-- List purposes of the issue's screens.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BUSNSRULE', 'SELECT "BRuleId", "BRuleDesc" FROM "FRW_tBusnsRulesEnt" WHERE "Approve" = ''Y'' ORDER BY "BRuleId"'),
    ('GLHEAD', 'SELECT "GLHeadId", "HeadName", "CyId" FROM "SAM_tGLHeadMst" ORDER BY "GLHeadId"');

-- == issue 8 ==

-- == issue 9 ==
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

-- == issue 10 ==

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
