-- GACDTA at 19.0.0: the service URLs and notification settings that 20.0.0 drops.
CREATE TABLE Config (PointOfSaleName varchar(64) null, InventoryServiceURL varchar(255) null,
  PermissionServiceURL varchar(255) null, ContactServiceURL varchar(255) null, SalesServiceURL varchar(255) null)
;
INSERT INTO Config VALUES ('POS1', 'http://localhost/inventory', 'http://localhost/permission',
  'http://localhost/contact', 'http://localhost/sales')
;
CREATE TABLE Notification (ShortName varchar(64) null, UserName varchar(64) null, Password varchar(64) null,
  ConfigurationServiceURL varchar(255) null, LastCall datetime not null)
;
INSERT INTO Notification VALUES ('DTA', 'notify', 'secret', 'http://localhost/configuration', '2000-01-01 00:00:00')
