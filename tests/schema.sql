CREATE TABLE Categories (
    CategoryID int IDENTITY(1,1) PRIMARY KEY,
    CategoryName nvarchar(15) NOT NULL
);
CREATE TABLE Suppliers (
    SupplierID int IDENTITY(1,1) PRIMARY KEY,
    CompanyName nvarchar(40) NOT NULL
);
CREATE TABLE Products (
    ProductID int IDENTITY(1,1) PRIMARY KEY,
    ProductName nvarchar(40) NOT NULL,
    SupplierID int NULL REFERENCES Suppliers(SupplierID),
    CategoryID int NULL REFERENCES Categories(CategoryID),
    UnitPrice money NULL DEFAULT (0),
    Weight decimal(10, 2) NULL,
    Discontinued bit NOT NULL DEFAULT (0),
    Added datetime NULL
);
INSERT INTO Categories (CategoryID, CategoryName) VALUES (1, 'Beverages');
INSERT INTO Suppliers (SupplierID, CompanyName) VALUES (1, 'Exotic Liquids');
INSERT INTO Products (ProductID, ProductName, SupplierID, CategoryID, Discontinued) VALUES (1, 'Chai', 1, 1, 0);
CREATE TABLE Photos (
    PhotoID int IDENTITY(1,1) PRIMARY KEY,
    Caption nvarchar(40) NOT NULL,
    Picture image NOT NULL,
    Thumbnail image NULL
);
