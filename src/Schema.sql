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

-- Branches, with the payroll allowance limits of each branch (OM_BrMaster): AlterBrID the branch code,
-- Category, the HRA, city compensatory (CCA) and hill allowance rates and limits, WeDt their date.
CREATE TABLE IF NOT EXISTS SAM_tBrMst (
    BrID TEXT PRIMARY KEY, BrName TEXT, AlterBrID TEXT, BrType TEXT, Category TEXT,
    HRAOff TEXT, HRAClkSub TEXT, CCA TEXT, MaxCCAOff TEXT, MaxCCAClk TEXT, MinCCAClk TEXT, MaxCCASub TEXT,
    HillAllOff TEXT, HillAllClkSub TEXT, MAxHillAllOff TEXT, MaxHillAllClkSub TEXT, WeDt TEXT);
INSERT OR IGNORE INTO SAM_tBrMst (BrID, BrName) VALUES ('01', 'Head Office');

-- Loans: NACH mandates. Mandates entered with whole start and end dates (OM_15GH_mst_Add) share the
-- table; Status holds that screen's state as Approve does for the NACH screen.
CREATE TABLE IF NOT EXISTS Lon_tNachmandate (
    Uniqueid INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID TEXT NOT NULL, Acctid TEXT NOT NULL, CusName TEXT, Mandatedate TEXT, Sponcode TEXT, Utilicode TEXT,
    Nameofutility TEXT, Action TEXT, Actype TEXT, Debitamt TEXT, Maxamt TEXT, Legalacct TEXT, Micr TEXT, Nbank TEXT,
    Frequency TEXT, Strday TEXT, Strmonth TEXT, Stryear TEXT, Endday TEXT, Endmonth TEXT, Endyear TEXT, Cusinfo TEXT,
    Telephone TEXT, Mobileno TEXT, Emailid TEXT, Approve TEXT, Imagename TEXT, Cycle TEXT, Nameofcus TEXT,
    Startdate TEXT, endate TEXT, Status TEXT,
    UNIQUE (BrID, Acctid));

-- Loans: service-tax and GST agents (OM_Servtax_mst_Add), numbered per branch by sequence STXTDS,
-- and the GST rates of each branch.
CREATE TABLE IF NOT EXISTS SAM_tSerTaxMst (
    BrID TEXT NOT NULL, AgentID TEXT NOT NULL, AgentName TEXT, DOB TEXT, Addr1 TEXT, Addr2 TEXT, Addr3 TEXT,
    City TEXT, State TEXT, Pincode TEXT, Mobile TEXT, Fax TEXT, Glheadid TEXT, Email TEXT, AgentStatus TEXT,
    TDSLimit TEXT, TDSRate TEXT, ELIGIBLE TEXT, PAN TEXT, GSTNo TEXT, CGSTNo TEXT, SGSTNo TEXT, UTGSTNo TEXT,
    IGSTNo TEXT, TDSSECTION TEXT, "LIMIT" TEXT, STEligiblePercentagetoGov TEXT, STEligiblePercentage TEXT,
    PERC TEXT, REGNO TEXT, Nature TEXT, Approve TEXT,
    PRIMARY KEY (BrID, AgentID));
CREATE TABLE IF NOT EXISTS SAM_tGSTRate (BrID TEXT PRIMARY KEY, CGST TEXT, SGST TEXT, UGST TEXT, IGST TEXT);

-- Loans: life and property insurance of a loan file (OM_UL_InsuranceDet_Add).
CREATE TABLE IF NOT EXISTS Lon_tULInsuranceDet (
    BrID TEXT NOT NULL, FileNumber TEXT NOT NULL, CusName TEXT, SanctionAmt TEXT, DateofSanction TEXT,
    Linsuredfor TEXT, Linsuredwith TEXT, Lpolicynumber TEXT, Lvaldt TEXT, Lpremamt TEXT, Llstpaiddt TEXT,
    LplcMatDt TEXT, LPlcMatAmt TEXT, LOthDet TEXT, Pinsuredfor TEXT, Pinsuredwith TEXT, Ppolicynumber TEXT,
    Pvaldt TEXT, Ppremamt TEXT, Plstpaiddt TEXT, PplcMatDt TEXT, PPlcMatAmt TEXT, POthDet TEXT, PropinDname TEXT,
    Approve TEXT,
    PRIMARY KEY (BrID, FileNumber));

-- Loans: direct selling agents (OM_DSAgentCreation), valuers (OM_UL_ValuerCreation_Add) and the
-- insurance of vehicle assets (OM_FAMVechinsur). Approve: N new and waiting, Y approved.
CREATE TABLE IF NOT EXISTS SAM_tDSAgentMst (
    BrID TEXT NOT NULL, AgentID TEXT NOT NULL, Category TEXT, LBRID TEXT, AgentName TEXT, DOB TEXT, PAN TEXT,
    AgentStatus TEXT, Addr1 TEXT, Addr2 TEXT, Addr3 TEXT, Joindt TEXT, ExpiryDt TEXT, TDSLimit TEXT, TDSRate TEXT,
    ConstiCode TEXT, FY1 TEXT, FY2 TEXT, FY3 TEXT, FY4 TEXT, FY5 TEXT, FY6 TEXT, LFName TEXT, State TEXT, Pincode TEXT,
    Mobile TEXT, Fax TEXT, Email TEXT, Bank TEXT, Branch TEXT, Account TEXT, Residential TEXT, City TEXT, ProofID TEXT,
    ResAdd1 TEXT, ResAdd2 TEXT, ResAdd3 TEXT, ADHARNo TEXT, ResCity TEXT, ResState TEXT, ResPincode TEXT,
    AddresProof TEXT, AddresProofID TEXT, TDSAppicable TEXT, GSTApplicable TEXT, GSTNO TEXT, Tenure TEXT, EnrollNo TEXT,
    Approve TEXT,
    PRIMARY KEY (BrID, Category, AgentID));
