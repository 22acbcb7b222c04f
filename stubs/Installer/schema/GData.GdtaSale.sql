-- GData table of the GData stand-in: the items of each company's info lists (CTYPE: client types).
CREATE TABLE InfoListItem (CompanyCode TEXT, ListCode TEXT, ItemCode TEXT, PRIMARY KEY (CompanyCode, ListCode, ItemCode))
