-- GGClient tables of the GGCLient stand-in (used by GdtaSale's person2Client).
CREATE TABLE Client (
  Code TEXT PRIMARY KEY, CompanyCode TEXT, CExternalRef TEXT, Name TEXT, SurName TEXT, Sex TEXT,
  MobilNumber TEXT, Mail TEXT, TelephonNumber TEXT, Address1 TEXT, Address2 TEXT, Address3 TEXT,
  Address4 TEXT, Town TEXT, PostCode TEXT, Country_ListCode TEXT, ClientType TEXT,
  Mailing INTEGER, NPAI INTEGER, BirthDate DATETIME, CardQuantity INTEGER, OrderDate DATETIME);
CREATE TABLE ClientConfig (CardQuantity INTEGER);
INSERT INTO ClientConfig (CardQuantity) VALUES (1);
-- Kind/DTA code -> Flexible code (COUNT: countries).
CREATE TABLE FlexTranslater (Kind TEXT, DCode TEXT, FCode TEXT, PRIMARY KEY (Kind, DCode));
INSERT INTO FlexTranslater (Kind, DCode, FCode) VALUES ('COUNT', 'FR', 'FRA');
INSERT INTO FlexTranslater (Kind, DCode, FCode) VALUES ('COUNT', 'BE', 'BEL');
INSERT INTO FlexTranslater (Kind, DCode, FCode) VALUES ('COUNT', 'CH', 'CHE');
INSERT INTO FlexTranslater (Kind, DCode, FCode) VALUES ('COUNT', 'DE', 'DEU');
INSERT INTO FlexTranslater (Kind, DCode, FCode) VALUES ('COUNT', 'GB', 'GBR')
