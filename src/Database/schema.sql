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
    "BrName" varchar(200)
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

-- List purposes of the issue's screens.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BUSNSRULE', 'SELECT "BRuleId", "BRuleDesc" FROM "FRW_tBusnsRulesEnt" WHERE "Approve" = ''Y'' ORDER BY "BRuleId"'),
    ('GLHEAD', 'SELECT "GLHeadId", "HeadName", "CyId" FROM "SAM_tGLHeadMst" ORDER BY "GLHeadId"');

-- == issue 8 ==

-- == issue 9 ==

-- == issue 10 ==

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
