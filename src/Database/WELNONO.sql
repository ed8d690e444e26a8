-- WELNONO database for SQLite: the tables the screens use and the configuration rows they need.
-- Create a database with:  sqlite3 WELNONO.db < src/Database/WELNONO.sql
PRAGMA journal_mode = WAL;

-- Framework ---------------------------------------------------------------------------------

-- Menu settings: AuthReq 'Y' when a checker must approve the menu's changes, HistReq 'Y' when the
-- screen keeps history, PrdID the insurance product that the menu works on.
CREATE TABLE SYS_tMenu (
    MnuId   TEXT PRIMARY KEY,
    ScrId   TEXT,
    AuthReq TEXT NOT NULL DEFAULT 'N',
    HistReq TEXT NOT NULL DEFAULT 'N',
    PrdID   TEXT
);

-- Message texts by id and language; "|" marks where a value goes.
CREATE TABLE SYS_tMessage (
    MsgId   TEXT NOT NULL COLLATE NOCASE,
    Lang    TEXT NOT NULL COLLATE NOCASE,
    MsgText TEXT NOT NULL,
    PRIMARY KEY (MsgId, Lang)
);

-- List queries by purpose; parameters are named as the screen names them (@p_MnuID, @p_BrID).
CREATE TABLE SYS_tListDef (
    Purpose TEXT PRIMARY KEY,
    SqlText TEXT NOT NULL
);

-- Number sequences by purpose and branch ('' for all branches).
CREATE TABLE SYS_tSequence (
    Purpose   TEXT NOT NULL,
    BrId      TEXT NOT NULL DEFAULT '',
    NextValue INTEGER NOT NULL,
    PRIMARY KEY (Purpose, BrId)
);

-- Changes waiting for a checker, one per menu, key and branch: Status 'P' pending, 'R' rejected.
CREATE TABLE SYS_tUnAuth (
    UnAuthID INTEGER PRIMARY KEY AUTOINCREMENT,
    MnuId    TEXT NOT NULL,
    KeyVal   TEXT NOT NULL,
    BrId     TEXT NOT NULL DEFAULT '',
    Descr    TEXT,
    XmlStr   TEXT,
    Status   TEXT NOT NULL DEFAULT 'P',
    CrtdBy   TEXT,
    CrtdDt   TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    UNIQUE (MnuId, KeyVal, BrId)
);

-- Drafts of screens; DraftID is the HDU_PK_ID that opens one.
CREATE TABLE SYS_tDraft (
    DraftID    INTEGER PRIMARY KEY AUTOINCREMENT,
    MnuId      TEXT,
    KeyVal     TEXT,
    BrId       TEXT,
    Descr      TEXT,
    relatedata TEXT,
    CrtdBy     TEXT,
    CrtdDt     TEXT,
    LstModBy   TEXT,
    LstModDt   TEXT
);

-- Addresses by purpose (CUS customer, NOM nominee, ...), owner ID and sub ID.
CREATE TABLE SAM_tAddDetl (
    PURPOSE     TEXT NOT NULL COLLATE NOCASE,
    ID          TEXT NOT NULL,
    SUBID       TEXT NOT NULL,
    STATUS      TEXT,
    ADDR1       TEXT,
    ADDR2       TEXT,
    CITY        TEXT,
    PINCODE     TEXT,
    PHONE       TEXT,
    APPROVE     TEXT,
    REJECT      TEXT,
    SENDTOEDIT  TEXT,
    LSTAPPRVDBY TEXT,
    LSTAPPRVDDT TEXT,
    CRTDBY      TEXT,
    CRTDDT      TEXT,
    LSTMODBY    TEXT,
    LSTMODDT    TEXT,
    PRIMARY KEY (PURPOSE, ID, SUBID)
);

-- Customers, by branch and customer ID; their addresses are SAM_tAddDetl rows of purpose CUS.
CREATE TABLE SAM_tCusMst (
    CusBrID TEXT NOT NULL,
    CusID   TEXT NOT NULL,
    Title   TEXT,
    Initial TEXT,
    LName   TEXT,
    PRIMARY KEY (CusBrID, CusID)
);