CREATE TABLE IF NOT EXISTS Lon_tValuerMst (
    BrID TEXT NOT NULL, AgentID TEXT NOT NULL, AgentName TEXT, DOB TEXT, PAN TEXT, AgentStatus TEXT,
    Addr1 TEXT, Addr2 TEXT, Addr3 TEXT, Joindt TEXT, ExpiryDt TEXT, TDSLimit TEXT, TDSRate TEXT, ConstiCode TEXT,
    FY1 TEXT, FY2 TEXT, FY3 TEXT, FY4 TEXT, FY5 TEXT, FY6 TEXT, LFName TEXT, State TEXT, Pincode TEXT, Mobile TEXT,
    Fax TEXT, Email TEXT, Bank TEXT, Branch TEXT, Account TEXT, Residential TEXT, City TEXT, ProofID TEXT, Approve TEXT,
    PRIMARY KEY (BrID, AgentID));
CREATE TABLE IF NOT EXISTS FAM_tVechInsur (
    BrID TEXT NOT NULL, AssetID TEXT NOT NULL, Assetname TEXT, Datofpur TEXT, OCP TEXT, Typeofvehicle TEXT, VGN TEXT,
    Chasisno TEXT, Engineno TEXT, Insur TEXT, Insurfrom TEXT, Insurto TEXT, DOFREN TEXT, AgentID TEXT, Approve TEXT,
    PRIMARY KEY (BrID, AssetID));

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
-- The customer master (OM_CustomerMaster and its copies; the director screen reads a customer's
-- name). Approve "N" new and waiting for approval, "Y" approved; SendToEdit "Y" while a change waits.
CREATE TABLE IF NOT EXISTS CUS_tCusMst (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, MemLName TEXT, SNo TEXT, CheckSum TEXT, ConstCode TEXT, CustomerType TEXT,
    Title TEXT, MemFatHusLName TEXT, Gender TEXT, DOB TEXT, MaritalStatus TEXT, Education TEXT, Occupation TEXT,
    Proffession TEXT, EmployedIn TEXT, Grade TEXT, EmployersName TEXT, Headofthefamily TEXT, SurType TEXT, IncTaxReq TEXT,
    Constituent TEXT, AltID TEXT,
    Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, CusID));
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

-- Fixed assets: the purchase of an asset account (OM_Purchase, OM_Purchase_1; read by OM_Asset,
-- OM_Depreciation and the AMC screens OM_AMCMaster, OM_AMCRENEWAL, OM_AMCService). Approve: N new and
-- waiting, Y approved. AcctStat: O waiting for approval, A approved and open, T transferred to another
-- branch (OM_Asset; TrfFromBrID/TrfFromAcctID name the account a transferred asset came from).
-- InsuCompaValue is the screen's InsuranceCompanyValue, AddAcct its OldAcctLink.
CREATE TABLE IF NOT EXISTS FAM_tMasterCreation (
    BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AccountID TEXT NOT NULL,
    AssetDesc TEXT, Category TEXT, AssetSubCategory TEXT, HardDiskCapacity TEXT, RamCapacity TEXT, Speed TEXT,
    SellerCode TEXT, AssetType TEXT, DateOfPurchase TEXT, InvoiceNo TEXT, InvoiceDate TEXT, DateOfInstall TEXT,
    Qty TEXT, PriceForQty TEXT, TotalPrice TEXT, BasePrice TEXT,
    CGSTAmount TEXT, CGSTpercentage TEXT, SGSTAmount TEXT, SGSTpercentage TEXT, UTGSTAmount TEXT, UTGSTpercentage TEXT,
    IGSTAmount TEXT, IGSTpercentage TEXT, TDSAmount TEXT, TDSpercentage TEXT, OnNumberOf TEXT,
    ServiceProvider TEXT, GuranteePeriod TEXT, GuranteeExpDate TEXT,
    PolicyNo TEXT, DateOfInsurance TEXT, DateOfExpiry TEXT, InsuCompaValue TEXT, InsuranceValue TEXT, PremiumPaid TEXT,
    ProvForDepre TEXT, ClosureMode TEXT, ClosureDate TEXT, AddAcct TEXT, SplRmk1 TEXT, SplRmk2 TEXT,
    AcctStat TEXT, Approve TEXT, TrfFromBrID TEXT, TrfFromAcctID TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AccountID));

-- Fixed assets: the annual maintenance contracts (AMC) of asset accounts (OM_AMCMaster), their
-- renewals for a new period (OM_AMCRENEWAL) and the service log under guarantee or contract
-- (OM_AMCService), by BrID, PrdID and AcctID (the asset's AccountID in FAM_tMasterCreation).
-- Approve: N new and waiting for approval, Y approved. One contract per account; renewals and
-- service entries are kept one after another (SeqNo), one waiting per account at a time. An
-- approved renewal's period becomes its contract's.
CREATE TABLE IF NOT EXISTS FAM_tAMCMaster (
    BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL,
    AssetDesc TEXT, Qty TEXT, PriceForQty TEXT, TotalPrice TEXT, VendorID TEXT, AMCPeriod TEXT, AMCStartDt TEXT,
    AMCEndDt TEXT, ContractDt TEXT, Comprehensive TEXT, PartsIncludesInAMC TEXT, AMCAmount TEXT, Remarks TEXT,
    Approve TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS FAM_tAMCRenewal (
    SeqNo INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL,
    AssetDesc TEXT, Qty TEXT, PriceForQty TEXT, TotalPrice TEXT, VendorID TEXT, AMCPeriod TEXT, AMCStartDt TEXT,
    AMCEndDt TEXT, ContractDt TEXT, Comprehensive TEXT, PartsIncludesInAMC TEXT, AMCAmount TEXT, Remarks TEXT,
    Approve TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS FAM_tAMCService (
    SeqNo INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL,
    AssetDesc TEXT, Qty TEXT, PriceForQty TEXT, TotalPrice TEXT, WarrantyExpDt TEXT, IsGurantee TEXT,
    ComplaintDate TEXT, VisitDate TEXT, PartsReplaced TEXT, DateOfReplacement TEXT, CostIncurred TEXT,
    Approve TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);

-- Business rules (WELNONO.BRValidation.ClsBRValidation): the rules each menu's operation must pass,
-- by rule id. AMCGUARANTEE: the contract starts after the asset's guarantee expires (the AMC menus
-- AMCMST of OM_AMCMaster and AMCREN of OM_AMCRENEWAL, on NC, GC and MC).
CREATE TABLE IF NOT EXISTS TT_tBRRule (MnuID TEXT NOT NULL, OprtnTag TEXT NOT NULL, RuleID TEXT NOT NULL, PRIMARY KEY (MnuID, OprtnTag, RuleID));
INSERT OR IGNORE INTO TT_tBRRule VALUES
    ('AMCMST', 'NC', 'AMCGUARANTEE'), ('AMCMST', 'GC', 'AMCGUARANTEE'), ('AMCMST', 'MC', 'AMCGUARANTEE'),
    ('AMCREN', 'NC', 'AMCGUARANTEE'), ('AMCREN', 'GC', 'AMCGUARANTEE'), ('AMCREN', 'MC', 'AMCGUARANTEE');
-- Fixed assets: the depreciation of an asset account for a period FromDt to Todt (OM_Depreciation).
-- Approve: N waiting (MnuID is the menu it waits on), Y approved with its amount; Posted: Y once
-- clsAutoRenewal.FnFAMPostingDEP has posted it to FAS_tJournal.
CREATE TABLE IF NOT EXISTS FAM_tDepreciation (
    BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, FromDt TEXT NOT NULL, Todt TEXT NOT NULL, MnuID TEXT,
    Rate TEXT, Days TEXT, OpenValue TEXT, DepreAmt TEXT, CloseValue TEXT, Approve TEXT, Posted TEXT,
    CrtdBy TEXT, CrtdDt TEXT, ApprvdBy TEXT, ApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID, FromDt));
-- Postings to the accounts made on approval (clsAutoRenewal; OM_Depreciation): one row a debit (D)
-- or credit (C) of an account of a branch, Purpose naming the side (DEPRECIATION, ASSET).
CREATE TABLE IF NOT EXISTS FAS_tJournal (
    JrnlID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT NOT NULL, TxnDate TEXT, PrdID TEXT, AcctID TEXT,
    DrCr TEXT, Amount TEXT, Purpose TEXT, Narration TEXT, CrtdBy TEXT);
-- Customer master (OM_CustomerMaster, OM_CustomerMob_Upt, OM_CDSCRecon): the customer's share account,
-- dependants, submitted identities and account charges (one row per charge), each with the state
-- columns of CUS_tCusMst. The _H tables keep each approved version that a change replaced, under HistID.
CREATE TABLE IF NOT EXISTS CUS_tShrAcctMst (
    BrID TEXT NOT NULL, AcctID TEXT NOT NULL, CusID TEXT, PrdID TEXT, AcctCyID TEXT, WhetherRepatriate TEXT,
    RepatriateCountry TEXT, DtOfLandingIndia TEXT, PlaceOfLanding TEXT, DtOfLeaving TEXT, AcctStat TEXT,
    Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, AcctID));
