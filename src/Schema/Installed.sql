-- The installed parts database, plainest form: valid for SQL Server and SQLite.
-- Documents.version is text: it may be an integer or dotted ("1.2.3").
CREATE TABLE Categories (id_cat INT PRIMARY KEY, aGUID NVARCHAR(50), branch NVARCHAR(255), scatalog NVARCHAR(50));
CREATE TABLE Documents (id_doc INT PRIMARY KEY, id_cat INT, aGUID NVARCHAR(50), version NVARCHAR(20), Partname NVARCHAR(255), id_file INT, SourceFilePath NVARCHAR(260), FilePath NVARCHAR(260), Status INT);
CREATE TABLE lngDoc (id_doc INT, id_lang INT);
