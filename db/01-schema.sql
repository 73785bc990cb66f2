-- Configuration and data tables; each keeps only the columns that the code reads or writes.
USE obrivia;

CREATE TABLE profiles (
  profileid INT PRIMARY KEY,
  name VARCHAR(100) NOT NULL,
  isadministrator BIT NOT NULL DEFAULT 0,
  isdesigner BIT NOT NULL DEFAULT 0,
  interfacename VARCHAR(100) NOT NULL DEFAULT ''
);

-- The security elements (matrix) of each profile.
CREATE TABLE profilesecurity (
  profileid INT NOT NULL,
  seid VARCHAR(50) NOT NULL,
  PRIMARY KEY (profileid, seid)
);

CREATE TABLE users (
  userid INT AUTO_INCREMENT PRIMARY KEY,
  username VARCHAR(100) NOT NULL UNIQUE,
  password CHAR(64) NOT NULL,
  profileid INT NOT NULL,
  entitydbconnid VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  language VARCHAR(10) NOT NULL DEFAULT 'en'
);

CREATE TABLE menus (
  menuid INT PRIMARY KEY,
  parentid INT NULL,
  seid VARCHAR(50) NOT NULL,
  caption VARCHAR(100) NOT NULL,
  modulename VARCHAR(100) NOT NULL DEFAULT '',
  icon VARCHAR(100) NOT NULL DEFAULT '',
  mobile BIT NOT NULL DEFAULT 0,
  ordering INT NOT NULL DEFAULT 0
);

CREATE TABLE favorites (
  userid INT NOT NULL,
  modulename VARCHAR(100) NOT NULL,
  PRIMARY KEY (userid, modulename)
);

CREATE TABLE objects (
  objectname VARCHAR(100) PRIMARY KEY,
  tablename VARCHAR(100) NOT NULL DEFAULT '',
  uniqueidentifier VARCHAR(100) NOT NULL DEFAULT '',
  connstringid VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  iscollection BIT NOT NULL DEFAULT 0,
  defaultchild VARCHAR(100) NOT NULL DEFAULT '',
  parentname VARCHAR(100) NOT NULL DEFAULT '',
  description VARCHAR(200) NOT NULL DEFAULT '',
  iconclass VARCHAR(100) NOT NULL DEFAULT '',
  imagepath VARCHAR(200) NOT NULL DEFAULT '',
  loadprocessname VARCHAR(100) NOT NULL DEFAULT '',
  offline BIT NOT NULL DEFAULT 0
);

-- Rights of a profile on an object; an object without a row gives none (administrators have all).
CREATE TABLE objectrights (
  profileid INT NOT NULL,
  objectname VARCHAR(100) NOT NULL,
  canview BIT NOT NULL DEFAULT 0,
  canviewcollection BIT NOT NULL DEFAULT 0,
  caninsert BIT NOT NULL DEFAULT 0,
  canupdate BIT NOT NULL DEFAULT 0,
  candelete BIT NOT NULL DEFAULT 0,
  visiblefilter VARCHAR(1000) NOT NULL DEFAULT '',
  PRIMARY KEY (profileid, objectname)
);

-- A property that a profile may not see (canview = 0).
CREATE TABLE propertyrights (
  profileid INT NOT NULL,
  objectname VARCHAR(100) NOT NULL,
  propertyname VARCHAR(100) NOT NULL,
  canview BIT NOT NULL DEFAULT 1,
  PRIMARY KEY (profileid, objectname, propertyname)
);

-- Defaults that the records of a related object take from a record of this one.
CREATE TABLE objectrelations (
  objectname VARCHAR(100) NOT NULL,
  relatedobject VARCHAR(100) NOT NULL,
  parentfield VARCHAR(100) NOT NULL,
  childfield VARCHAR(100) NOT NULL,
  PRIMARY KEY (objectname, relatedobject, childfield)
);

CREATE TABLE pages (
  pagename VARCHAR(100) PRIMARY KEY,
  pagetype VARCHAR(20) NOT NULL DEFAULT '',
  objectname VARCHAR(100) NOT NULL DEFAULT '',
  parentname VARCHAR(100) NOT NULL DEFAULT '',
  interfacename VARCHAR(100) NOT NULL DEFAULT '',
  layoutname VARCHAR(100) NOT NULL DEFAULT '',
  descrip VARCHAR(200) NOT NULL DEFAULT '',
  iconcssclass VARCHAR(100) NOT NULL DEFAULT '',
  script TEXT
);