CREATE TABLE IF NOT EXISTS CUS_tDependentDetl (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, Initial TEXT, DepndLName TEXT, DepndReln TEXT, DepndDOB TEXT,
    Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tMemSubmittedId (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, IdShrtDescr TEXT, IdNo TEXT,
    Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tAcctCharges (
    BrID TEXT NOT NULL, AcctID TEXT NOT NULL, CusID TEXT, ChargeID TEXT NOT NULL,
    Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS CUS_tCusMst_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tCusMst WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tShrAcctMst_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tShrAcctMst WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tDependentDetl_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tDependentDetl WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tMemSubmittedId_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tMemSubmittedId WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tAcctCharges_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tAcctCharges WHERE 0;
-- The share products a customer's share account is opened under (PrdShrtDesc is the share type
-- ASRep, ASNonRep, ASInst or BS), the charges, and the charges each product takes (list LCharge).
CREATE TABLE IF NOT EXISTS SAM_tPrdMst (PrdID TEXT PRIMARY KEY, PrdShrtDesc TEXT, PrdName TEXT, HasRepatriate TEXT, Approve TEXT);
CREATE TABLE IF NOT EXISTS SAM_tChargeMst (ChargeID TEXT PRIMARY KEY, ChargeDescr TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdCharges (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, PRIMARY KEY (PrdID, ChargeID));
INSERT OR IGNORE INTO SAM_tPrdMst VALUES ('SH01', 'ASRep', 'A class shares, repatriable', 'Y', 'Y');
INSERT OR IGNORE INTO SAM_tChargeMst VALUES ('ADMFEE', 'Admission fee'), ('SHRFEE', 'Share application fee');
INSERT OR IGNORE INTO SAM_tPrdCharges VALUES ('SH01', 'ADMFEE'), ('SH01', 'SHRFEE');

-- Employees (OM_EmpMaster; read by the transfer, exit and career screens and the pay screens): the
-- employee's personal record by EmpNo (type prefix R/C/D/JA/TS + the number of the type's sequence), the
-- branch it works in (BranchId, moved by an approved transfer). Approve: N new and waiting, M a change
-- waiting, Y approved. The qualification, family and language grids, one row per grid row (SlNo).
CREATE TABLE IF NOT EXISTS SAM_tEmpMaster (
    EmpNo TEXT PRIMARY KEY, BranchId TEXT NOT NULL, EmpName TEXT, EmpType TEXT, EmpSex TEXT, EmpCast TEXT, NameCaste TEXT,
    EmpDesig TEXT, EmpRelign TEXT, Nation TEXT, EmpBld TEXT, EmpDOB TEXT, WheRep TEXT, DomisalPla TEXT, RepDT TEXT,
    WheMarr TEXT, DTMarr TEXT, EmpDOJ TEXT, BnkRelNme TEXT, BnkGen TEXT, DTPromtion TEXT, BnkSplCat TEXT, RelaBank TEXT,
    PFNo TEXT, PANNo TEXT, SBNO TEXT, FamAnnuInc TEXT, Approve TEXT);
CREATE TABLE IF NOT EXISTS SAM_tEmpQualification (
    EmpNo TEXT NOT NULL, SlNo INTEGER NOT NULL, Qualification TEXT, Institution TEXT, YearOfPass TEXT, Percentage TEXT,
    PRIMARY KEY (EmpNo, SlNo));
CREATE TABLE IF NOT EXISTS SAM_tEmpDependent (
    EmpNo TEXT NOT NULL, SlNo INTEGER NOT NULL, DepName TEXT, Relation TEXT, DepDOB TEXT, Occupation TEXT, DepIncome TEXT,
    PRIMARY KEY (EmpNo, SlNo));
CREATE TABLE IF NOT EXISTS SAM_tEmpLanguage (
    EmpNo TEXT NOT NULL, SlNo INTEGER NOT NULL, Language TEXT, CanRead TEXT, CanWrite TEXT, CanSpeak TEXT,
    PRIMARY KEY (EmpNo, SlNo));
-- Transfers of an employee (OM_TransferDetl): one row per row of the transfer grid (SlNo in the employee's
-- transfers), with the branch left, the pay figures at the transfer and the new branch. Approve: N waiting,
-- Y approved (the employee then works in NewBrID).
CREATE TABLE IF NOT EXISTS SAM_tEmpTransfer (
    EmpNo TEXT NOT NULL, SlNo INTEGER NOT NULL, OldBrID TEXT, NewBrID TEXT, Desig TEXT, OldBasic TEXT, OldScal TEXT,
    NewScal TEXT, OldHra TEXT, TransDt TEXT, JoinDt TEXT, Remarks TEXT, Approve TEXT,
    PRIMARY KEY (EmpNo, SlNo));
-- The exit of an employee (OM_EmpExit), numbered EXID + the sequence ExID.
CREATE TABLE IF NOT EXISTS SAM_tEmpExit (
    EmpNo TEXT NOT NULL, EmpExitID TEXT NOT NULL, BranchId TEXT, TerminDt TEXT, TerminMode TEXT, TerminBenefitPay TEXT,
    PayDt TEXT, PRIMARY KEY (EmpNo, EmpExitID));
-- The work an employee did before joining (OM_EmpCareer), one row per row of the experience grid.
CREATE TABLE IF NOT EXISTS SAM_tEmpCareer (
    EmpNo TEXT NOT NULL, SlNo INTEGER NOT NULL, BranchId TEXT, Employer TEXT, Designation TEXT, FromDt TEXT, ToDt TEXT,
    Reason TEXT, PRIMARY KEY (EmpNo, SlNo));

-- Allowances, benefits and leave (OM_DAdetails, OM_PerBenefit, OM_EmpLeave, OM_EmpLFC, OM_SurrenderLev).
-- The dearness-allowance (DA) rates (OM_DAdetails; read by OM_SurrenderLev): DAFactor, the DA in per cent
-- of basic pay, in force from DADt once approved (Approve N waiting, Y approved). The rate in force on a
-- date is the approved one with the latest DADt not after it.
CREATE TABLE IF NOT EXISTS PAY_tDAMst (DAID TEXT PRIMARY KEY, DAFactor TEXT, DADt TEXT, Approve TEXT);
-- The pay master of an employee, one record per EmpNo: written by the pay master screen OM_PayMst (its
-- TBLCONTROL fields; its DBsic stored as BasicDetl; Approve N waiting, Y approved); read by OM_PerBenefit
-- (Basic, as OldBasic) and OM_SurrenderLev (Basic, the monthly basic pay the encashment is computed on).
CREATE TABLE IF NOT EXISTS PAY_tPayMst (
    EmpNo TEXT PRIMARY KEY, BranchID TEXT NOT NULL, ScaleID TEXT, Basic TEXT, Bsic TEXT, BasicDetl TEXT, SplPay TEXT, CshAllow TEXT,
    StrDt TEXT, EndDt TEXT, SplAlow TEXT, ConveyAlow TEXT, Washalow TEXT, Qtrs TEXT, Qrstype TEXT, QrtAllow TEXT, Hra TEXT, Gis TEXT,
    Vpf TEXT, Rd TEXT, GradPay TEXT, NewsAllow TEXT, ValueDt TEXT, GISValueDt TEXT, VPFValueDt TEXT, RDValueDt TEXT, Approve TEXT);
-- The leave records of employees (OM_EmpLeave): LeaveID is LVID + the number of the sequence LVID; LevTyp
-- the leave type (PL privilege leave, CL casual leave, ...); BalDt, BalDays, BalFrcDays the balance the
-- screen showed; Approve N waiting, Y approved. Each row of the record's grid (SlNo in the record) grants
-- (GrantDays) or takes (TakenDays) days of its type from FromDt; a type's balance on a date is the days
-- granted less those taken in approved records dated on or before it, less the days of that type
-- surrendered with leave-fare claims (EMPLFC) on or before it.
CREATE TABLE IF NOT EXISTS SAM_tEmpLeave (
    LeaveID TEXT PRIMARY KEY, BranchId TEXT NOT NULL, EmpNo TEXT NOT NULL, DEmpNo TEXT, LevTyp TEXT, BalDt TEXT, BalDays TEXT,
    BalFrcDays TEXT, EncshAmt TEXT, Approve TEXT);
CREATE TABLE IF NOT EXISTS SAM_tEmpLeaveDetl (
    LeaveID TEXT NOT NULL, SlNo INTEGER NOT NULL, FromDt TEXT, ToDt TEXT, GrantDays TEXT, TakenDays TEXT, Remarks TEXT,
    PRIMARY KEY (LeaveID, SlNo));
-- The leave-fare claims (LFC/LTA) of employees (OM_EmpLFC), by BenefitID (LFC + the number of the sequence
-- LFC): the journey, the LTA amount and advance, and the leave surrendered with it (LFCSurrDay days of
-- type LFCSurrLEvTyp on LFCSurrDt), which counts as taken in the leave balance; Balance the balance shown.
CREATE TABLE IF NOT EXISTS EMPLFC (
    BenefitID TEXT PRIMARY KEY, BranchId TEXT NOT NULL, EmpNo TEXT NOT NULL, LFCTyp TEXT, LFCSancDt TEXT, LFCBlk TEXT,
    LFCBlkStDt TEXT, LFCBlkEndDt TEXT, LFCWthFam TEXT, LFCTotMem TEXT, LTAAmt TEXT, LFCDomicPla TEXT, LFCFrmPlc TEXT,
    LFCToPlc TEXT, LFCFrmDt TEXT, LFCToDt TEXT, LFCAdv TEXT, LFCSurrDay TEXT, LFCSurrDt TEXT, LFCSurrLEvTyp TEXT,
    LFCLevFrmDt TEXT, LFCLevToDt TEXT, LFCCarryDt TEXT, Balance TEXT, CurBaln TEXT);
-- The performance benefits of employees (OM_PerBenefit): PerBenefitId is PFID + the number of the sequence
-- PFID; OldBasic the employee's approved basic pay (PAY_tPayMst) when it was recorded; Approve N waiting, Y
-- approved. Its grids, one row per grid row (SlNo): notable contributions and training.
CREATE TABLE IF NOT EXISTS SAM_tPreBenefitMst (PerBenefitId TEXT PRIMARY KEY, BranchID TEXT NOT NULL, EmpNo TEXT NOT NULL, OldBasic TEXT, Approve TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPreBenefitContri (
    EmpNo TEXT NOT NULL, PerBenefitId TEXT NOT NULL, SlNo INTEGER NOT NULL, ContriDt TEXT, Contribution TEXT, Remarks TEXT,
    PRIMARY KEY (PerBenefitId, SlNo));
CREATE TABLE IF NOT EXISTS SAM_tPreBenefitTraining (
    EmpNo TEXT NOT NULL, PerBenefitId TEXT NOT NULL, SlNo INTEGER NOT NULL, TrainingName TEXT, Institute TEXT, FromDt TEXT, ToDt TEXT,
    PRIMARY KEY (PerBenefitId, SlNo));
-- The encashment of surrendered leave (OM_SurrenderLev), one per employee and pay month (CalcYr, CalcMonth
-- 1-12): the days surrendered on SurDate for the LFC block BlockYrFrm-BlockYrTo, the monthly Basic and the
-- DAFactor in force on SurDate it was computed on, the days of the month (MonthDays), BasicAmt = Basic x
-- days / MonthDays, DAAmt = Basic x DAFactor / 100 x days / MonthDays, Amount their sum, the LTA amount
-- paid with it; Posted N until it is put on the pay bill, Y after.
CREATE TABLE IF NOT EXISTS PAY_tLeaveSurrender (
    EmpNo TEXT NOT NULL, CalcYr INTEGER NOT NULL, CalcMonth INTEGER NOT NULL, BranchID TEXT NOT NULL, SurDate TEXT, SurNoofDays INTEGER,
    BlockYrFrm INTEGER, BlockYrTo INTEGER, Reference TEXT, Basic TEXT, DAFactor TEXT, MonthDays INTEGER, BasicAmt TEXT, DAAmt TEXT,
    Amount TEXT, LTAAmt TEXT, Posted TEXT, PRIMARY KEY (EmpNo, CalcYr, CalcMonth));
-- The pay bill (OM_SurrenderLev's posting): one row per amount paid to an employee of a branch for a pay
-- month (Year, Month) as of AsonDate, Purpose naming what it pays (SURRENDER), to his salary account SBNO.
CREATE TABLE IF NOT EXISTS PAY_tPayBill (
    BillID INTEGER PRIMARY KEY AUTOINCREMENT, BranchID TEXT NOT NULL, EmpNo TEXT NOT NULL, Year INTEGER, Month INTEGER, AsonDate TEXT,
    Purpose TEXT, Amount TEXT, SBNO TEXT, PostedBy TEXT);
-- Investment screens (OM_DividendReceivedEntry, OM_GOIInvestments, OM_TransactionEntry).
-- Dividends received on a mutual-fund holding, one entry per fund (OM_DividendReceivedEntry).
CREATE TABLE IF NOT EXISTS INV_TDivReceivables (
    FundCode TEXT NOT NULL, FundName TEXT NOT NULL, BuyingDate TEXT, TotalQuantity TEXT, NAVPerUnit TEXT, TotalAmount TEXT, BuyID TEXT,
    RemainingUnits TEXT, DividendAmount TEXT, TotalDividend TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (FundCode, FundName));
-- The purchases of a fund that a new dividend entry starts from (OM_DividendReceivedEntry reads them).
CREATE TABLE IF NOT EXISTS INV_TPurchase (
    FundCode TEXT NOT NULL, FundName TEXT NOT NULL, BuyID TEXT NOT NULL, BuyDate TEXT, Quantity TEXT, NAVOrNFOPrice TEXT, TotalValue TEXT,
    PRIMARY KEY (FundCode, FundName, BuyID));
-- Government of India securities held, by account (OM_GOIInvestments).
CREATE TABLE IF NOT EXISTS INV_tGOIInvestments (
    AcctID TEXT PRIMARY KEY, NameSecurity TEXT, DateIssue TEXT, DatePurchase TEXT, DateMaturity TEXT, NoUnits TEXT, FaceValue TEXT, CostPrice TEXT,
    PurchasePrice TEXT, AmountInvestment TEXT, Investcat TEXT, PremiumAMT TEXT, BookValue TEXT, AccruedINT TEXT, CredAMT TEXT, AcctIntbal TEXT,
    Journalvoc TEXT, Interestmod TEXT, Approve TEXT, SendToEdit TEXT);
-- Investment transactions, by account (OM_TransactionEntry).
CREATE TABLE IF NOT EXISTS INV_tTransaction (
    AcctID TEXT PRIMARY KEY, Security TEXT, BookValue TEXT, IntrestAmount TEXT, InterestAcc TEXT, Perunit TEXT);
-- Renewals of a holding into a new account (OM_RenewalDetails), and the holdings (accounts) they renew.
CREATE TABLE IF NOT EXISTS FAM_tRenewal (
    BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AccountID TEXT NOT NULL, NewAcctID TEXT, Qty TEXT, PriceForQty TEXT, TotalPrice TEXT,
    RenewalQty TEXT, RenevalAmt TEXT, ValueDt TEXT, Approve TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AccountID));
CREATE TABLE IF NOT EXISTS INT_tAcctMst (
    BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Qty TEXT, PriceForQty TEXT, TotalPrice TEXT, ValueDt TEXT, RenewedFrom TEXT, RenewedTo TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID));

-- The premises of a branch and their lease (OM_BranchDetl), one per branch. Approve: N waiting, Y approved.
CREATE TABLE IF NOT EXISTS SAM_tBranchDetl (
    BrID TEXT PRIMARY KEY, BrName TEXT, Braddress TEXT, LndLodName TEXT, LPCertain TEXT, LPOption TEXT, RentInceYr TEXT,
    RentIncePercent TEXT, Carpet TEXT, RentalDpt TEXT, DLFrom TEXT, DLTo TEXT, Rent TEXT, Mtc TEXT, Approve TEXT);

-- An employee's tax schedules and loans (OM_IncomeTax and OM__ProfessionalTax: SAM_tEmpIncomeTax;
-- OM_ProfessionalTax: SAM_tEmpProfTax; OM_HouseLoan and OM_LoanMaster: SAM_tEmpLoan). A record is
-- kept per employee (EmpNo) and number, one row per state in Approve: N new and waiting for approval,
-- M a change waiting beside the approved row, Y approved. The monthly pay run deducts the approved
-- rows: MonDed (income tax a month) with Balance, InstalAmount (professional tax an instalment), and
-- InsAmount (loan instalment a month) with BalAmount (what is still owed).
CREATE TABLE IF NOT EXISTS SAM_tEmpIncomeTax (
    EmpNo TEXT NOT NULL, TaxID TEXT NOT NULL, Approve TEXT NOT NULL, BranchID TEXT, StDt TEXT, EndDt TEXT,
    MonDed TEXT, Balance TEXT, CurrnInst TEXT, TotInst TEXT,
    PRIMARY KEY (EmpNo, TaxID, Approve));
CREATE TABLE IF NOT EXISTS SAM_tEmpProfTax (
    EmpNo TEXT NOT NULL, ProfTaxID TEXT NOT NULL, Approve TEXT NOT NULL, BranchID TEXT, FromDt TEXT, ToDt TEXT,
    TaxAmount TEXT, PayMode TEXT, NoOfInstal TEXT, InstalAmount TEXT,
    PRIMARY KEY (EmpNo, ProfTaxID, Approve));
CREATE TABLE IF NOT EXISTS SAM_tEmpLoan (
    EmpNo TEXT NOT NULL, LoanID TEXT NOT NULL, Approve TEXT NOT NULL, BranchID TEXT, LoanType TEXT, TransDt TEXT,
    LoanAmount TEXT, BalAmount TEXT, RtInt TEXT, TotInstall TEXT, CurInstall TEXT, InsAmount TEXT,
    RestInsAmt TEXT, FrstInt TEXT, StartDt TEXT, EndDt TEXT,
    PRIMARY KEY (EmpNo, LoanID, Approve));

-- Pay (OM_PayProcess, OM_LeaveCalculation, OM_Billupdation, OM_SuplBillupdation, OM_FASExecution).
-- An employee's pay of a month (Year, Month 1-12), one row per EmpNo: PAY_tSalary the monthly pay bill,
-- written by the month's run (Source RUN, or LEAVE with the leave type LevType and the LeaveDays that
-- reduced it, at the DA rate DAFactor) or entered by hand (BILL); PAY_tSuplBill the supplementary bill.
-- Each holds the earnings (Basic ... DeputAllow) with their sum TotEar, the deductions (Pf ... GLother4)
-- with their sum TotDedu, NetPay = TotEar - TotDedu, the head office's and branch's remarks, and
-- BillPosted Y once the bill is put on the pay bill PAY_tPayBill.
CREATE TABLE IF NOT EXISTS PAY_tSalary (
    EmpNo TEXT NOT NULL, Year INTEGER NOT NULL, Month INTEGER NOT NULL, BranchID TEXT NOT NULL, Source TEXT, LevType TEXT, LeaveDays TEXT, DAFactor TEXT,
    Basic TEXT, SpPay TEXT, GradPay TEXT, DA TEXT, HRA TEXT, CCA TEXT, HillAllow TEXT, SplAllow TEXT, ConveyAllow TEXT, CashAllow TEXT, WashAllow TEXT,
    NewsAllow TEXT, DeputAllow TEXT, TotEar TEXT,
    Pf TEXT, VolPF TEXT, GrpIns TEXT, RecDep TEXT, LIC TEXT, Quarters TEXT, IncTax TEXT, ProfTAX TEXT, FestAdv TEXT, SSLPrin TEXT, SSLInt TEXT, SSLPrin2 TEXT,
    SSLInt2 TEXT, HBA1 TEXT, HBA2 TEXT, HBA3 TEXT, HBA4 TEXT, HBAAccu TEXT, RHFL TEXT, VechAdv TEXT, ScrInt TEXT, CarAdv TEXT, CarInt TEXT, CompLoan TEXT,
    CompLoanInt TEXT, AdhocInt TEXT, OtherRec TEXT, OtherRec2 TEXT, OtherRec3 TEXT, OtherRec4 TEXT, GLother1 TEXT, GLother2 TEXT, GLother3 TEXT, GLother4 TEXT,
    TotDedu TEXT, NetPay TEXT, HO_Remarks TEXT, BR_Remarks TEXT, BillPosted TEXT DEFAULT 'N', PRIMARY KEY (EmpNo, Year, Month));
