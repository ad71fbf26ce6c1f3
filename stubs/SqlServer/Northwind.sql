-- Northwind: customers, products and orders for the SQL Server stand-in.
CREATE TABLE Customers (
    CustomerID NVARCHAR(5) COLLATE NOCASE PRIMARY KEY,
    CompanyName NVARCHAR(40) COLLATE NOCASE,
    ContactName NVARCHAR(30) COLLATE NOCASE,
    City NVARCHAR(15) COLLATE NOCASE,
    Country NVARCHAR(15) COLLATE NOCASE
);
INSERT INTO Customers VALUES
    ('ALFKI', 'Alfreds Futterkiste', 'Maria Anders', 'Berlin', 'Germany'),
    ('ANATR', 'Ana Trujillo Emparedados y helados', 'Ana Trujillo', 'Mexico D.F.', 'Mexico'),
    ('BERGS', 'Berglunds snabbkop', 'Christina Berglund', 'Lulea', 'Sweden'),
    ('BLAUS', 'Blauer See Delikatessen', 'Hanna Moos', 'Mannheim', 'Germany'),
    ('BONAP', 'Bon app''', 'Laurence Lebihan', 'Marseille', 'France'),
    ('CHOPS', 'Chop-suey Chinese', 'Yang Wang', 'Bern', 'Switzerland');

CREATE TABLE Products (
    ProductID INT PRIMARY KEY,
    ProductName NVARCHAR(40) COLLATE NOCASE,
    UnitPrice MONEY,
    UnitsInStock SMALLINT
);
INSERT INTO Products VALUES
    (1, 'Chai', 18.00, 39),
    (2, 'Chang', 19.00, 17),
    (3, 'Aniseed Syrup', 10.00, 13),
    (4, 'Chef Anton''s Cajun Seasoning', 22.00, 53),
    (5, 'Grandma''s Boysenberry Spread', 25.00, 120),
    (6, 'Northwoods Cranberry Sauce', 40.00, 6),
    (7, 'Ikura', 31.00, 31),
    (8, 'Queso Cabrales', 21.00, 22);

CREATE TABLE Orders (
    OrderID INT PRIMARY KEY,
    CustomerID NVARCHAR(5) COLLATE NOCASE,
    OrderDate DATETIME,
    Freight MONEY,
    ShipCity NVARCHAR(15) COLLATE NOCASE
);
-- 60 orders, three days apart from 1996-07-04, spread over the customers.
INSERT INTO Orders
WITH RECURSIVE Number(i) AS (SELECT 0 UNION ALL SELECT i + 1 FROM Number WHERE i < 59),
     Customer(n, CustomerID, City) AS (SELECT (SELECT count(*) FROM Customers Before WHERE Before.CustomerID < c.CustomerID),
                                              CustomerID, City FROM Customers c)
SELECT 10248 + i, CustomerID, datetime('1996-07-04', '+' || (i * 3) || ' days'), round(5 + i * 1.25, 2), City
FROM Number JOIN Customer ON n = i % 6;
