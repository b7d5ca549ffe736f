-- Schema of the cashier module (PostgreSQL). Dates are kept as text (yyyy-mm-dd), as the screens send them.

-- Branches and their currency.
CREATE TABLE CSH_tBranch (
    BrID        varchar(10)  PRIMARY KEY,
    BrName      varchar(100) NOT NULL,
    CyID        varchar(5)   NOT NULL
);

-- Whether denominations are asked for, under a setting key ("1" the module, else an operation id).
CREATE TABLE CSH_tDenmReq (
    ReqID       varchar(20)  PRIMARY KEY,
    IsDenmReq   char(1)      NOT NULL
);

-- General accounts by type ("VLT" the branch vault).
CREATE TABLE CSH_tGenAcct (
    AcctType    varchar(5)   PRIMARY KEY,
    AcctID      varchar(30)  NOT NULL
);

-- Cashier master.
CREATE TABLE CSH_tCashierEntity (
    BrID        varchar(10)  NOT NULL,
    CashierID   varchar(20)  NOT NULL,
    CashierName varchar(100),
    PrdID       varchar(20),
    AcctID      varchar(30),
    CyID        varchar(5),
    AuthYN      char(1)      NOT NULL DEFAULT 'N',
    CrtdBy      varchar(20),
    CrtdDt      varchar(30),
    LstModBy    varchar(20),
    LstModDt    varchar(30),
    PRIMARY KEY (BrID, CashierID)
);

-- Cash details: a cashier's cash records of a day under an instrument group ("TCSH" the cash counter).
CREATE TABLE CSH_tCshDetl (
    CshDetlID   serial       PRIMARY KEY,
    BrID        varchar(10)  NOT NULL,
    BusnDt      varchar(10)  NOT NULL,
    CshrID      varchar(20)  NOT NULL,
    InsGrpID    varchar(20)  NOT NULL,
    RecType     varchar(10)  NOT NULL,
    Status      char(1)      NOT NULL DEFAULT 'O',
    CrtdDt      varchar(30)
);

-- Denominations: DenomType "CSH" under an instrument group, "VLT" under the vault account.
CREATE TABLE CSH_tDenomDetl (
    DenomDetlID serial        PRIMARY KEY,
    DenomType   varchar(5)    NOT NULL,
    RefID       varchar(30)   NOT NULL,
    BrID        varchar(10)   NOT NULL,
    BusnDt      varchar(10)   NOT NULL,
    CyID        varchar(5)    NOT NULL,
    Denom       numeric(18,2) NOT NULL,
    RecdCnt     integer       NOT NULL DEFAULT 0,
    RecdAmt     numeric(18,2) NOT NULL DEFAULT 0,
    IssdCnt     integer       NOT NULL DEFAULT 0,
    IssdAmt     numeric(18,2) NOT NULL DEFAULT 0,
    CrtdBy      varchar(20),
    CrtdDt      varchar(30)
);

-- The vault's status of a day ("O" open, "C" closed) and its history (HDU_PK_ID the history key).
CREATE TABLE CSH_tVaultDetls (
    BrID        varchar(10)  NOT NULL,
    BusnsDt     varchar(10)  NOT NULL,
    Status      char(1)      NOT NULL,
    CrtdBy      varchar(20),
    CrtdDt      varchar(30),
    LstModBy    varchar(20),
    LstModDt    varchar(30),
    LstApprvdBy varchar(20),
    LstApprvdDt varchar(30),
    Approve     char(1),
    Reject      char(1),
    SendToEdit  char(1),
    PRIMARY KEY (BrID, BusnsDt)
);
CREATE TABLE CSH_tVaultDetls_His (
    HDU_PK_ID   serial       PRIMARY KEY,
    LIKE CSH_tVaultDetls
);

-- Framework: menus whose entries need a second person's authorization.
CREATE TABLE FRW_tScrApprv (
    MnuID       varchar(20)  PRIMARY KEY,
    ApprvReq    char(1)      NOT NULL
);

-- Framework: entries waiting for authorization, the screen XML under menu, key and branch.
CREATE TABLE FRW_tUnAuth (
    HDU_PK_ID   serial       PRIMARY KEY,
    MnuID       varchar(20)  NOT NULL,
    ScrKey      varchar(200) NOT NULL,
    BrID        varchar(10)  NOT NULL,
    RecStat     varchar(5),
    ScrXml      text         NOT NULL,
    CrtdBy      varchar(20),
    CrtdDt      varchar(30)
);

-- Cashier master: approval state and its history (HDU_PK_ID the history key).
ALTER TABLE CSH_tCashierEntity
    ADD COLUMN SendToEdit  char(1),
    ADD COLUMN Approve     char(1),
    ADD COLUMN Reject      char(1),
    ADD COLUMN RecStat     char(1),
    ADD COLUMN LstApprvdBy varchar(20),
    ADD COLUMN LstApprvdDt varchar(30);
CREATE TABLE CSH_tCashierEntity_His (
    HDU_PK_ID   serial       PRIMARY KEY,
    LIKE CSH_tCashierEntity
);

