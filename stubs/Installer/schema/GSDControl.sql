-- GSDControl at 19.0.0: the Config table that 20.0.0 gives SqlLogin.
CREATE TABLE Config (SqlPassword varchar(255) null)
;
INSERT INTO Config (SqlPassword) VALUES ('')
