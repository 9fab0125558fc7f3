-- Schema of the import progress database Progress.mdb, created with: sqlite3 Progress.Mdb < Progress.sql
-- Types map to DAO field types; index "T_I" is the Jet index I of table T.

CREATE TABLE Status (
  TaskID TEXT(50),
  ProgressCount SINGLE
);
CREATE UNIQUE INDEX "Status_TaskID" ON Status (TaskID);
