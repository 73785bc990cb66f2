-- The demo application. Users: admin / admin123 (administrator), user / user123.
USE obrivia;

INSERT INTO profiles (profileid, name, isadministrator, isdesigner, interfacename) VALUES
  (1, 'Administrators', 1, 1, 'Desktop'), (2, 'Users', 0, 0, 'Desktop');
INSERT INTO profilesecurity (profileid, seid) VALUES (1, 'SALES'), (1, 'ADMIN'), (2, 'SALES');
INSERT INTO users (userid, username, password, profileid) VALUES
  (1, 'admin', SHA2('admin123', 256), 1),
  (2, 'user', SHA2('user123', 256), 2);

INSERT INTO menus (menuid, parentid, seid, caption, modulename, icon, mobile, ordering) VALUES
  (1, NULL, 'SALES', 'Sales', '', 'fa-briefcase', 1, 1),
  (2, 1, 'SALES', 'Customers', 'CustomersList', 'fa-users', 1, 1),
  (3, 1, 'SALES', 'Customer map', 'CustomersMap', 'fa-map', 0, 2),
  (10, NULL, 'ADMIN', 'Administration', '', 'fa-cog', 0, 9),
  (11, 10, 'ADMIN', 'Users', 'UsersList', 'fa-user', 0, 1);

INSERT INTO favorites (userid, modulename) VALUES (1, 'CustomersList'), (1, 'UsersList'), (2, 'CustomersList'), (2, 'UsersList');

INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('Customers', 'customers', 'customerid', 'OBRIVIA', 1, 'Customer', '', 'Customers', 'fa-users', ''),
  ('Customer', 'customers', 'customerid', 'OBRIVIA', 0, '', 'Customers', 'Customer', 'fa-user', 'img/customer.png'),
  ('Sys_ObjectsPropertyConfig', 'Sys_ObjectsPropertyConfig', 'PropertyName', 'OBRIVIA', 0, '', '', 'Property configuration', '', ''),
  ('Orders', 'orders', 'orderid', 'OBRIVIA', 1, 'Order', '', 'Orders', 'fa-list', ''),
  ('Order', 'orders', 'orderid', 'OBRIVIA', 0, '', 'Orders', 'Order', 'fa-file', '');

-- The user profile sees customers but may not add or change them, and sees no orders.
INSERT INTO objectrights (profileid, objectname, canview, canviewcollection, caninsert, canupdate, candelete, visiblefilter) VALUES
  (2, 'Customer', 1, 1, 0, 0, 0, '[country] <> ''Germany'''),
  (2, 'Customers', 1, 1, 0, 0, 0, '');
INSERT INTO propertyrights (profileid, objectname, propertyname, canview) VALUES (2, 'Customer', 'createdon', 0);

-- Property configuration of the demo objects.
INSERT INTO Sys_ObjectsPropertyConfig (Name, PropertyName, Label, ControlType, PositionX, PositionY, Width, Height, Required, DefaultValue, SQLSentence, RootPath, RootPathType, ExtensionId) VALUES
  ('Customer', 'customerid', 'Id', '2', 0, 0, 1, 1, 1, NULL, NULL, NULL, NULL, NULL),
  ('Customer', 'name', 'Name', '0', 0, 1, 2, 1, 1, NULL, NULL, NULL, NULL, NULL),
  ('Customer', 'country', 'Country', '3', 0, 2, 1, 1, 0, 'Spain', 'select distinct [country], [country] from [customers] order by [country]', NULL, NULL, NULL),
  ('Customer', 'city', 'City', '0', 1, 2, 1, 1, 0, NULL, NULL, NULL, NULL, NULL),
  ('Customer', 'createdon', 'Created on', '5', 0, 3, 1, 1, 0, 'today', NULL, NULL, NULL, NULL),
  ('Customer', 'contract', 'Contract', '9', 0, 4, 2, 1, 0, NULL, NULL, 'uploads/contracts/', '', 'documents'),
  ('Customers', 'name', 'Name', '0', 0, 0, 1, 1, 0, NULL, NULL, NULL, NULL, NULL),
  ('Customers', 'city', 'City', '0', 1, 0, 1, 1, 0, NULL, NULL, NULL, NULL, NULL),
  ('Customers', 'country', 'Country', '3', 2, 0, 1, 1, 0, NULL, 'select distinct [country], [country] from [customers] order by [country]', NULL, NULL, NULL);
INSERT INTO Sys_FileExtensions (ExtensionId, Extensions) VALUES ('documents', '.pdf|.txt|.docx'), ('images', '.png|.jpg');
INSERT INTO Sys_ObjectsPropertyConfig (Name, PropertyName, Label, ControlType, PositionX, PositionY, Width, Height, RootPath, RootPathType, ExtensionId) VALUES
  ('Customer', 'photo', 'Photo', '10', 1, 4, 1, 1, 'pictures/customers/', '', 'images');
-- A customer's name must not be another customer's.
UPDATE Sys_ObjectsPropertyConfig SET SQLValidator = 'select count(*) = 0 from [customers] where [name] = ''{name}''' WHERE Name = 'Customer' AND PropertyName = 'name';