-- Every saved version of an address.
CREATE TABLE SAM_tAddDetl_H (
    HistID      INTEGER PRIMARY KEY AUTOINCREMENT,
    PURPOSE     TEXT NOT NULL COLLATE NOCASE,
    ID          TEXT NOT NULL,
    SUBID       TEXT NOT NULL,
    STATUS      TEXT,
    ADDR1       TEXT,
    ADDR2       TEXT,
    CITY        TEXT,
    PINCODE     TEXT,
    PHONE       TEXT,
    APPROVE     TEXT,
    REJECT      TEXT,
    SENDTOEDIT  TEXT,
    LSTAPPRVDBY TEXT,
    LSTAPPRVDDT TEXT,
    CRTDBY      TEXT,
    CRTDDT      TEXT,
    LSTMODBY    TEXT,
    LSTMODDT    TEXT
);

INSERT INTO SYS_tMessage (MsgId, Lang, MsgText) VALUES
    ('P001', 'en-US', 'Record modified successfully'),
    ('P002', 'en-US', 'Record deleted successfully'),
    ('P003', 'en-US', 'Record approved successfully'),
    ('P004', 'en-US', 'Record rejected successfully'),
    ('P005', 'en-US', 'Draft saved successfully'),
    ('P006', 'en-US', 'Record saved successfully'),
    ('P007', 'en-US', 'The change cannot be approved by the user who made it'),
    ('P008', 'en-US', 'The change was rejected and cannot be approved'),
    ('P009', 'en-US', 'The pending change was already checked and rejected'),
    ('P010', 'en-US', '| was taken meanwhile; the record is saved under a new |'),
    ('P014', 'en-US', 'No pending change to approve'),
    ('P019', 'en-US', 'Record not found'),
    ('P020', 'en-US', 'Record saved and approved'),
    ('P026', 'en-US', 'Draft could not be saved'),
    ('P027', 'en-US', 'Draft could not be deleted'),
    ('V002', 'en-US', '| is invalid'),
    ('V017', 'en-US', 'No draft, pending change or history entry to open'),
    ('V023', 'en-US', '| is already an agent'),
    ('V025', 'en-US', '| not found'),
    ('V040', 'en-US', 'The record was changed by another user'),
    ('V072', 'en-US', '| differs from the session''s |'),
    ('V099', 'en-US', 'Record cannot be deleted while it is approved or sent for edit'),
    ('V269', 'en-US', 'Policy details not found'),
    ('E001', 'en-US', 'The operation failed'),
    ('E002', 'en-US', 'A pending change for this record exists already'),
    ('E014', 'en-US', 'Approval failed'),
    ('Err004', 'en-US', 'Draft could not be saved'),
    ('Err006', 'en-US', 'Rejection failed'),
    ('Err007', 'en-US', 'Draft could not be deleted'),
    ('Err008', 'en-US', 'Address could not be saved'),
    ('Err009', 'en-US', 'The change could not be queued for a checker'),
    ('Err014', 'en-US', 'Approval failed');

-- Target entry (OM_INSTargetEnt) ---------------------------------------------------------------

CREATE TABLE INS_tTargetEnt (
    BrID        TEXT NOT NULL,
    TargetID    TEXT NOT NULL,
    BusnsDt     TEXT,
    Month       TEXT,
    Year        TEXT,
    CusID       TEXT,
    TargetAmt   TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    Approve     TEXT,
    Deleted     TEXT,
    Reject      TEXT,
    SendToEdit  TEXT,
    RVersion    TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    ApprvdBy    TEXT,
    ApprvdDt    TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    PRIMARY KEY (BrID, TargetID)
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq) VALUES ('INSTGT', 'OM_INSTargetEnt', 'N');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSTGT',
    'SELECT TargetID, Month, Year, TargetAmt FROM INS_tTargetEnt WHERE BrID = @p_BrID ORDER BY CAST(TargetID AS INTEGER)');

-- Agent master (OM_AgentEntity) ----------------------------------------------------------------

-- Branches; the branch of a new agent or policy plan must be one of them.
CREATE TABLE SAM_tBrMst (
    BrID   TEXT PRIMARY KEY,
    BrName TEXT
);

