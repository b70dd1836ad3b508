-- The song database (song.mdb), made with: sqlite3 song.mdb < song.sql
-- Tbl_Song has the older 14-field layout; the program adds Song_LastPlay and qty_SongNew on first open.
CREATE TABLE Tbl_Type (Type_ID INTEGER PRIMARY KEY, Type_Title TEXT);
-- Singer_Sex: 0 female, 1 male, 2 group
CREATE TABLE Tbl_Singer (Singer_ID INTEGER PRIMARY KEY, Singer_Name TEXT, Singer_Sex INTEGER, Singer_Stroke INTEGER);
CREATE TABLE Tbl_Song (Song_ID TEXT PRIMARY KEY, Song_Word INTEGER, Song_Title TEXT, Song_Type INTEGER, Song_Volume INTEGER,
  Song_Channel INTEGER, Song_Singer INTEGER, Song_SingerList TEXT, Song_Path TEXT, Song_FileName TEXT,
  Song_Count INTEGER DEFAULT 0, Song_CreateDate DATETIME, Song_Stroke INTEGER, Song_Juyin TEXT);
INSERT INTO Tbl_Type VALUES (1, '國　語'), (2, '台　語'), (3, '粵　語'), (4, '英　語');
