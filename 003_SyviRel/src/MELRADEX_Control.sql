CREATE TABLE MELRADEX_Control (
  ItemName nvarchar(255) NOT NULL PRIMARY KEY,
  IntegerValue int NULL,
  CurrencyValue money NULL,
  FloatValue float NULL,
  DateValue datetime NULL,
  StringValue nvarchar(255) NULL,
  ItemDescription nvarchar(255) NULL,
  LastAltered datetime NULL,
  LastUser nvarchar(255) NULL
)
