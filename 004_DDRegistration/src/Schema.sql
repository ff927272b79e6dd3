-- The tables that DDRegistration reads and writes, in their plainest form.
-- XIni: settings, each a value stored under an owner and a name.
CREATE TABLE XIni (
  Owner nvarchar(128) NOT NULL,
  Name nvarchar(128) NOT NULL,
  Value nvarchar(4000) NULL,
  Text nvarchar(4000) NULL
);
-- MBUser: users and groups; a group has UserType 'Г'.
CREATE TABLE MBUser (
  UserID int NOT NULL PRIMARY KEY,
  UserKod nvarchar(128) NOT NULL,
  UserType nchar(1) NOT NULL,
  UserName nvarchar(255) NULL,
  GroupCategory nvarchar(255) NULL
);
