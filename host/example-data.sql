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
-- Cashier transactions: operations of the menus (HM4 receipt, HM5 payment, HM6 cash opening,
-- HM7 cash closure), their GL heads, customer accounts S1001 (B1), S2001 (B2, for the other-branch
-- menus) and S1003 (closed), payments needing a second person's authorization, and cashier C2's
-- login (password "pass2") for the cash opening.
INSERT INTO SAM_tOprtn (OprtnID, OprtnName, MnuID, PrdID, OprtnType, ShowApprop, EntryAllowed) VALUES
    ('CSHRCPT', 'Cash receipt', 'HM4', 'SB01', 'RECEIPTS', 'Y', 'Y'),
    ('CSHPAY', 'Cash payment', 'HM5', 'SB01', 'PAYMENTS', 'Y', 'N'),
    ('CSHOPEN', 'Cash opening', 'HM6', 'CSH01', 'OPENING', 'N', 'N'),
    ('CSHCLOSE', 'Cash closure', 'HM7', 'CSH01', 'CASHCLOSE', 'N', 'N');
INSERT INTO SAM_tOprtnOptn VALUES ('CSHRCPT', 'Principal', 'Y', 1), ('CSHPAY', 'Principal', 'Y', 1), ('CSHOPEN', 'Cash', 'Y', 1), ('CSHCLOSE', 'Cash', 'Y', 1);
INSERT INTO SAM_tAcct VALUES ('B1', 'SB01', 'S1001', 'Ravi Kumar', 'CUS01', 'O', '2024-01-10'),
    ('B2', 'SB01', 'S2001', 'Asha Rao', 'CUS02', 'O', '2023-06-01'), ('B1', 'SB01', 'S1003', 'Old Account', 'CUS03', 'C', '2020-02-01');
INSERT INTO CSH_tDenmReq VALUES ('CSHRCPT', 'Y'), ('CSHPAY', 'Y'), ('CSHOPEN', 'Y'), ('CSHCLOSE', 'Y');
INSERT INTO FRW_tTxnApprv VALUES ('CSHPAY', 'Y');
INSERT INTO SAM_tUser VALUES ('C2', encode(sha256('pass2'), 'hex'));
