USE obrivia;
-- Searches, their filters, presets and saved searches of the lists.

-- A search of an object (the default child of a collection): its filters, and a where that it always
-- applies ({UserId} is the searching user's id).
CREATE TABLE searches (
  searchid CHAR(36) PRIMARY KEY,
  objectname VARCHAR(100) NOT NULL,
  name VARCHAR(100) NOT NULL,
  description VARCHAR(200) NOT NULL DEFAULT '',
  searchwhere VARCHAR(2000) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0
);

-- The filters of a search. filtertype gives the operator a filter takes when the browser names none:
-- text (contains), list (in), interval (between two values), equal. A property of another object than
-- the search's reaches the search's table through sqlwhere, where {filter} stands for its condition.
-- A profile uses a filter when it may view the property's object and the property (propertyrights).
CREATE TABLE searchproperties (
  searchid CHAR(36) NOT NULL,
  objectname VARCHAR(100) NOT NULL,
  propertyname VARCHAR(100) NOT NULL,
  filtertype VARCHAR(20) NOT NULL DEFAULT 'text',
  sqlwhere VARCHAR(2000) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (searchid, objectname, propertyname)
);

-- Presets: named wheres of an object that the toolbars of its lists offer ({UserId}... are the user's vars).
CREATE TABLE presets (
  presetid INT AUTO_INCREMENT PRIMARY KEY,
  objectname VARCHAR(100) NOT NULL,
  presetname VARCHAR(100) NOT NULL,
  title VARCHAR(200) NOT NULL DEFAULT '',
  presetwhere VARCHAR(2000) NOT NULL DEFAULT '',
  iconclass VARCHAR(100) NOT NULL DEFAULT '',
  iconname VARCHAR(100) NOT NULL DEFAULT '',
  titleclass VARCHAR(100) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  UNIQUE KEY (objectname, presetname)
);

-- Filter values of a search that a user saved (values: the filters as the browser sends them, in JSON);
-- a generic one is offered to every user.
CREATE TABLE savedsearches (
  id INT AUTO_INCREMENT PRIMARY KEY,
  searchid CHAR(36) NOT NULL,
  userid INT NULL,
  name VARCHAR(100) NOT NULL,
  `values` TEXT NOT NULL,
  generic BIT NOT NULL DEFAULT 0
);

INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('Searches', 'searches', 'searchid', 'OBRIVIA', 1, 'Search', '', 'Searches', 'fa-search', ''),
  ('Search', 'searches', 'searchid', 'OBRIVIA', 0, '', 'Searches', 'Search', 'fa-search', ''),
  ('Presets', 'presets', 'presetid', 'OBRIVIA', 1, 'Preset', '', 'Presets', 'fa-filter', ''),
  ('Preset', 'presets', 'presetid', 'OBRIVIA', 0, '', 'Presets', 'Preset', 'fa-filter', '');

DELIMITER //

-- The saved searches of an object (or of a collection's default child): the user's own and the generic ones.
CREATE PROCEDURE spGetSavedSearches(IN ObjectName VARCHAR(100), IN UserId INT)
BEGIN
  SELECT v.id, v.searchid, v.name, v.`values`, v.generic
    FROM savedsearches v
    JOIN searches s ON s.searchid = v.searchid
    LEFT JOIN objects o ON o.objectname = ObjectName
   WHERE (s.objectname = ObjectName OR s.objectname = o.defaultchild)
     AND (v.userid = UserId OR v.generic = 1)
   ORDER BY v.generic, v.name;
END //

-- The presets of an object, in their order (the name under the column that PresetToken.PresetName names).
CREATE PROCEDURE spGetPresets(IN ObjectName VARCHAR(100))
BEGIN
  SELECT p.presetname AS `[presetname] = `, p.title, p.objectname, p.iconclass, p.iconname, p.titleclass, p.ordering
    FROM presets p
   WHERE p.objectname = ObjectName
   ORDER BY p.ordering, p.presetname;
END //

DELIMITER ;

-- Demo: a search of customers and one of orders, presets of customers, saved searches, a filter dependency.
INSERT INTO searches (searchid, objectname, name, description, searchwhere, ordering) VALUES
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 'Customer', 'Find customers', 'Customers by name, place and date', '', 1),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a02', 'Order', 'Find orders', 'Orders by date, amount and country', '[amount] > 0', 1);

INSERT INTO searchproperties (searchid, objectname, propertyname, filtertype, sqlwhere, ordering) VALUES
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 'Customer', 'name', 'text', '', 1),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 'Customer', 'country', 'list', '', 2),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 'Customer', 'city', 'list', '', 3),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 'Customer', 'createdon', 'dateinterval', '', 4),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a02', 'Order', 'orderdate', 'dateinterval', '', 1),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a02', 'Order', 'amount', 'numberinterval', '', 2),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a02', 'Customer', 'country', 'list',
   '[customerid] in (select [customerid] from [customers] where {filter})', 3);

INSERT INTO presets (objectname, presetname, title, presetwhere, iconclass, iconname, titleclass, ordering) VALUES
  ('Customer', 'Spanish', 'Spanish customers', '[country] = ''Spain''', 'fa', 'fa-flag', 'text-warning', 1),
  ('Customer', 'Recent', 'New customers', '[createdon] >= ''2026-03-01''', 'fa', 'fa-star', 'text-info', 2);

INSERT INTO savedsearches (searchid, userid, name, `values`, generic) VALUES
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 1, 'Madrid', '[{"PropertyName":"city","Values":["Madrid"]}]', 0),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a02', 1, 'Big orders', '[{"PropertyName":"amount","Values":["1000",""]}]', 0),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 2, 'Portugal', '[{"PropertyName":"country","Values":["Portugal"]}]', 0),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', NULL, 'Iberia', '[{"PropertyName":"country","Values":["Spain","Portugal"]}]', 1);

INSERT INTO Sys_FilterDependencies (SearchId, ObjectName, PropertyName, DependingObjectName, DependingPropertyName, SQLComboSentence, SQLComboFilter, Active, Descrip, Ordering, ConnStringId) VALUES
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01', 'Customer', 'country', 'Customer', 'city',
   'select distinct [city], [city] from [customers] where [country] = {country} order by [city]', NULL, 1, 'The cities of the chosen country', 1, 'OBRIVIA');