-- A cashier's cash balance, opened when the cashier is approved.
CREATE TABLE CSH_tCshBaln (
    BrID        varchar(10)   NOT NULL,
    PrdID       varchar(20),
    AcctID      varchar(30)   NOT NULL,
    OpenDt      varchar(10),
    Baln        numeric(18,2) NOT NULL DEFAULT 0,
    CrtdBy      varchar(20),
    PRIMARY KEY (BrID, AcctID)
);

-- Framework: drafts of screens, the screen XML under menu, key and branch.
CREATE TABLE FRW_tDraft (
    HDU_PK_ID   serial       PRIMARY KEY,
    MnuID       varchar(20)  NOT NULL,
    ScrKey      varchar(200) NOT NULL,
    BrID        varchar(10)  NOT NULL,
    DraftXml    text         NOT NULL,
    CrtdBy      varchar(20),
    CrtdDt      varchar(30)
);

-- Dates some screens send as dd-mm-yyyy, read as the yyyy-mm-dd they are kept in.
CREATE FUNCTION CSH_fDt(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 ~ '^\d{2}-\d{2}-\d{4}$' THEN substr($1, 7, 4) || '-' || substr($1, 4, 2) || '-' || substr($1, 1, 2) ELSE $1 END
$$;

-- Operations the cashier menus offer: product, type (RECEIPTS, PAYMENTS, CLOSURE, OPENING), the
-- settlement head whose charges apply, and flags: dues shown, cash exchange, recurring deposit
-- (penalties apply), amount entered straight after the account.
CREATE TABLE SAM_tOprtn (
    OprtnID      varchar(20)  PRIMARY KEY,
    OprtnName    varchar(100) NOT NULL,
    MnuID        varchar(20)  NOT NULL,
    PrdID        varchar(20),
    OprtnType    varchar(20),
    SetlmntID    varchar(20),
    ShowApprop   char(1)      NOT NULL DEFAULT 'N',
    CshExBO      char(1)      NOT NULL DEFAULT 'N',
    IsRD         char(1)      NOT NULL DEFAULT 'N',
    EntryAllowed char(1)      NOT NULL DEFAULT 'N'
);

-- The GL heads an operation posts to; MainHead 'Y' the one an amount goes to first.
CREATE TABLE SAM_tOprtnOptn (
    OprtnID      varchar(20)  NOT NULL,
    GLHeadName   varchar(30)  NOT NULL,
    MainHead     char(1)      NOT NULL DEFAULT 'N',
    SlNo         integer      NOT NULL DEFAULT 1,
    PRIMARY KEY (OprtnID, GLHeadName)
);

-- Customer accounts ("O" open, else not operative).
CREATE TABLE SAM_tAcct (
    BrID         varchar(10)  NOT NULL,
    PrdID        varchar(20)  NOT NULL,
    AcctID       varchar(30)  NOT NULL,
    AcctName     varchar(100) NOT NULL,
    CusID        varchar(20),
    Status       char(1)      NOT NULL DEFAULT 'O',
    OpenDt       varchar(10),
    PRIMARY KEY (BrID, PrdID, AcctID)
);

-- What an account owes by option type and GL head, earlier and current, due and still pending.
CREATE TABLE SAM_tAcctDues (
    BrID           varchar(10)   NOT NULL,
    PrdID          varchar(20)   NOT NULL,
    AcctID         varchar(30)   NOT NULL,
    OptnTypeID     varchar(5)    NOT NULL,
    GLHeadName     varchar(30)   NOT NULL,
    MainHead       char(1)       NOT NULL DEFAULT 'N',
    PrevDueAmt     numeric(18,2) NOT NULL DEFAULT 0,
    PrevPendingAmt numeric(18,2) NOT NULL DEFAULT 0,
    CurrDueAmt     numeric(18,2) NOT NULL DEFAULT 0,
    CurrPendingAmt numeric(18,2) NOT NULL DEFAULT 0
);

-- Penal amounts of recurring deposit accounts, by option type.
CREATE TABLE DEP_tPenalAmt (
    BrID           varchar(10)   NOT NULL,
    PrdID          varchar(20)   NOT NULL,
    AcctID         varchar(30)   NOT NULL,
    OptnTypeID     varchar(5)    NOT NULL,
    OverDueAmt     numeric(18,2) NOT NULL DEFAULT 0,
    PendAmt        numeric(18,2) NOT NULL DEFAULT 0,
    CurrDueAmt     numeric(18,2) NOT NULL DEFAULT 0,
    CurrPendingAmt numeric(18,2) NOT NULL DEFAULT 0,
    PrevDueAmt     numeric(18,2) NOT NULL DEFAULT 0,
    PrevPendingAmt numeric(18,2) NOT NULL DEFAULT 0
);

-- Charges of a product under a settlement head: Amt for every CalcDays days the account has been
-- open (CalcDays 0 a flat charge), owed under the option type.
CREATE TABLE SAM_tPrdChrg (
    PrdChrgID    varchar(20)   PRIMARY KEY,
    PrdID        varchar(20)   NOT NULL,
    SetlmntID    varchar(20)   NOT NULL,
    OptnTypeID   varchar(5)    NOT NULL,
    Amt          numeric(18,2) NOT NULL,
    CalcDays     integer       NOT NULL DEFAULT 0
);

-- Where an overpaid option of an operation is reversed to (closures).
CREATE TABLE SAM_tXsIntRev (
    OprtnID      varchar(20)  NOT NULL,
    OptnTypeID   varchar(5)   NOT NULL,
    PrdID        varchar(20)  NOT NULL,
    AOprtnID     varchar(20),
    TxnProduct   varchar(20),
    TxnACNo      varchar(30),
    SetlmntID    varchar(20),
    HeadName     varchar(50),
    GLHeadGrp    varchar(20),
    VchType      varchar(10),
    GLType       varchar(10),
    GLHead       varchar(30),
    AutoCr       char(1),
    IDHID        varchar(20),
    PRIMARY KEY (OprtnID, OptnTypeID, PrdID)
);

-- Users who may confirm a cash opening or closure, with the SHA-256 of their password (hex).
CREATE TABLE SAM_tUser (
    UsrID        varchar(20)  PRIMARY KEY,
    PwdHash      char(64)     NOT NULL
);

-- Instrument ledger: a line an account and GL head of each item of an entry. An entry is the
-- instrument group (InsGrpID) of a branch and day; Status "U" waits for authorization, "A" posted,
-- "R" rejected. LedgerType "CSH" the cash counter, "VAULT" cash between vault and cashier.
CREATE TABLE CSH_tInstLdgr (
    PK_ID        serial        PRIMARY KEY,
    OprBrID      varchar(10)   NOT NULL,
    BusnDt       varchar(10)   NOT NULL,
    InsGrpID     integer       NOT NULL,
    InsGrpSlNo   integer       NOT NULL,
    TxnID        integer,
    LedgerType   varchar(10)   NOT NULL,
    OprID        varchar(20)   NOT NULL,
    CshrID       varchar(20),
    BrID         varchar(10),
    PrdID        varchar(20),
    AcctID       varchar(30),
    TxnBrID      varchar(10),
    TxnPrdID     varchar(20),
    TxnAcctNo    varchar(30),
    CyID         varchar(5),
    GLHeadName   varchar(30),
    TxnAmt       numeric(18,2) NOT NULL,
    HeadName     varchar(50),
    SetGLHeadID  varchar(20),
    AOprtnID     varchar(20),
    TxnJVNo      varchar(20),
    InstrNo      varchar(20),
    InstrDt      varchar(10),
    DrawnBnk     varchar(50),
    DrawnBr      varchar(50),
    GLHeadIdCD   varchar(10),
    GLHead       varchar(30),
    ValueDt      varchar(10),
    AvailDt      varchar(10),
    Narration    varchar(200),
    IDHID        varchar(20),
    AutoCr       varchar(5),
    Purpose      varchar(20),
    GLHeadGrp    varchar(20),
    VchType      varchar(10),
    IsIDH        varchar(5),
    TokenNo      integer       NOT NULL DEFAULT 0,
    TmpVch       varchar(5),
    Status       char(1)       NOT NULL DEFAULT 'U',
    SendToEdit   char(1),
    CrtdBy       varchar(20),
    CrtdDt       varchar(30),
    LstModBy     varchar(20),
    LstModDt     varchar(30),
    LstApprvdBy  varchar(20),
    LstApprvdDt  varchar(30)
);
CREATE TABLE CSH_tInstLdgr_His (
    HisID        serial        PRIMARY KEY,
    LIKE CSH_tInstLdgr
);

-- Framework: operations whose entries need a second person's authorization, and the entries
-- (instrument groups) waiting for it.
CREATE TABLE FRW_tTxnApprv (
    OprtnID      varchar(20)  PRIMARY KEY,
    ApprvReq     char(1)      NOT NULL
);
CREATE TABLE FRW_tUnAuthTxn (
    HDU_PK_ID    serial       PRIMARY KEY,
    ScrID        varchar(20)  NOT NULL,
    OprtnID      varchar(200) NOT NULL,
    BrID         varchar(10)  NOT NULL,
    InsGrpID     varchar(20)  NOT NULL,
    BusnDt       varchar(10)  NOT NULL,
    TxnSrc       varchar(20),
    CrtdBy       varchar(20),
    CrtdDt       varchar(30)
);

-- The instrument groups whose cash denominations a group stands for: itself and, when it is a
-- cashier's cash counter (TCSH) of the day, every posted counter entry of that cashier and day.
CREATE FUNCTION CSH_fCounterGrps(text, text, text) RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT $1 UNION
    SELECT l.InsGrpID::text FROM CSH_tCshDetl c JOIN CSH_tInstLdgr l ON l.CshrID = c.CshrID AND l.OprBrID = c.BrID AND l.BusnDt = c.BusnDt
    WHERE c.InsGrpID = $1 AND c.BrID = $2 AND c.BusnDt = CSH_fDt($3) AND c.RecType = 'TCSH' AND l.LedgerType = 'CSH' AND l.Status = 'A'
$$;
