-- The SnipPit database: run in a database named SnipPit.
CREATE TABLE Authors (
    Author nvarchar(32) PRIMARY KEY
);

CREATE TABLE Languages (
    Language nvarchar(32) PRIMARY KEY
);

CREATE TABLE Snippets (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(255),
    Author nvarchar(32) REFERENCES Authors,
    Language nvarchar(32) REFERENCES Languages,
    Private smallint,
    Description ntext,
    Notes ntext,
    Code ntext
);

CREATE TABLE Keywords (
    ID int REFERENCES Snippets,
    Keyword nvarchar(255)
);