CREATE TABLE pagerights (
  profileid INT NOT NULL,
  pagename VARCHAR(100) NOT NULL,
  PRIMARY KEY (profileid, pagename)
);

-- The modules of a page; a module with a tabname sits on that tab module.
CREATE TABLE pagemodules (
  pagename VARCHAR(100) NOT NULL,
  modulename VARCHAR(100) NOT NULL,
  layoutpositionid VARCHAR(50) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  tabname VARCHAR(100) NOT NULL DEFAULT '',
  taborder INT NOT NULL DEFAULT 0,
  webcomponent VARCHAR(100) NOT NULL DEFAULT '',
  sqlenabled VARCHAR(1000) NOT NULL DEFAULT '',
  connstringid VARCHAR(50) NOT NULL DEFAULT '',
  moduleobjectname VARCHAR(100) NOT NULL DEFAULT '',
  relationwhere VARCHAR(400) NOT NULL DEFAULT '',
  showwhennew BIT NOT NULL DEFAULT 0,
  iconname VARCHAR(100) NOT NULL DEFAULT '',
  iconclass VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (pagename, modulename)
);

-- A module that a profile may not see (canview = 0).
CREATE TABLE modulerights (
  profileid INT NOT NULL,
  modulename VARCHAR(100) NOT NULL,
  canview BIT NOT NULL DEFAULT 1,
  PRIMARY KEY (profileid, modulename)
);

CREATE TABLE helppages (
  helpid VARCHAR(100) PRIMARY KEY,
  title VARCHAR(200) NOT NULL,
  content TEXT
);

CREATE TABLE appsettings (
  settingkey VARCHAR(100) PRIMARY KEY,
  value VARCHAR(1000)
);

CREATE TABLE globaldata (
  name VARCHAR(100) PRIMARY KEY,
  script TEXT
);

CREATE TABLE translations (
  area VARCHAR(20) NOT NULL,
  language VARCHAR(10) NOT NULL,
  textkey VARCHAR(200) NOT NULL,
  translation VARCHAR(400) NOT NULL,
  PRIMARY KEY (area, language, textkey)
);

CREATE TABLE viewlog (
  viewid INT AUTO_INCREMENT PRIMARY KEY,
  viewdate TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP,
  userid INT NULL,
  objectname VARCHAR(100),
  objectwhere VARCHAR(400)
);

CREATE TABLE actionlog (
  actionid INT AUTO_INCREMENT PRIMARY KEY,
  userid INT NULL,
  starttime DATETIME, endtime DATETIME,
  environment VARCHAR(100), objectname VARCHAR(100), action VARCHAR(100), description VARCHAR(400)
);

-- Interfaces: the root nodes of their navigation and main navigation trees.
CREATE TABLE interfaces (
  interfacename VARCHAR(100) PRIMARY KEY,
  navigateid VARCHAR(50) NOT NULL,
  mainnavigateid VARCHAR(50) NOT NULL
);

-- Navigation nodes (nodetype node, area or process); autosql gives a node's children as rows (id, caption).
CREATE TABLE navigationnodes (
  nodeid VARCHAR(50) NOT NULL,
  interfacename VARCHAR(100) NOT NULL,
  parentid VARCHAR(50) NOT NULL DEFAULT '',
  caption VARCHAR(100) NOT NULL,
  pagename VARCHAR(100) NOT NULL DEFAULT '',
  icon VARCHAR(100) NOT NULL DEFAULT '',
  nodetype VARCHAR(20) NOT NULL DEFAULT 'node',
  autosql VARCHAR(1000) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (interfacename, nodeid)
);

