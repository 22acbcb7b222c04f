-- GSafe at 19.0.0 (UserService was dropped by 11.0.0): the services and the profiles holding them.
CREATE TABLE Service (Code varchar(64) not null primary key, Flag char(32) not null, Label varchar(255) null)
;
INSERT INTO Service VALUES ('SGDUser', '80000000000000000000000000000000', 'Users')
;
CREATE TABLE ProfileService (Profile_CompanyCode char(12) not null, Profile_Code char(5) not null,
  Service_Code varchar(64) not null, primary key (Profile_CompanyCode, Profile_Code, Service_Code))
