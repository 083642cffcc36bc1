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

-- == issue 8 ==

-- == issue 9 ==

-- == issue 10 ==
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

-- The GL automatic posting screen's lists: business operations, and the clearing options by task.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('BSOPR', 'SELECT "OprtnId", "OprtnName" FROM "SAM_tBusnsOprtnMst" ORDER BY "OprtnId"'),
    ('CY', 'SELECT DISTINCT "Option", "Task" FROM "SAM_tGLAutoPostPrps" ORDER BY "Option", "Task"')
    ON CONFLICT ("Purpose") DO NOTHING;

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
-- receipt-number screen; and the GL heads those screens look up.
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

CREATE TABLE "GL_tGLHeadMst" (
    "GLHeadId" varchar(40) PRIMARY KEY,
    "GLHeadName" varchar(200)
);

-- The active accounts of the user's branch (@p_BrID), for the marking and receipt-number screens.
INSERT INTO "SAM_tListItem" ("Purpose", "QryText") VALUES
    ('MARKACCT', 'SELECT "PrdID", "AcctID", "AcctName" FROM "DEP_tAcctMst" WHERE "BrID" = @p_BrID AND "Status" = ''A'' ORDER BY "PrdID", "AcctID"');

-- == issue 11 ==

-- == issue 12 ==

-- == issue 13 ==