-- Modules: what each shows (object and filter, a query, a template, HTML) and its toolbars.
CREATE TABLE modules (
  modulename VARCHAR(100) PRIMARY KEY,
  typeid VARCHAR(50) NOT NULL DEFAULT '',
  objectname VARCHAR(100) NOT NULL DEFAULT '',
  objectfilter VARCHAR(1000) NOT NULL DEFAULT '',
  connstringid VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  sqlsentence VARCHAR(4000) NOT NULL DEFAULT '',
  templateid VARCHAR(100) NOT NULL DEFAULT '',
  pagesize INT NOT NULL DEFAULT 0,
  showpager BIT NOT NULL DEFAULT 1,
  title VARCHAR(200) NOT NULL DEFAULT '',
  descrip VARCHAR(200) NOT NULL DEFAULT '',
  htmltext TEXT, header TEXT, footer TEXT, empty TEXT, csstext TEXT, scripttext TEXT, jsonoptions TEXT,
  path VARCHAR(400) NOT NULL DEFAULT '',
  searcher BIT NOT NULL DEFAULT 0,
  moduleviewers BIT NOT NULL DEFAULT 0,
  toolbarid VARCHAR(100) NOT NULL DEFAULT '',
  gridbarid VARCHAR(100) NOT NULL DEFAULT '',
  schedulername VARCHAR(100) NOT NULL DEFAULT '' -- the scheduler that a module shows (blank: none)
);

-- Toolbar buttons; typeid create, edit and delete need that right on the object.
CREATE TABLE moduletoolbars (
  toolbarid VARCHAR(100) NOT NULL,
  buttonid VARCHAR(100) NOT NULL,
  typeid VARCHAR(50) NOT NULL DEFAULT '',
  caption VARCHAR(100) NOT NULL DEFAULT '',
  icon VARCHAR(100) NOT NULL DEFAULT '',
  action VARCHAR(100) NOT NULL DEFAULT '',
  actionvalues VARCHAR(400) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (toolbarid, buttonid)
);

-- The baskets: values each user put in theirs (userid from the connection's @UserId). ftcBasketDef is the
-- signed-in user's basket, so that adding, listing and removing touch only that user's values.
CREATE TABLE ftcBasket (
  value VARCHAR(200) NOT NULL,
  userid INT NULL,
  UNIQUE KEY (userid, value)
);
CREATE TRIGGER ftcBasket_user BEFORE INSERT ON ftcBasket
  FOR EACH ROW SET NEW.userid = COALESCE(NEW.userid, @UserId);
CREATE FUNCTION fnCurrentUserId() RETURNS INT NOT DETERMINISTIC NO SQL RETURN @UserId;
CREATE VIEW ftcBasketDef AS SELECT value, userid FROM ftcBasket WHERE userid = fnCurrentUserId();

CREATE TABLE walkthroughs (
  walkthroughid INT AUTO_INCREMENT PRIMARY KEY,
  objectname VARCHAR(100) NOT NULL,
  walkthrough VARCHAR(100) NOT NULL,
  action VARCHAR(200) NOT NULL,
  iconclass VARCHAR(100) NOT NULL DEFAULT '',
  iconname VARCHAR(100) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0
);

-- Walkthroughs a user has already seen.
CREATE TABLE walkthroughsdone (
  userid INT NOT NULL,
  walkthrough VARCHAR(100) NOT NULL,
  PRIMARY KEY (userid, walkthrough)
);

CREATE TABLE userpreferences (
  userid INT NOT NULL,
  showpreferences VARCHAR(100) NOT NULL,
  PRIMARY KEY (userid, showpreferences)
);

CREATE TABLE errorlog (
  errorid INT AUTO_INCREMENT PRIMARY KEY,
  logdate TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP,
  severity VARCHAR(20), environment VARCHAR(100), objectname VARCHAR(100), objectwhere VARCHAR(400),
  method VARCHAR(100), action VARCHAR(100), username VARCHAR(100), objectid VARCHAR(100),
  description VARCHAR(400), message TEXT
);

-- Demo data tables.
CREATE TABLE customers (
  customerid INT PRIMARY KEY,
  name VARCHAR(100) NOT NULL,
  city VARCHAR(100) NOT NULL DEFAULT '',
  country VARCHAR(100) NOT NULL DEFAULT '',
  createdon DATE NULL
);

CREATE TABLE orders (
  orderid INT PRIMARY KEY,
  customerid INT NOT NULL,
  orderdate DATE NOT NULL,
  amount DECIMAL(12,2) NOT NULL DEFAULT 0
);

-- Download links of server files (OBRIVIA.Utilities.Download).
CREATE TABLE downloads (
  token CHAR(32) PRIMARY KEY,
  path VARCHAR(1000) NOT NULL,
  filename VARCHAR(400) NOT NULL,
  inline BIT NOT NULL DEFAULT 0,
  deleteafterdownload BIT NOT NULL DEFAULT 0,
  expires DATETIME NOT NULL
);
