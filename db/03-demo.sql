-- The demo application. Users: admin / admin123 (administrator), user / user123.
USE obrivia;

INSERT INTO profiles (profileid, name, isadministrator) VALUES (1, 'Administrators', 1), (2, 'Users', 0);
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

INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname) VALUES
  ('Customers', 'customers', 'customerid', 'OBRIVIA', 1, 'Customer', ''),
  ('Customer', 'customers', 'customerid', 'OBRIVIA', 0, '', 'Customers');

INSERT INTO modules (modulename, objectname, connstringid) VALUES
  ('CustomersList', 'Customers', 'OBRIVIA'),
  ('CustomersMap', 'Customers', 'OBRIVIA'),
  ('UsersList', '', 'OBRIVIA');

INSERT INTO moduletoolbars (modulename, buttonid, caption, icon, action, actionvalues, ordering) VALUES
  ('CustomersList', 'New', 'New', 'fa-plus', 'New', '', 1),
  ('CustomersList', 'Basket', 'To basket', 'fa-shopping-basket', 'Basket', '', 2);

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
