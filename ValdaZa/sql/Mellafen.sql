-- The navigator database's tables as the loader reads them.
CREATE TABLE Programs (
    Environment varchar(50) NOT NULL,
    ProgramName varchar(50) NOT NULL,
    Status varchar(10) NOT NULL,
    DateTime datetime NOT NULL,
    Program image NULL
);

CREATE TABLE SecUser (
    UserID varchar(50) NOT NULL PRIMARY KEY,
    BinPath varchar(255) NULL
);
