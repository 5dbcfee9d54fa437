-- The database of WELNONO, applied by the start when the database is new.

-- Framework: the approval queue, the menus that need no approval, drafts, number sequences and
-- the items of the drop-down lists.
CREATE TABLE IF NOT EXISTS TT_tUnAuth (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    MnuID TEXT NOT NULL, KeyVal TEXT NOT NULL, BrID TEXT NOT NULL, DispFld TEXT,
    CrtdBy TEXT, CrtdDt TEXT, XMLData TEXT, ApprvdBy TEXT, ApprvdDt TEXT,
    UNIQUE (MnuID, KeyVal, BrID));
CREATE TABLE IF NOT EXISTS TT_tMenuApprv (MnuID TEXT PRIMARY KEY, ApprvReq TEXT NOT NULL DEFAULT 'Y');
CREATE TABLE IF NOT EXISTS TT_tDraft (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    ScrID TEXT, KeyVal TEXT, BrID TEXT, DispFld TEXT, XMLData TEXT, CrtdBy TEXT, CrtdDt TEXT);
CREATE TABLE IF NOT EXISTS TT_tSequence (
    Purpose TEXT NOT NULL, BrID TEXT NOT NULL DEFAULT '', CurVal INTEGER NOT NULL, IncrBy INTEGER NOT NULL DEFAULT 1,
    PRIMARY KEY (Purpose, BrID));
CREATE TABLE IF NOT EXISTS TT_tListItem (Purpose TEXT NOT NULL, SlNo INTEGER NOT NULL, ItemValue TEXT, ItemText TEXT, PRIMARY KEY (Purpose, SlNo));
INSERT OR IGNORE INTO TT_tListItem VALUES ('CYCLE', 1, '5', '5'), ('CYCLE', 2, '10', '10'), ('CYCLE', 3, '15', '15');

-- Branches.
CREATE TABLE IF NOT EXISTS SAM_tBrMst (BrID TEXT PRIMARY KEY, BrName TEXT);
INSERT OR IGNORE INTO SAM_tBrMst VALUES ('01', 'Head Office');

-- Loans: NACH mandates.
CREATE TABLE IF NOT EXISTS Lon_tNachmandate (
    Uniqueid INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID TEXT NOT NULL, Acctid TEXT NOT NULL, CusName TEXT, Mandatedate TEXT, Sponcode TEXT, Utilicode TEXT,
    Nameofutility TEXT, Action TEXT, Actype TEXT, Debitamt TEXT, Maxamt TEXT, Legalacct TEXT, Micr TEXT, Nbank TEXT,
    Frequency TEXT, Strday TEXT, Strmonth TEXT, Stryear TEXT, Endday TEXT, Endmonth TEXT, Endyear TEXT, Cusinfo TEXT,
    Telephone TEXT, Mobileno TEXT, Emailid TEXT, Approve TEXT, Imagename TEXT, Cycle TEXT, Nameofcus TEXT,
    UNIQUE (BrID, Acctid));

-- Customer setup: preferred investments, constituents and the directors of a customer account.
-- Approve: "N" new and waiting for approval, "M" approved with a change waiting, "Y" approved.
-- The _H tables keep the approved versions that a change replaced, under HistID.
CREATE TABLE IF NOT EXISTS CUS_tPrefInvestments (
    InvShrtDescr TEXT PRIMARY KEY, InvDescr TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tPrefInvestments_H (
    HistID INTEGER PRIMARY KEY AUTOINCREMENT, InvShrtDescr TEXT, InvDescr TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tConstituent (
    ConsCode TEXT PRIMARY KEY, ConsName TEXT, SeqOrder TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tConstituent_H (
    HistID INTEGER PRIMARY KEY AUTOINCREMENT, ConsCode TEXT, ConsName TEXT, SeqOrder TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- The customer master, with the columns the director screen reads (a customer's name).
CREATE TABLE IF NOT EXISTS CUS_tCusMst (BrID TEXT NOT NULL, CusID TEXT NOT NULL, MemLName TEXT, PRIMARY KEY (BrID, CusID));
CREATE TABLE IF NOT EXISTS SAM_tDirectorDetl (
    DirectorID TEXT PRIMARY KEY, DirCustID TEXT, DirLName TEXT, Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tCustDirectorAcctLink (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, DirectorID TEXT NOT NULL,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, CusID, DirectorID));
CREATE TABLE IF NOT EXISTS SAM_tCustDirectorAcctLink_H (
    HistID INTEGER NOT NULL, BrID TEXT, CusID TEXT, DirectorID TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);

-- Framework: the address store (DAL_Address) of every party, by PURPOSE ("CUS", ...) and ID.
CREATE TABLE IF NOT EXISTS SAM_tAddDetl (
    PURPOSE TEXT NOT NULL, ID TEXT NOT NULL, SUBID TEXT, ADDTYPE TEXT, ADD1 TEXT, ADD2 TEXT, ADD3 TEXT, CITY TEXT, STATE TEXT,
    COUNTRY TEXT, PINCODE TEXT, PHONE TEXT, EMAIL TEXT, STATUS TEXT,
    APPROVE TEXT, REJECT TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT, LSTMODBY TEXT, LSTMODDT TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT);
CREATE TABLE IF NOT EXISTS SAM_tAddDetl_H (
    HistID INTEGER NOT NULL,
    PURPOSE TEXT NOT NULL, ID TEXT NOT NULL, SUBID TEXT, ADDTYPE TEXT, ADD1 TEXT, ADD2 TEXT, ADD3 TEXT, CITY TEXT, STATE TEXT,
    COUNTRY TEXT, PINCODE TEXT, PHONE TEXT, EMAIL TEXT, STATUS TEXT,
    APPROVE TEXT, REJECT TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT, LSTMODBY TEXT, LSTMODDT TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT);
