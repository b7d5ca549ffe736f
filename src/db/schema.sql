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
