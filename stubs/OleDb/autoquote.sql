-- AutoQuote's quotes database (AqQte.mdb) as far as VELLABEX's ImagePlus reads and writes it, for
-- the SQLite file that the OleDb stand-in opens in place of the Jet file. AqNotes.mdb needs no
-- table: any SQLite file, an empty one too, will do.
CREATE TABLE ovd (Est_no INTEGER, Job_no NVARCHAR(20), Job_status NVARCHAR(1), Owner NVARCHAR(100), Vehicle NVARCHAR(50), Model NVARCHAR(50), Rego NVARCHAR(20), Remarks NVARCHAR(4000));
