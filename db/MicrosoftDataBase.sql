-- CalbeNor registry database (MicrosoftDataBase): REG_Machine maps a terminal SN to the HR database it belongs to.

CREATE TABLE REG_Machine (
    SN nvarchar(50) NOT NULL PRIMARY KEY,
    TDBName nvarchar(128) NULL,
    ServerName nvarchar(128) NULL,
    UserID nvarchar(128) NULL,
    PWD nvarchar(128) NULL,
    Status int NULL
)
GO
