-- Example data for the sample requests: branch B1 on business date 2026-12-15, its vault
-- account V100, cashiers C1 (account A100, with cash on its counter) and C2 (nothing yet).
INSERT INTO CSH_tBranch VALUES ('B1', 'Main Branch', 'INR'), ('B2', 'City Branch', 'INR');
INSERT INTO CSH_tDenmReq VALUES ('1', 'Y');
INSERT INTO CSH_tGenAcct VALUES ('VLT', 'V100');
INSERT INTO CSH_tCashierEntity (BrID, CashierID, CashierName, PrdID, AcctID, CyID, AuthYN, CrtdBy, CrtdDt)
VALUES ('B1', 'C1', 'First Cashier', 'CSH01', 'A100', 'INR', 'Y', 'U1', '2026-12-01'),
       ('B1', 'C2', 'Second Cashier', 'CSH01', 'A200', 'INR', 'Y', 'U1', '2026-12-01');
INSERT INTO CSH_tCshDetl (BrID, BusnDt, CshrID, InsGrpID, RecType) VALUES ('B1', '2026-12-15', 'C1', 'G1', 'TCSH');
-- C1's counter is closed, so the vault can close once opened; open it with Status 'O' to see V053.
UPDATE CSH_tCshDetl SET Status = 'C';
INSERT INTO CSH_tDenomDetl (DenomType, RefID, BrID, BusnDt, CyID, Denom, RecdCnt, RecdAmt, IssdCnt, IssdAmt) VALUES
    ('CSH', 'G1', 'B1', '2026-12-15', 'INR', 500, 4, 2000, 0, 0),
    ('CSH', 'G1', 'B1', '2026-12-15', 'INR', 100, 10, 1000, 2, 200),
    ('VLT', 'V100', 'B1', '2026-12-15', 'INR', 2000, 50, 100000, 0, 0),
    ('VLT', 'V100', 'B1', '2026-12-15', 'INR', 500, 100, 50000, 4, 2000);
