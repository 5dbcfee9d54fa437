-- Employee R1 of branch 01, approved, with salary account SBNO, and his approved pay master (basic pay
-- 30000 a month). These rows stand for what the employee screen (OM_EmpMaster) and the pay master screen
-- (OM_PayMst) store once approved, until those screens run from the start; the examples of
-- OM_PerBenefit and OM_SurrenderLev read them. Run: sqlite3 DATABASE < examples/payroll_r1.sql
INSERT INTO SAM_tEmpMaster (EmpNo, BranchId, EmpName, EmpType, EmpDOJ, SBNO, Approve) VALUES ('R1', '01', 'Anita Rao', 'Regular', '2020-07-01', 'SB1001', 'Y');
INSERT INTO PAY_tPayMst (EmpNo, BranchID, Basic, Approve) VALUES ('R1', '01', '30000', 'Y');
