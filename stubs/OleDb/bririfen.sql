-- The BririFen database as far as VELLABEX reads and writes it, for the SQLite files that the
-- OleDb stand-in (OleDb.vb) opens in place of SQL Server: sqlite3 BririFen.db < bririfen.sql
CREATE TABLE Config (Name NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Data NVARCHAR(4000), Modified DATETIME);
CREATE TABLE CloudQueue (ID INTEGER PRIMARY KEY, TableName NVARCHAR(50), RowID NVARCHAR(50), Action NVARCHAR(10), IsProcessing BIT NOT NULL DEFAULT 0);
CREATE TABLE CommLog (ID INTEGER PRIMARY KEY, UserID INTEGER, JobID INTEGER, MessageID INTEGER, SmsID INTEGER, DateTimeSentReceived DATETIME, DateSentReceived DATE, MessageType INTEGER, Sender NVARCHAR(50), Receiver NVARCHAR(50), Message NVARCHAR(4000), IsUnread BIT NOT NULL DEFAULT 0, IsInbound BIT NOT NULL DEFAULT 0);
CREATE TABLE Messages (ID INTEGER PRIMARY KEY, SendDate DATETIME, SenderDeviceName NVARCHAR(50), SenderID INTEGER, RecipientID INTEGER, Message NVARCHAR(4000), IsUnread BIT NOT NULL DEFAULT 0);
CREATE TABLE Jobs (ID INTEGER PRIMARY KEY, EstNum INTEGER, JobNum INTEGER, Status NVARCHAR(1), Customer NVARCHAR(100), Vehicle NVARCHAR(50), Model NVARCHAR(50), Rego NVARCHAR(20), OriginEMS NVARCHAR(10), IsLocked BIT NOT NULL DEFAULT 0);
CREATE TABLE Notes (ID INTEGER PRIMARY KEY, JobID INTEGER, Created DATETIME, Details NVARCHAR(4000));
CREATE TABLE LoggedOn (ID INTEGER PRIMARY KEY, UserID INTEGER);

INSERT INTO Config (Name, Data) VALUES ('DBVersion', '2.50'), ('ClientCode', ''), ('SubscriptionKey', ''),
    ('ClientHash', ''), ('ClientName', ''), ('ClientBN', ''), ('ClientCountry', ''),
    ('ClientWorkstations', ''), ('Features', ''), ('QuotingSoftware', ''), ('SyncPath', ''),
    ('ImagePath', '');
