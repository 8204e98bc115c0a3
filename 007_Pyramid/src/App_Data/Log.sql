-- The request log: one row a logged call, its request and response as sent.
CREATE TABLE log (
  id int IDENTITY(1,1) PRIMARY KEY,
  contenttype nvarchar(100) NOT NULL,
  charset nvarchar(50) NOT NULL,
  request image,
  response image
);