CREATE TABLE IF NOT EXISTS PAY_tSuplBill AS SELECT * FROM PAY_tSalary WHERE 0;
-- The pay runs of a month: OM_PayProcess for all branches (BranchID ''), OM_LeaveCalculation for one
-- branch and leave type. A month is run once, and after the first run only the month after a run month.
CREATE TABLE IF NOT EXISTS PAY_tPayRun (
    Year INTEGER NOT NULL, Month INTEGER NOT NULL, BranchID TEXT NOT NULL, RunType TEXT, LevType TEXT, PRIMARY KEY (Year, Month, BranchID));
-- The posting of a branch's pay of a month to the accounts (OM_FASExecution; journal FAS_tJournal), once;
-- the month's pay bills of the branch are not changed after it.
CREATE TABLE IF NOT EXISTS PAY_tFASPost (
    BranchID TEXT NOT NULL, Year INTEGER NOT NULL, Month INTEGER NOT NULL, FileType TEXT, PostType TEXT, AsonDate TEXT, PostedBy TEXT,
    PRIMARY KEY (BranchID, Year, Month));
-- A customer's grids: sources of income (OM_SrcofIncome), expenses (OM_SrcofExpenses), assets and
-- liabilities (OM_AssetsLiab), preferred investment types (OM_PrefInv) and accounts at other banks
-- (OM_OthBnkAcct). One row per branch and customer, the grid as XML text in the column named as the
-- screen's grid column. Approve: N new and waiting, M approved with a change waiting, Y approved;
-- the approved grid a change replaces goes to the _H table under a new HistID.
CREATE TABLE IF NOT EXISTS CUS_tSrcofIncome (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, Address_GrdXml TEXT, Approve TEXT, SendToEdit TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, CusID));
CREATE TABLE IF NOT EXISTS CUS_tSrcofIncome_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tSrcofIncome WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tExpenses (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, Address_GrdXml TEXT, Approve TEXT, SendToEdit TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, CusID));
CREATE TABLE IF NOT EXISTS CUS_tExpenses_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tExpenses WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tAssetLiableDetl (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, AsstLiab_GrdXml TEXT, Approve TEXT, SendToEdit TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, CusID));
CREATE TABLE IF NOT EXISTS CUS_tAssetLiableDetl_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tAssetLiableDetl WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tMemPrefInvestments (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, Address_GrdXml TEXT, Approve TEXT, SendToEdit TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, CusID));
CREATE TABLE IF NOT EXISTS CUS_tMemPrefInvestments_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tMemPrefInvestments WHERE 0;
CREATE TABLE IF NOT EXISTS CUS_tOthBnkAcct (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, Address_GrdXml TEXT, Approve TEXT, SendToEdit TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, CusID));
CREATE TABLE IF NOT EXISTS CUS_tOthBnkAcct_H AS SELECT CAST(0 AS INTEGER) AS HistID, * FROM CUS_tOthBnkAcct WHERE 0;

