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

-- Customer setup: constitutions, identity types and image types. Approve: N new and waiting for
-- approval, M a change waiting, Y approved. Each approved version is copied to the _H table.
CREATE TABLE IF NOT EXISTS CUS_tConstitution (
    CONSTCODE TEXT PRIMARY KEY, CONSTNAME TEXT, SeqOrder TEXT, ConstType TEXT, Approve TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tConstitution_H (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    CONSTCODE TEXT NOT NULL, CONSTNAME TEXT, SeqOrder TEXT, ConstType TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tIdentities (ShrtDescr TEXT PRIMARY KEY, Descr TEXT, Approve TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tIdentities_H (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, ShrtDescr TEXT NOT NULL, Descr TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tImg (ImgType TEXT PRIMARY KEY, ImgDescr TEXT, Approve TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tImg_H (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, ImgType TEXT NOT NULL, ImgDescr TEXT, LstModBy TEXT, LstModDt TEXT);
