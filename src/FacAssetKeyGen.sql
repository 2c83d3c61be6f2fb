-- The tables that FacAssetKeyGen reads, with only the columns it uses (T-SQL for SQL Server).
CREATE TABLE tblFALookup (
    LookupCat NVARCHAR(50) NOT NULL,
    LookupKey NVARCHAR(50) NOT NULL,
    Description NVARCHAR(255) NULL
);
CREATE TABLE tblFAAssets (
    Asset NVARCHAR(100) NOT NULL PRIMARY KEY
);