INSERT INTO defaulttemplates (name, templatetype, description, header, body, footer) VALUES
  ('Grid', 'Grid', 'Grid', '<table>', '<tr><td>{name}</td></tr>', '</table>'),
  ('Detail', 'Detail', 'Detail', '', '<form>{fields}</form>', ''),
  ('Search', 'Search', 'Search', '', '<div>{fields}</div>', ''),
  ('BasicGeneric', 'Generic', 'Parameters', '', '<div>{params}</div>', ''),
  ('BasicCollection', 'Collection', 'Collection', '', '<table>{fields}</table>', '');
INSERT INTO templates (templateid, objectname, templatetype, description, header, body, footer, pagesize, isdefault) VALUES
  ('CustomerCards', 'Customers', 'Grid', 'Cards', '<div>{toolbar|CustomersRow}</div>', '<div class="card">{name}</div>', '', 2, 0),
  ('CustomerForm', 'Customer', 'Detail', 'Customer form', '', '<form>{name} {city}</form>', '', 0, 1);
INSERT INTO objectviews (objectname, viewname, description, sqlsentence) VALUES
  ('Customers', 'ByCountry', 'By country', 'select [customerid], [name], [country] from [customers]'),
  ('Customer', 'Countries', 'Countries', 'select distinct [country] from [customers]');

INSERT INTO objectrelations (objectname, relatedobject, parentfield, childfield) VALUES
  ('Customer', 'Orders', 'customerid', 'customerid');

INSERT INTO pages (pagename, pagetype, objectname, parentname, interfacename, layoutname, descrip, iconcssclass, script) VALUES
  ('Home', '', '', '', '', 'OneColumn', 'Home', 'fa-home', NULL),
  ('CustomersListPage', 'List', 'Customer', 'Customers', '', 'OneColumn', 'Customers', '', NULL),
  ('CustomerView', 'View', 'Customer', 'Customers', 'Desktop', 'TwoColumns', '', '', 'var page = "CustomerView";'),
  ('CustomerEdit', 'Edit', 'Customer', 'Customers', '', 'TwoColumns', 'Edit customer', 'fa-pencil', NULL),
  ('OrdersPage', 'List', 'Order', 'Orders', '', 'OneColumn', 'Orders', '', NULL);

INSERT INTO pagerights (profileid, pagename) VALUES (2, 'Home'), (2, 'CustomersListPage'), (2, 'CustomerView'), (2, 'CustomerEdit');

INSERT INTO pagemodules (pagename, modulename, layoutpositionid, ordering, tabname, taborder, webcomponent, sqlenabled, connstringid, moduleobjectname, showwhennew, iconname) VALUES
  ('Home', 'CustomersList', 'main', 1, '', 0, 'list', '', '', 'Customers', 1, ''),
  ('Home', 'CustomersMap', 'side', 2, '', 0, 'map', '', '', 'Customers', 0, ''),
  ('CustomerView', 'CustomerForm', 'main', 1, '', 0, 'form', '', '', 'Customer', 1, ''),
  ('CustomerView', 'CustomerTabs', 'main', 2, '', 0, 'tabs', '', '', '', 1, ''),
  ('CustomerView', 'CustomerOrders', 'tab', 1, 'CustomerTabs', 1, 'list', '', '', 'Orders', 0, ''),
  ('CustomerView', 'CustomerNotes', 'tab', 2, 'CustomerTabs', 2, 'html', 'select count(*) from [customers] where [customerid] = {customerid} and [country] = ''Spain''', 'OBRIVIA', '', 0, ''),
  ('CustomerEdit', 'CustomerForm', 'main', 1, '', 0, 'form', '', '', 'Customer', 1, ''),
  ('CustomerEdit', 'CustomerOrdersEdit', 'side', 2, '', 0, 'list', '', '', 'Orders', 0, '');

INSERT INTO modulerights (profileid, modulename, canview) VALUES (2, 'CustomersMap', 0);

INSERT INTO helppages (helpid, title, content) VALUES
  ('customers', 'Customers', 'The customers of the company, with their orders.');

INSERT INTO appsettings (settingkey, value) VALUES ('ApplicationName', 'OBRIVIA Demo');
INSERT INTO globaldata (name, script) VALUES ('Culture', 'var culture = "en";');
INSERT INTO translations (area, language, textkey, translation) VALUES ('Runtime', 'es', 'Customer', 'Cliente');
UPDATE users SET language = 'es' WHERE username = 'user';

