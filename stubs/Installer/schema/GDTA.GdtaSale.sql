-- GDTA tables of the GDta stand-in: contacts, their attributes and addresses (used by GdtaSale's person2Client).
CREATE TABLE Contact (ContactID TEXT PRIMARY KEY, ClientCode TEXT, UpdateNeeded INTEGER);
CREATE TABLE ContactAttribute (ContactID TEXT, Name TEXT, Value TEXT, PRIMARY KEY (ContactID, Name));
-- The newest address of a contact is the one with the largest AddressID.
CREATE TABLE ContactAddress (
  AddressID INTEGER PRIMARY KEY AUTOINCREMENT, ContactID TEXT, Region TEXT, FirstAddress TEXT,
  SecondAddress TEXT, ThirdAddress TEXT, FourthAddress TEXT, City TEXT, PostalCode TEXT, Country TEXT)