-- The salary account of an employee (OM_SalaryAccountLink): one link per branch, employee and account
-- type. Approve: N new and waiting, Y approved. The screen's insurance-proposal leftovers read the
-- group of a screen (TT_tScrGroup, INS for the insurance screens) and a proposal's insurance
-- (INS_tCompanyEnt); no rows are shipped.
CREATE TABLE IF NOT EXISTS SAM_tSalaryAcctLink (
    BrID TEXT NOT NULL, EmpID TEXT NOT NULL, AcctType TEXT NOT NULL, AcctId TEXT, ISHOAcct TEXT, OprtnName TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
    PRIMARY KEY (BrID, EmpID, AcctType));
CREATE TABLE IF NOT EXISTS TT_tScrGroup (ScrID TEXT PRIMARY KEY, GrpID TEXT);
CREATE TABLE IF NOT EXISTS INS_tCompanyEnt (
    BrID TEXT NOT NULL, PrdID TEXT NOT NULL, ProposalNo TEXT NOT NULL, GrpID TEXT, InsCmpID TEXT,
    PolicyTerm TEXT, InsuranceRate TEXT, InsurancePremium TEXT, PRIMARY KEY (BrID, PrdID, ProposalNo));

-- Share and dividend ledgers (OM_CUSInstLdgr, OM_DivPayLdgr): the operations (OprID) of a product,
-- the menus that allow them, and their GL heads (the grid's amount columns; OptnTypeID the type of
-- due each head pays). Operation 101 pays share capital into share accounts of product SH01 (menu
-- CM19); 61 and 53 pay the dividend of product 738 (menu DV01).
CREATE TABLE IF NOT EXISTS SAM_tOprtnMst (OprID TEXT PRIMARY KEY, OprtnName TEXT, PrdID TEXT, ShowApprop TEXT, OprtnType TEXT, ParentMnuID TEXT);
CREATE TABLE IF NOT EXISTS SAM_tMnuOprtn (MnuID TEXT NOT NULL, OprID TEXT NOT NULL, PRIMARY KEY (MnuID, OprID));
CREATE TABLE IF NOT EXISTS SAM_tOprtnHead (OprID TEXT NOT NULL, SlNo INTEGER NOT NULL, GLHeadName TEXT NOT NULL, OptnTypeID TEXT, PRIMARY KEY (OprID, GLHeadName));
INSERT OR IGNORE INTO SAM_tOprtnMst VALUES ('101', 'Share capital', 'SH01', 'Y', 'C', ''), ('61', 'Dividend', '738', 'Y', 'D', ''), ('53', 'Dividend by BRS transfer', '738', 'Y', 'D', '');
INSERT OR IGNORE INTO SAM_tMnuOprtn VALUES ('CM19', '101'), ('DV01', '61'), ('DV01', '53');
INSERT OR IGNORE INTO SAM_tOprtnHead VALUES ('101', 1, 'SHARECAPITAL', 'SHR'), ('101', 2, 'CHARGES', 'CHG'), ('61', 1, 'DIVIDEND', 'DIV'), ('53', 1, 'DIVIDEND', 'DIV');
-- The price of a share of a product from a day on (OM_CUSInstLdgr; no screen keeps it, none shipped).
CREATE TABLE IF NOT EXISTS CUS_tShrValue (PrdID TEXT NOT NULL, FromDt TEXT NOT NULL, ShareAmount TEXT, PRIMARY KEY (PrdID, FromDt));
-- Dues raised on an account (demands, by due type and day) and the amounts of the charges of
-- SAM_tChargeMst that a product takes for an operation, in slabs of the amount overdue (FixedAmt plus
-- ChrgPct percent), raised under due type OptnTypeID (clsDALAppropriation, clsDmdChrgCalc). No screen
-- of this program keeps them and none are shipped.
CREATE TABLE IF NOT EXISTS SAM_tAcctDues (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, OptnTypeID TEXT NOT NULL, DueDt TEXT NOT NULL, DueAmt REAL NOT NULL);
CREATE TABLE IF NOT EXISTS SAM_tPrdChrg (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, OprID TEXT NOT NULL, OptnTypeID TEXT, SlabFrom REAL, SlabTo REAL, FixedAmt REAL DEFAULT 0, ChrgPct REAL DEFAULT 0);
-- Instalment groups: the header of a group (share ledger CUS_tShrInstLdgrHdr, dividend ledger
-- INT_tInstLdgrHdr; _H the state last written to history) and its ledger entries (SAM_tInstLdgr),
-- by branch, business day and InsGrpID (sequence INSGRP of the branch). Approve N waiting, Y approved
-- and posted to FAS_tJournal; Reject Y rejected.
CREATE TABLE IF NOT EXISTS CUS_tShrInstLdgrHdr (
    BrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, MnuID TEXT, OprID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT,
    NoOfShr TEXT, ShrAmt TEXT, CertNo TEXT, DistFrom TEXT, DistTo TEXT, Approve TEXT, Reject TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, ApprvdBy TEXT, ApprvdDt TEXT, PRIMARY KEY (BrID, BusnDt, InsGrpID));
