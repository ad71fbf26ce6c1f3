-- SSI: the vendors that Oracle.aspx reads from SQL Server, for the SQL Server stand-in.
CREATE TABLE SUN_SAP_VENDORS (
    VendorID INT PRIMARY KEY,
    VendorName NVARCHAR(60) COLLATE NOCASE,
    City NVARCHAR(30) COLLATE NOCASE,
    Balance MONEY
);
INSERT INTO SUN_SAP_VENDORS
WITH RECURSIVE Number(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM Number WHERE i < 15)
SELECT 100 + i, 'Vendor ' || i, 'City ' || (i % 4 + 1), round(i * 250.5, 2)
FROM Number;
