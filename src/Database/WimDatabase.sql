-- The WIM database tables that the library reads and writes, beside those of BomTables.sql.
-- UpdateNumber is the job log's autonumber.
CREATE TABLE SYS_JOB_LOG (
    UpdateNumber INTEGER PRIMARY KEY, UpdateDate DATETIME, Updater TEXT, ExecutingFlag INTEGER,
    StatusCode INTEGER, StatusDesc TEXT, TaskName TEXT, JobName TEXT, ResultCode INTEGER
);
CREATE TABLE SYS_TABLE (
    TableName TEXT, StatusCode INTEGER, TableStatus TEXT, RecordCount INTEGER, UpdateDate DATETIME,
    Updater TEXT, UpdateNumber INTEGER, UpdateProduct TEXT
);
INSERT INTO SYS_TABLE (TableName, StatusCode, RecordCount) VALUES
    ('denkiowner', 0, 0), ('ejsiaowner', 0, 0), ('ejsiapurchase', 0, 0), ('pin', 0, 0), ('acsry', 0, 0);
CREATE TABLE MST_STATUS (StatusCode INTEGER, StatusName TEXT);
INSERT INTO MST_STATUS VALUES (0, 'None'), (3, 'Processing'), (5, 'Finished'), (6, 'Error');
-- The drawing tables and WP_TERM, where the codes in use are taken from.
CREATE TABLE TBL_CircuitSymbol (D_CODE TEXT);
CREATE TABLE TBL_PIN (D_CODE TEXT);
CREATE TABLE TBL_PanelSymbol (B_CODE TEXT);
CREATE TABLE TBL_Panel3DComponent (CODE TEXT);
CREATE TABLE WP_TERM (DCODE TEXT);
