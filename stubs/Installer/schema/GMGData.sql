-- The model message base: labels by domain and code, one column a language (rows added by the installer).
CREATE TABLE Message (Domain smallint not null, Code smallint not null, French varchar(255) null,
  English varchar(255) null, primary key (Domain, Code))
