-- Schema version 2: rental orders and their lines, events, invoices and payments.
-- Days are text 'yyyy-MM-dd'; times are UTC text 'yyyy-MM-dd HH:mm:ss' (CURRENT_TIMESTAMP).
CREATE TABLE RentalOrders (
    Id INTEGER PRIMARY KEY,
    RowVersion INTEGER NOT NULL DEFAULT 1,
    OrderCode TEXT NOT NULL UNIQUE,
    ContractCode TEXT UNIQUE,
    CustomerId INTEGER NOT NULL REFERENCES Customers(Id),
    CustomerName TEXT NOT NULL,
    StartDate TEXT NOT NULL,
    EndDate TEXT NOT NULL,
    BillingMode TEXT NOT NULL DEFAULT 'ONCE' CHECK (BillingMode IN ('ONCE', 'MONTH')),
    Status TEXT NOT NULL DEFAULT 'RESERVED' CHECK (Status IN ('RESERVED', 'CONTRACTED', 'DISPATCHED', 'RETURNED', 'CANCELLED')),
    Memo TEXT NOT NULL DEFAULT '',
    DispatchedDate TEXT,
    ReturnedDate TEXT,
    CreatedAt TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE RentalLines (
    Id INTEGER PRIMARY KEY,
    OrderId INTEGER NOT NULL REFERENCES RentalOrders(Id),
    ProductId INTEGER NOT NULL REFERENCES Products(Id),
    ProductName TEXT NOT NULL DEFAULT '',
    AssetId INTEGER REFERENCES Assets(Id),
    AssetCode TEXT NOT NULL DEFAULT '',
    Quantity INTEGER NOT NULL CHECK (Quantity > 0),
    UnitPrice INTEGER NOT NULL DEFAULT 0
);
CREATE INDEX IX_RentalLines_Order ON RentalLines(OrderId);
CREATE INDEX IX_RentalLines_Product ON RentalLines(ProductId);
CREATE INDEX IX_RentalLines_Asset ON RentalLines(AssetId);

CREATE TABLE RentalEvents (
    Id INTEGER PRIMARY KEY,
    OrderId INTEGER NOT NULL REFERENCES RentalOrders(Id),
    EventType TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT '',
    UserId INTEGER NOT NULL REFERENCES Users(Id),
    CreatedAt TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);
CREATE INDEX IX_RentalEvents_Order ON RentalEvents(OrderId);

CREATE TABLE Invoices (
    Id INTEGER PRIMARY KEY,
    InvoiceCode TEXT NOT NULL UNIQUE,
    OrderId INTEGER NOT NULL REFERENCES RentalOrders(Id),
    InvoiceKind TEXT NOT NULL CHECK (InvoiceKind IN ('ONCE', 'MONTH', 'EXTRA')),
    PeriodKey TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT '',
    Amount INTEGER NOT NULL CHECK (Amount >= 0),
    DueDate TEXT NOT NULL,
    CreatedAt TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);
CREATE INDEX IX_Invoices_Order ON Invoices(OrderId);

CREATE TABLE Payments (
    Id INTEGER PRIMARY KEY,
    InvoiceId INTEGER NOT NULL REFERENCES Invoices(Id),
    Amount INTEGER NOT NULL CHECK (Amount > 0),
    Method TEXT NOT NULL CHECK (Method IN ('CASH', 'TRANSFER', 'CARD', 'OTHER')),
    Note TEXT NOT NULL DEFAULT '',
    UserId INTEGER NOT NULL REFERENCES Users(Id),
    IsVoided INTEGER NOT NULL DEFAULT 0,
    VoidReason TEXT,
    VoidedAt TEXT,
    VoidedBy INTEGER REFERENCES Users(Id),
    CreatedAt TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);
CREATE INDEX IX_Payments_Invoice ON Payments(InvoiceId);
