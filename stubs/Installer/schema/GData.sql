-- GData at 19.0.0: the companies (rows added per company by the installer), the services they
-- hold, and MoreInfo that 20.0.0 gives PersonalData.
CREATE TABLE Company (Code char(5) not null primary key)
;
CREATE TABLE CompanyService (Company_Code char(5) not null, Service_Code varchar(64) not null,
  primary key (Company_Code, Service_Code))
;
CREATE TABLE MoreInfo (CompanyCode char(5) not null, Code char(5) not null, primary key (CompanyCode, Code))
