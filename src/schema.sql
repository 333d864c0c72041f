-- The tables that the library's own SQL names, with their columns as the code uses them.
CREATE TABLE maxid (tablename VARCHAR(100) NOT NULL PRIMARY KEY, maxid INTEGER NOT NULL);
CREATE TABLE sharc_translation (sourcepage VARCHAR(255) NOT NULL, translationkey VARCHAR(255) NOT NULL, value_FR VARCHAR(255), value_EN VARCHAR(255), value_NL VARCHAR(255), value_DE VARCHAR(255), PRIMARY KEY (sourcepage, translationkey));
CREATE TABLE star_log_activity (userId INTEGER, Ip VARCHAR(50), url VARCHAR(255), logdetail VARCHAR(4000), os VARCHAR(255));
CREATE TABLE Fin_Activity_Log (userId INTEGER, Ip VARCHAR(50), url VARCHAR(255), logdetail VARCHAR(4000), os VARCHAR(255), Company_Id INTEGER);
CREATE TABLE FIN_CLIENT_DOCUMENT (Document_Id INTEGER NOT NULL PRIMARY KEY, Description VARCHAR(255));
CREATE TABLE fin_client_document_detail (Document_Id INTEGER NOT NULL, DocumentDetail_Id INTEGER NOT NULL, Description VARCHAR(255), PRIMARY KEY (Document_Id, DocumentDetail_Id));
CREATE TABLE [User] (User_ID INTEGER NOT NULL PRIMARY KEY, UserName VARCHAR(50), Password VARCHAR(32), Role CHAR(1), Email VARCHAR(100), BirthDate DATETIME, Active INTEGER, GroupId INTEGER);
