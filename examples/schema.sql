CREATE TABLE Categories (
    CategoryID int IDENTITY(1,1) PRIMARY KEY,
    CategoryName nvarchar(15) NOT NULL,
    Description ntext NULL
);
CREATE TABLE Suppliers (
    SupplierID int IDENTITY(1,1) PRIMARY KEY,
    CompanyName nvarchar(40) NOT NULL,
    Phone nvarchar(24) NULL
);
CREATE TABLE Products (
    ProductID int IDENTITY(1,1) PRIMARY KEY,
    ProductName nvarchar(40) NOT NULL,
    SupplierID int NULL REFERENCES Suppliers(SupplierID),
    CategoryID int NULL REFERENCES Categories(CategoryID),
    UnitPrice money NULL DEFAULT (0),
    Discontinued bit NOT NULL DEFAULT (0)
);
