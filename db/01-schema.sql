-- Configuration and data tables; each keeps only the columns that the code reads or writes.
USE obrivia;

CREATE TABLE profiles (
  profileid INT PRIMARY KEY,
  name VARCHAR(100) NOT NULL,
  isadministrator BIT NOT NULL DEFAULT 0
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
  entitydbconnid VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA'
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
  parentname VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE modules (
  modulename VARCHAR(100) PRIMARY KEY,
  objectname VARCHAR(100) NOT NULL DEFAULT '',
  connstringid VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA'
);

CREATE TABLE moduletoolbars (
  modulename VARCHAR(100) NOT NULL,
  buttonid VARCHAR(100) NOT NULL,
  caption VARCHAR(100) NOT NULL DEFAULT '',
  icon VARCHAR(100) NOT NULL DEFAULT '',
  action VARCHAR(100) NOT NULL DEFAULT '',
  actionvalues VARCHAR(400) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (modulename, buttonid)
);

-- The basket: values the signed-in user put in it (userid from the connection's @UserId).
CREATE TABLE ftcBasketDef (
  value VARCHAR(200) NOT NULL,
  userid INT NULL,
  UNIQUE KEY (userid, value)
);
CREATE TRIGGER ftcBasketDef_user BEFORE INSERT ON ftcBasketDef
  FOR EACH ROW SET NEW.userid = COALESCE(NEW.userid, @UserId);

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
