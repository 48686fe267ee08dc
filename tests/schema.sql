CREATE TABLE Categories (
    CategoryID int IDENTITY(1,1) PRIMARY KEY,
    CategoryName nvarchar(15) NOT NULL,
    Picture image NULL
);
CREATE TABLE Products (
    ProductID int IDENTITY(1,1) PRIMARY KEY,
    ProductName nvarchar(40) NOT NULL,
    CategoryID int NULL REFERENCES Categories(CategoryID),
    UnitPrice money NULL DEFAULT (0),
    Weight decimal(10, 2) NULL,
    Discontinued bit NOT NULL DEFAULT (0),
    Added datetime NULL
);
INSERT INTO Categories (CategoryID, CategoryName) VALUES (1, 'Beverages');
INSERT INTO Products (ProductID, ProductName, CategoryID, Discontinued) VALUES (1, 'Chai', 1, 0);