CREATE TABLE IF NOT EXISTS CUS_tShrInstLdgrHdr_H (
    BrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, MnuID TEXT, OprID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT,
    NoOfShr TEXT, ShrAmt TEXT, CertNo TEXT, DistFrom TEXT, DistTo TEXT, Approve TEXT, Reject TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, ApprvdBy TEXT, ApprvdDt TEXT, PRIMARY KEY (BrID, BusnDt, InsGrpID));
CREATE TABLE IF NOT EXISTS SAM_tInstLdgr (
    PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, InsGrpSlNo INTEGER, Module TEXT,
    OprID TEXT, AcctBrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, GLHeadName TEXT, OptnTypeID TEXT, TxnAmt REAL,
    SetGLHeadID TEXT, TxnBrID TEXT, TxnPrdID TEXT, TxnAcctNo TEXT, InstrNo TEXT, InstrDt TEXT, Narration TEXT, TokenNo INTEGER, TxnID TEXT,
    Approve TEXT, Reject TEXT, CrtdBy TEXT, ApprvdBy TEXT, ApprvdDt TEXT);
-- Report parameters by report code (DAL_Report): section D a screen table's column, H an entity
-- value, X the grid, V the value given. CM40 is the share instalment receipt.
CREATE TABLE IF NOT EXISTS TT_tRptParam (RptCode TEXT NOT NULL, SlNo INTEGER NOT NULL, ParameterName TEXT, ParamTblName TEXT, ParameterField TEXT, ParamSection TEXT, ParamValue TEXT, PRIMARY KEY (RptCode, SlNo));
INSERT OR IGNORE INTO TT_tRptParam VALUES
    ('CM40', 1, 'BrID', '', 'evBrId', 'H', ''), ('CM40', 2, 'InsGrpID', 'CUS_tShrInstLdgrHdr', 'InsGrpID', 'D', ''), ('CM40', 3, 'AcctID', 'CUS_tShrInstLdgrHdr', 'AcctID', 'D', '');
