-- A delivered parts database (DDB), plainest form: valid for SQL Server and SQLite.
CREATE TABLE Categories (id_cat INT PRIMARY KEY, aGUID NVARCHAR(50), branch NVARCHAR(255), scatalog NVARCHAR(50));
CREATE TABLE Documents (id_doc INT PRIMARY KEY, id_cat INT, aGUID NVARCHAR(50), version INT, id_file INT, id_part INT);
CREATE TABLE PartNames (id_part INT PRIMARY KEY, partname NVARCHAR(255));
CREATE TABLE Changes (id_doc INT, id_change INT, Version INT);
CREATE TABLE ChangeList (ID_change INT PRIMARY KEY, Description NVARCHAR(255), Priority INT);
CREATE TABLE Filenames (id_file INT PRIMARY KEY, filename NVARCHAR(255));
CREATE TABLE DBconfig (Version INT);
