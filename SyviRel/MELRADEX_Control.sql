CREATE TABLE MELRADEX_Control (
  ItemName nvarchar(255) NOT NULL PRIMARY KEY,
  IntegerValue int NOT NULL DEFAULT 0,
  CurrencyValue money NOT NULL DEFAULT 0,
  FloatValue float NOT NULL DEFAULT 0,
  DateValue datetime NOT NULL DEFAULT '1900-01-01',
  StringValue nvarchar(255) NOT NULL DEFAULT '',
  ItemDescription nvarchar(255) NULL,
  LastAltered datetime NULL,
  LastUser nvarchar(255) NULL
)