-- The lists of the ledger and instrument screens: business operations and currencies.
INSERT OR IGNORE INTO TT_tListItem VALUES ('BSOPR', 1, '101', 'Share capital'), ('BSOPR', 2, '61', 'Dividend'), ('BSOPR', 3, '53', 'Dividend by BRS transfer'), ('CY', 1, 'INR', 'Indian Rupee');
-- Dividend ledger (OM_DivPayLdgr): the group headers (as the share ledger's, with the account paid
-- into, BRSAcctID of product BRSPrdID, and the years FromYr to ToYr; DistFrom holds the rate and
-- DistTo the dividend, as the screen has them), the dividend rates declared for a share product by
-- year (no screen keeps them, none shipped) and the years paid to an account. VCH_DIV is its voucher.
CREATE TABLE IF NOT EXISTS INT_tInstLdgrHdr (
    BrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, MnuID TEXT, OprID TEXT, PrdID TEXT, ProdID TEXT, AcctID TEXT, CyID TEXT,
    BRSAcctID TEXT, BRSPrdID TEXT, FromYr TEXT, ToYr TEXT, NoOfShr TEXT, ShrAmt TEXT, CertNo TEXT, DistFrom TEXT, DistTo TEXT, Approve TEXT, Reject TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, ApprvdBy TEXT, ApprvdDt TEXT, PRIMARY KEY (BrID, BusnDt, InsGrpID));
