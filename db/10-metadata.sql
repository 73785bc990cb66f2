-- Metadata of objects: property configuration, custom properties, dependencies, templates, views.
USE obrivia;

-- The form and list settings of an object's properties; a row without a column is a detached property.
CREATE TABLE Sys_ObjectsPropertyConfig (
  Name VARCHAR(100) NOT NULL,
  PropertyName VARCHAR(100) NOT NULL,
  Label VARCHAR(200) NULL,
  Type INT NOT NULL DEFAULT 4,
  ControlType VARCHAR(20) NOT NULL DEFAULT '0',
  WebComponent VARCHAR(100) NULL,
  DataType VARCHAR(100) NULL,
  DefaultValue VARCHAR(400) NULL,
  SQLSentence TEXT NULL,
  SQLEditSentence TEXT NULL,
  SQLValueField VARCHAR(100) NULL,
  SQLValidator TEXT NULL,
  ConnStringId VARCHAR(50) NULL,
  SecurityObject VARCHAR(100) NULL,
  PositionX INT NOT NULL DEFAULT 0,
  PositionY INT NOT NULL DEFAULT 0,
  Width INT NOT NULL DEFAULT 1,
  Height INT NOT NULL DEFAULT 1,
  Locked BIT NOT NULL DEFAULT 0,
  Required BIT NOT NULL DEFAULT 0,
  RequiredMessage VARCHAR(200) NULL,
  PlaceHolder VARCHAR(200) NULL,
  Hide BIT NOT NULL DEFAULT 0,
  CssClass VARCHAR(100) NULL,
  DropDownRows INT NOT NULL DEFAULT 0,
  RootPath VARCHAR(400) NULL,
  RootPathType VARCHAR(20) NULL,
  ExtensionId VARCHAR(50) NULL,
  CascadeDependencies BIT NOT NULL DEFAULT 0,
  OnChangeProcessName VARCHAR(100) NULL,
  ClientReadOnly BIT NOT NULL DEFAULT 0,
  Offline BIT NOT NULL DEFAULT 0,
  PRIMARY KEY (Name, PropertyName)
);

-- Property definitions that a dependency can put in place of a property (by Name).
CREATE TABLE Sys_CustomProperties LIKE Sys_ObjectsPropertyConfig;

-- Allowed file extensions of upload properties ("|"-separated, as ".pdf|.png").
CREATE TABLE Sys_FileExtensions (
  ExtensionId VARCHAR(50) PRIMARY KEY,
  Extensions VARCHAR(400) NOT NULL
);

-- How a property of an object changes when another one (PropertyName) does.
CREATE TABLE Sys_PropertyDependencies (
  ObjectName VARCHAR(100) NOT NULL,
  PropertyName VARCHAR(100) NOT NULL,
  DependingPropertyName VARCHAR(100) NOT NULL,
  Ordering INT NOT NULL DEFAULT 0,
  Active BIT NOT NULL DEFAULT 1,
  Descrip VARCHAR(200) NULL,
  SQLValue TEXT NULL,
  SQLComboSentence TEXT NULL,
  SQLComboFilter TEXT NULL,
  SQLEnabled TEXT NULL,
  EnabledValues VARCHAR(400) NULL,
  DisabledValues VARCHAR(400) NULL,
  SQLVisible TEXT NULL,
  VisibleValues VARCHAR(400) NULL,
  HiddenValues VARCHAR(400) NULL,
  SQLClass TEXT NULL,
  SQLRequired TEXT NULL,
  RequiredValues VARCHAR(400) NULL,
  NotRequiredValues VARCHAR(400) NULL,
  PropertyValue VARCHAR(400) NULL,
  CusPropName VARCHAR(100) NULL,
  SQLCustomProperty TEXT NULL,
  ConnStringId VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  PRIMARY KEY (ObjectName, PropertyName, DependingPropertyName)
);

-- How a search filter changes when another filter of the same search does.
CREATE TABLE Sys_FilterDependencies (
  SearchId CHAR(36) NOT NULL,
  ObjectName VARCHAR(100) NOT NULL,
  PropertyName VARCHAR(100) NOT NULL,
  DependingObjectName VARCHAR(100) NOT NULL,
  DependingPropertyName VARCHAR(100) NOT NULL,
  SQLComboSentence TEXT NULL,
  SQLComboFilter TEXT NULL,
  Active BIT NOT NULL DEFAULT 1,
  Descrip VARCHAR(200) NULL,
  Ordering INT NOT NULL DEFAULT 0,
  ConnStringId VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  PRIMARY KEY (SearchId, ObjectName, PropertyName, DependingObjectName, DependingPropertyName)
);

-- Templates of an object (templatetype Grid, Detail, Search, Custom, Generic, Collection).
CREATE TABLE templates (
  templateid VARCHAR(100) PRIMARY KEY,
  objectname VARCHAR(100) NOT NULL,
  templatetype VARCHAR(20) NOT NULL,
  description VARCHAR(200) NOT NULL DEFAULT '',
  header TEXT, body TEXT, footer TEXT, empty TEXT, scripttext TEXT, csstext TEXT,
  pagesize INT NOT NULL DEFAULT 0,
  viewid VARCHAR(100) NOT NULL DEFAULT '',
  isdefault BIT NOT NULL DEFAULT 0
);

-- The application's default template of each kind (by name: a template type, BasicGeneric, BasicCollection).
CREATE TABLE defaulttemplates (
  name VARCHAR(100) PRIMARY KEY,
  templatetype VARCHAR(20) NOT NULL,
  description VARCHAR(200) NOT NULL DEFAULT '',
  header TEXT, body TEXT, footer TEXT
);

-- Views of an object: a query over its records.
CREATE TABLE objectviews (
  objectname VARCHAR(100) NOT NULL,
  viewname VARCHAR(100) NOT NULL,
  description VARCHAR(200) NOT NULL DEFAULT '',
  sqlsentence VARCHAR(4000) NOT NULL,
  PRIMARY KEY (objectname, viewname)
);
