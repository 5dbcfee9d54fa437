-- Employees R1 (a clerk) and R2 (an officer) of branch 01, approved, with their salary accounts, and
-- branch 01's payroll allowance limits (HRA per cent of basic pay for officers and for clerks and
-- sub-staff, city compensatory allowance paid (CCA Y) with its limits, hill allowance per cent and
-- limits). These rows stand for what the employee screen (OM_EmpMaster) and the branch screen
-- (OM_BrMaster) store once approved, until those screens run from the start; the pay examples
-- (OM_PayMst, OM_PayProcess, ...) read them. Run: sqlite3 DATABASE < examples/payroll_staff.sql
INSERT OR REPLACE INTO SAM_tEmpMaster (EmpNo, BranchId, EmpName, EmpType, EmpDesig, EmpDOJ, SBNO, Approve) VALUES ('R1', '01', 'Meena Iyer', 'Regular', 'Clerk', '2020-07-01', 'SB200', 'Y');
INSERT OR REPLACE INTO SAM_tEmpMaster (EmpNo, BranchId, EmpName, EmpType, EmpDesig, EmpDOJ, SBNO, Approve) VALUES ('R2', '01', 'Anil Sharma', 'Regular', 'Officer', '2018-03-01', 'SB201', 'Y');
UPDATE SAM_tBrMst SET HRAOff = '15', HRAClkSub = '12', CCA = 'Y', MaxCCAOff = '400', MaxCCAClk = '300', MinCCAClk = '100', MaxCCASub = '200',
    HillAllOff = '8', HillAllClkSub = '6', MAxHillAllOff = '900', MaxHillAllClkSub = '700', WeDt = '2026-12-01' WHERE BrID = '01';
