-- The request log: one row a logged call, its request and response as sent. SQLite, where the
-- SQL Server Compact stand-in keeps the log, numbers the rows from 1 through its INTEGER PRIMARY KEY.
CREATE TABLE log (
  id INTEGER PRIMARY KEY,
  contenttype nvarchar(100) NOT NULL,
  charset nvarchar(50) NOT NULL,
  request image,
  response image
);