CREATE TABLE IF NOT EXISTS INT_tInstLdgrHdr_H (
    BrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, MnuID TEXT, OprID TEXT, PrdID TEXT, ProdID TEXT, AcctID TEXT, CyID TEXT,
    BRSAcctID TEXT, BRSPrdID TEXT, FromYr TEXT, ToYr TEXT, NoOfShr TEXT, ShrAmt TEXT, CertNo TEXT, DistFrom TEXT, DistTo TEXT, Approve TEXT, Reject TEXT,
    CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, ApprvdBy TEXT, ApprvdDt TEXT, PRIMARY KEY (BrID, BusnDt, InsGrpID));
CREATE TABLE IF NOT EXISTS CUS_tDivRate (PrdID TEXT NOT NULL, DivYr INTEGER NOT NULL, Rate REAL NOT NULL, PRIMARY KEY (PrdID, DivYr));
CREATE TABLE IF NOT EXISTS CUS_tDivPaid (BrID TEXT NOT NULL, AcctID TEXT NOT NULL, DivYr INTEGER NOT NULL, InsGrpID INTEGER, PaidDt TEXT, PaidBy TEXT, PRIMARY KEY (BrID, AcctID, DivYr));
INSERT OR IGNORE INTO TT_tRptParam VALUES
    ('VCH_DIV', 1, 'BrID', '', 'evBrId', 'H', ''), ('VCH_DIV', 2, 'InsGrpID', 'INT_tInstLdgrHdr', 'InsGrpID', 'D', ''), ('VCH_DIV', 3, 'AcctID', 'INT_tInstLdgrHdr', 'BRSAcctID', 'D', '');
-- Drafts issued several at a time (OM_MultiInstrumentIssuance): one row a draft of an issue (branch,
-- business day, InsgrpID), Approve N waiting, Y approved and posted to FAS_tJournal, R rejected.
-- OM_DDReconciliation reconciles the approved drafts: RecnStatus Y once paid, on RecnDt.
CREATE TABLE IF NOT EXISTS SAM_tMultiTransactions (
    BrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsgrpID TEXT NOT NULL, SlNo INTEGER NOT NULL, TransBrID TEXT, CyID TEXT, InstDate TEXT, OprID TEXT,
    InstNo TEXT, AcctID TEXT, Favouring TEXT, PayableAt TEXT, Amount REAL, Approve TEXT, CrtdBy TEXT, ApprvdBy TEXT, RecnStatus TEXT, RecnDt TEXT,
    PRIMARY KEY (BrID, BusnDt, InsgrpID, SlNo));
-- The tax deduction (TDS) details of a customer (OM_Cus_TaxDeduction): Approve N new and waiting,
-- Y approved; SendToEdit Y while a change waits in the approval queue.
CREATE TABLE IF NOT EXISTS CUS_tTaxDeduction (
    BrID TEXT NOT NULL, CusID TEXT NOT NULL, PANNo TEXT, TDSApplicable TEXT, TDSRate TEXT, Form15GH TEXT, Form15GHDt TEXT, ExemptionLimit TEXT,
    Approve TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, PRIMARY KEY (BrID, CusID));
-- Refinance claims (OM_RefinanceClosure): a claim of a refinance, open (Closed N) until its closure is
-- approved (Y).
CREATE TABLE IF NOT EXISTS SAM_tClaim (
    RefiID TEXT NOT NULL, ClaimNo TEXT NOT NULL, RefiAc TEXT, ClaimAmt REAL, AsonDate TEXT, Closed TEXT, ClosedDt TEXT, PRIMARY KEY (RefiID, ClaimNo));