-- Agents by branch and AgentID (from the AGENTID sequence, one for all branches); a customer of
-- the branch (SAM_tCusMst) is agent at most once.
CREATE TABLE INS_tAgentEnt (
    BrId        TEXT NOT NULL,
    AgentID     TEXT NOT NULL,
    CusID       TEXT NOT NULL,
    AgentLName  TEXT,
    Approve     TEXT,
    Reject      TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    PRIMARY KEY (BrId, AgentID),
    UNIQUE (BrId, CusID)
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq) VALUES ('INSAGT', 'OM_AgentEntity', 'N');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSAGT',
    'SELECT AgentID, BrId, CusID, AgentLName FROM INS_tAgentEnt ORDER BY BrId, CAST(AgentID AS INTEGER)');

-- Insurance instance entry (OM_INSInstanceEnt) -------------------------------------------------

-- Insured accounts, keyed by branch, product and account; account numbers run per product and
-- branch (sequence purpose = PrdID).
CREATE TABLE INS_tInstEnt (
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    AcctID      TEXT NOT NULL,
    CusBrID     TEXT,
    CusID       TEXT,
    AcctLName   TEXT,
    InsStDt     TEXT,
    AccStatus   TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    Approve     TEXT,
    Deleted     TEXT,
    Reject      TEXT,
    SendToEdit  TEXT,
    RVersion    TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    ApprvdBy    TEXT,
    ApprvdDt    TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID)
);

-- Nominees (numbers from sequence purpose NOM, one for all branches); their addresses are
-- SAM_tAddDetl rows of purpose NOM.
CREATE TABLE DEP_tApplntNomneeDetl (
    NominID         TEXT PRIMARY KEY,
    BrId_SAM_tBrMst TEXT,
    Title           TEXT,
    Initial         TEXT,
    ApplnLName      TEXT
);

-- The nominees of each account.
CREATE TABLE DEP_tAcctNominLnk (
    BrID    TEXT NOT NULL,
    PrdID   TEXT NOT NULL,
    AcctID  TEXT NOT NULL,
    NominID TEXT NOT NULL,
    PRIMARY KEY (BrID, PrdID, AcctID, NominID)
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq) VALUES ('INSINST', 'OM_INSInstanceEnt', 'N');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSINST',
    'SELECT AcctID, CusID, AcctLName FROM INS_tInstEnt WHERE BrID = @p_BrID AND PrdID = (SELECT PrdID FROM SYS_tMenu WHERE MnuId = @p_MnuID) ORDER BY CAST(AcctID AS INTEGER)');

-- Policy plan (OM_INSPolcyPlan) ---------------------------------------------------------------

-- The products and GL heads that a plan names.
CREATE TABLE INS_tPrdMst (
    PrdID   TEXT PRIMARY KEY,
    PrdName TEXT
);

CREATE TABLE SAM_tGLHead (
    GLHeadId   TEXT PRIMARY KEY,
    GLHeadName TEXT
);

-- Policy plans, PolicyID from the POLCYPLN sequence; the arrears and premium collection screens
-- look a plan up by branch, product and GL head. SendToEdit: 'Y' a change waits for a checker,
-- 'R' it was rejected, 'N' none.
CREATE TABLE INS_tPolicyPlanEnt (
    PolicyID    TEXT PRIMARY KEY,
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    GLHeadId    TEXT,
    PolicyNo    TEXT,
    PolicyDescr TEXT,
    SumAssured  TEXT,
    PremAmount  TEXT,
    PremFreq    TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

-- Every saved version of a plan, when the menu keeps history.
CREATE TABLE INS_tPolicyPlanEnt_H (
    HistID      INTEGER PRIMARY KEY AUTOINCREMENT,
    PolicyID    TEXT NOT NULL,
    BrID        TEXT,
    PrdID       TEXT,
    GLHeadId    TEXT,
    PolicyNo    TEXT,
    PolicyDescr TEXT,
    SumAssured  TEXT,
    PremAmount  TEXT,
    PremFreq    TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq, HistReq) VALUES ('INSPLN', 'OM_INSPolcyPlan', 'N', 'Y');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSPLN',
    'SELECT PolicyID, PolicyNo, PolicyDescr, PrdID FROM INS_tPolicyPlanEnt WHERE BrID = @p_BrID ORDER BY CAST(PolicyID AS INTEGER)');

