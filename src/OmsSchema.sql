-- The OMS tables and columns that clsUtilities' queries read, in SQL that both SQL Server and SQLite accept.
CREATE TABLE cmnDailyOperations ([Date] DATETIME NOT NULL);

CREATE TABLE OrdersStatus (
    id INT NOT NULL, OrderIdentifier NVARCHAR(50), CharCode NVARCHAR(20), custInternalNo BIGINT NOT NULL,
    AccountType INT NOT NULL, Market INT NOT NULL, Status INT NOT NULL, Executed INT NOT NULL, Price FLOAT,
    [Date] DATETIME NOT NULL, Side INT, Active INT NOT NULL);

CREATE TABLE PostedOrdersStatus (
    id INT NOT NULL, CharCode NVARCHAR(20), custInternalNo BIGINT NOT NULL, Market INT NOT NULL,
    [Date] DATETIME NOT NULL, Active INT NOT NULL);

CREATE TABLE MarketWatch (
    SecuritySymbol NVARCHAR(20) NOT NULL, SecurityCode BIGINT NOT NULL, ISINCode NVARCHAR(12),
    Market INT NOT NULL, Active INT NOT NULL);