INSERT INTO interfaces (interfacename, navigateid, mainnavigateid) VALUES ('Desktop', '1', '100');
INSERT INTO navigationnodes (nodeid, interfacename, parentid, caption, pagename, icon, nodetype, autosql, ordering) VALUES
  ('1', 'Desktop', '', 'Navigation', '', '', 'node', '', 0),
  ('2', 'Desktop', '1', 'Sales', '', 'fa-briefcase', 'area', '', 1),
  ('3', 'Desktop', '2', 'Customers', 'CustomersListPage', 'fa-users', 'node', '', 1),
  ('4', 'Desktop', '2', 'Orders', 'OrdersPage', 'fa-list', 'node', '', 2),
  ('5', 'Desktop', '2', 'Countries', 'CustomersListPage', 'fa-globe', 'node', 'select distinct [country], [country] from [customers] order by [country]', 3),
  ('6', 'Desktop', '1', 'Processes', '', 'fa-cogs', 'area', '', 2),
  ('7', 'Desktop', '6', 'Invoice run', '', 'fa-play', 'process', '', 1),
  ('100', 'Desktop', '', 'Main', '', '', 'node', '', 0),
  ('101', 'Desktop', '100', 'Home', 'Home', 'fa-home', 'node', '', 1),
  ('102', 'Desktop', '100', 'Help', '', 'fa-question', 'node', '', 2);

INSERT INTO modules (modulename, typeid, objectname, objectfilter, connstringid, sqlsentence, templateid, pagesize, title, descrip, htmltext, path, searcher, toolbarid, gridbarid) VALUES
  ('CustomersList', 'collection', 'Customers', '', 'OBRIVIA', '', '', 3, 'Customers', 'Customers', NULL, '', 1, 'CustomersList', 'CustomersRow'),
  ('CustomersMap', 'collection', 'Customers', '', 'OBRIVIA', '', '', 0, 'Customer map', '', NULL, '', 0, '', ''),
  ('UsersList', '', '', '', 'OBRIVIA', 'select [userid], [username] from [users]', '', 10, 'Users', 'Users', NULL, '', 0, '', ''),
  ('CustomerOrders', 'collection', 'Orders', '[customerid] = {customerid}', 'OBRIVIA', '', '', 10, 'Orders', 'Orders of the customer', NULL, '', 0, 'OrdersList', ''),
  ('OrdersByCountry', '', '', '', 'OBRIVIA', 'select c.[country], count(*) as [orders], sum(o.[amount]) as [amount] from [orders] o join [customers] c on c.[customerid] = o.[customerid] group by c.[country]', '', 10, 'Orders by country', '', NULL, '', 0, '', ''),
  ('CustomerCards', '', '', '', 'OBRIVIA', 'select [customerid], [name], [city] from [customers]', '', 10, 'Customer cards', '', '<div>{name} ({city})</div>', '', 0, '', ''),
  ('CustomerFiles', '', 'Customer', '', 'OBRIVIA', '', '', 0, 'Files', '', NULL, 'uploads/customers/', 0, '', ''),
  ('CustomerLine', '', 'Customer', '', 'OBRIVIA', 'select o.[orderdate], o.[amount] from [orders] o where o.[customerid] = {customerid} order by o.[orderdate]', '', 0, 'Orders line', '', NULL, '', 0, 'OrdersList', '');

UPDATE modules SET jsonoptions = '{"type":"line"}' WHERE modulename = 'CustomerLine';

INSERT INTO moduletoolbars (toolbarid, buttonid, typeid, caption, icon, action, actionvalues, ordering) VALUES
  ('CustomersList', 'New', 'create', 'New', 'fa-plus', 'New', '', 1),
  ('CustomersList', 'Basket', 'action', 'To basket', 'fa-shopping-basket', 'Basket', '', 2),
  ('CustomersRow', 'Edit', 'edit', 'Edit', 'fa-pencil', 'Edit', '{customerid}', 1),
  ('CustomersRow', 'Delete', 'delete', 'Delete', 'fa-trash', 'Delete', '{customerid}', 2),
  ('OrdersList', 'New', 'create', 'New order', 'fa-plus', 'New', 'customerid={customerid}', 1);

INSERT INTO walkthroughs (objectname, walkthrough, action, iconclass, iconname, ordering) VALUES
  ('Customers', 'CustomersIntro', 'Open the list', 'fa', 'fa-list', 1),
  ('Customers', 'CustomersIntro', 'Add a customer', 'fa', 'fa-plus', 2),
  ('Customers', 'CustomersBasket', 'Put customers in the basket', 'fa', 'fa-shopping-basket', 3);
INSERT INTO walkthroughsdone (userid, walkthrough) VALUES (2, 'CustomersBasket');

INSERT INTO userpreferences (userid, showpreferences) VALUES (1, 'Walkthrough'), (1, 'Tips'), (2, 'Walkthrough');

INSERT INTO customers (customerid, name, city, country, createdon) VALUES
  (1, 'Acme Tools', 'Madrid', 'Spain', '2026-01-12'),
  (2, 'Blue Harbor', 'Lisbon', 'Portugal', '2026-02-03'),
  (3, 'Cedar & Co', 'Paris', 'France', '2026-02-20'),
  (4, 'Delta Foods', 'Madrid', 'Spain', '2026-03-15'),
  (5, 'Evergreen Labs', 'Berlin', 'Germany', '2026-04-01');

INSERT INTO orders (orderid, customerid, orderdate, amount) VALUES
  (1, 1, '2026-03-01', 1200.00),
  (2, 1, '2026-04-11', 380.50),
  (3, 2, '2026-04-20', 95.00),
  (4, 4, '2026-05-02', 2250.00);