INSERT INTO SYS_tMessage (MsgId, Lang, MsgText) VALUES
    ('V110', 'en-US', '| | already exists'),
    ('V111', 'en-US', 'This |, | and | are in plan | already');

-- Premium collection (OM_INSPremColnDetls) -----------------------------------------------------

-- Premiums collected, one a day for a branch, product and GL head; PolicyNo is the plan's
-- (INS_tPolicyPlanEnt) of the same branch, product and GL head. SendToEdit: 'Y' a change waits
-- for a checker, 'R' it was rejected, 'N' none.
CREATE TABLE INS_tPremCollDet (
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    GLHeadId    TEXT NOT NULL,
    BusnsDt     TEXT NOT NULL,
    PolicyNo    TEXT,
    ReceiptNo   TEXT,
    DueDt       TEXT,
    CollAmt     TEXT,
    LateFee     TEXT,
    PayMode     TEXT,
    InstrNo     TEXT,
    InstrDt     TEXT,
    Remarks     TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, GLHeadId, BusnsDt)
);

-- Every saved version of a collection, when the menu keeps history.
CREATE TABLE INS_tPremCollDet_H (
    HistID      INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    GLHeadId    TEXT NOT NULL,
    BusnsDt     TEXT NOT NULL,
    PolicyNo    TEXT,
    ReceiptNo   TEXT,
    DueDt       TEXT,
    CollAmt     TEXT,
    LateFee     TEXT,
    PayMode     TEXT,
    InstrNo     TEXT,
    InstrDt     TEXT,
    Remarks     TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

-- A new collection starts with the menu's PrdID; set it to the product the menu collects for.
INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq, HistReq) VALUES ('INSPRM', 'OM_INSPremColnDetls', 'N', 'Y');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSPRM',
    'SELECT BrID, PrdID, GLHeadId, BusnsDt, PolicyNo, CollAmt FROM INS_tPremCollDet WHERE BrID = @p_BrID ORDER BY BusnsDt, PrdID, GLHeadId');

-- Arrears details (OM_INSArrearsDetls) ---------------------------------------------------------

-- Premium arrears of an insured account (INS_tInstEnt) under a policy reference, keyed by
-- branch, product, account and RefPolID; PolicyNo is the plan's (INS_tPolicyPlanEnt) of the
-- account's branch and product. SendToEdit: 'Y' a change waits for a checker, 'R' it was
-- rejected, 'N' none.
CREATE TABLE INS_tArrearDetails (
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    AcctID      TEXT NOT NULL,
    RefPolID    TEXT NOT NULL,
    GLHeadId    TEXT,
    PolicyNo    TEXT,
    OverDueAmt  TEXT,
    PendAmt     TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID, RefPolID)
);

-- Every saved version of an entry, when the menu keeps history.
CREATE TABLE INS_tArrearDetails_H (
    HistID      INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    AcctID      TEXT NOT NULL,
    RefPolID    TEXT NOT NULL,
    GLHeadId    TEXT,
    PolicyNo    TEXT,
    OverDueAmt  TEXT,
    PendAmt     TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq, HistReq) VALUES ('INSARR', 'OM_INSArrearsDetls', 'N', 'Y');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSARR',
    'SELECT AcctID, RefPolID, PolicyNo, OverDueAmt, PendAmt FROM INS_tArrearDetails WHERE BrID = @p_BrID AND PrdID = (SELECT PrdID FROM SYS_tMenu WHERE MnuId = @p_MnuID) ORDER BY CAST(AcctID AS INTEGER), RefPolID');

-- Claim details (OM_ClaimDetls) ---------------------------------------------------------------

-- Claims on insured accounts (INS_tInstEnt), ClaimID from the CLAIM sequence (one for all
-- branches). Approve 'Y' once approved; SendToEdit 'Y' while a change waits for a checker; Reject
-- 'Y' when the checker rejected it.
CREATE TABLE INS_tClaimDetails (
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    ClaimID     TEXT NOT NULL,
    AcctID      TEXT,
    ClaimDt     TEXT,
    Approve     TEXT,
    Reject      TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, ClaimID)
);

-- The approved versions of a claim that later approvals replaced; HistID is the HDU_PK_ID that
-- opens one.
CREATE TABLE INS_tClaimDetails_H (
    HistID      INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    ClaimID     TEXT NOT NULL,
    AcctID      TEXT,
    ClaimDt     TEXT,
    Approve     TEXT,
    Reject      TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq) VALUES ('INSCLM', 'OM_ClaimDetls', 'N');

-- Commission details (OM_CommsnDetls) ------------------------------------------------------------

-- Insurance companies; a commission entry names one of them.
CREATE TABLE INS_tInsCmpMst (
    InsCmpID   TEXT PRIMARY KEY,
    InsCmpName TEXT
);

-- Commission entries, one per branch, product, business date and insurance company; Code is the
-- entry's code as the screen gives it, DBrID the branch as shown.
CREATE TABLE INS_tCommDetails (
    BrID        TEXT NOT NULL,
    PrdID       TEXT NOT NULL,
    BusnsDt     TEXT NOT NULL,
    InsCmpID    TEXT NOT NULL,
    DBrID       TEXT,
    AcctID      TEXT,
    Code        TEXT,
    Approve     TEXT,
    Reject      TEXT,
    SendToEdit  TEXT,
    CrtdBy      TEXT,
    CrtdDt      TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, BusnsDt, InsCmpID)
);

-- The commission slabs of an entry (the grid GrdCommsn_GrdXml), by row number SlNo: a period
-- from LYears/LMon/LDay to UYears/UMon/UDay, an amount band LAmt to UAmt and the percentages.
CREATE TABLE INS_tCommSlab (
    BrID     TEXT NOT NULL,
    PrdID    TEXT NOT NULL,
    BusnsDt  TEXT NOT NULL,
    InsCmpID TEXT NOT NULL,
    SlNo     TEXT NOT NULL,
    LYears   TEXT,
    LMon     TEXT,
    LDay     TEXT,
    UYears   TEXT,
    UMon     TEXT,
    UDay     TEXT,
    LAmt     TEXT,
    UAmt     TEXT,
    LPer     TEXT,
    UPer     TEXT,
    PRIMARY KEY (BrID, PrdID, BusnsDt, InsCmpID, SlNo)
);

-- Every stored version of an entry (HistID is the HDU_PK_ID of a history view) and its slabs.
CREATE TABLE INS_tCommDetails_H (
    HistID      INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID        TEXT,
    PrdID       TEXT,
    BusnsDt     TEXT,
    InsCmpID    TEXT,
    DBrID       TEXT,
    AcctID      TEXT,
    Code        TEXT,
    Approve     TEXT,
    SendToEdit  TEXT,
    LstModBy    TEXT,
    LstModDt    TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

CREATE TABLE INS_tCommSlab_H (
    HistID INTEGER NOT NULL,
    SlNo   TEXT NOT NULL,
    LYears TEXT,
    LMon   TEXT,
    LDay   TEXT,
    UYears TEXT,
    UMon   TEXT,
    UDay   TEXT,
    LAmt   TEXT,
    UAmt   TEXT,
    LPer   TEXT,
    UPer   TEXT,
    PRIMARY KEY (HistID, SlNo)
);

INSERT INTO SYS_tMenu (MnuId, ScrId, AuthReq) VALUES ('INSCOMM', 'OM_CommsnDetls', 'N');

INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('INSCOMM',
    'SELECT BrID, PrdID, BusnsDt, InsCmpID, Code, DBrID FROM INS_tCommDetails ORDER BY BrID, BusnsDt, InsCmpID');

INSERT INTO SYS_tMessage (MsgId, Lang, MsgText) VALUES
    ('V318', 'en-US', 'A commission entry for | on | exists already');
