USE obrivia;
-- Processes and reports: their configuration, params and dependencies; the procedures of the form designer
-- (separators, place holders, positions, dependencies) and the demo process and report.

-- A process runs a Shared method of an assembly (TypeId 0: File, ClassName, MethodName) or a stored procedure
-- (TypeId 1: StoredName on ConnStringId, called with FormXml and ContextVars).
CREATE TABLE Sys_Processes (
  ProcessName VARCHAR(100) PRIMARY KEY,
  ProcessDescrip VARCHAR(200) NULL,
  TypeId INT NOT NULL DEFAULT 1,
  File VARCHAR(400) NULL,
  ClassName VARCHAR(200) NULL,
  MethodName VARCHAR(100) NULL,
  ConnStringId VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  StoredName VARCHAR(100) NULL,
  RunButtonText VARCHAR(100) NULL,
  RunButtonIconName VARCHAR(100) NULL,
  JSforParams TEXT NULL,
  LoadProcessName VARCHAR(100) NULL
);

CREATE TABLE Sys_Reports (
  ReportName VARCHAR(100) PRIMARY KEY,
  ReportDescrip VARCHAR(200) NULL,
  LoadProcessName VARCHAR(100) NULL
);

-- The params of a process or a report (Name), configured as an object's properties are.
CREATE TABLE Sys_ProcessParamsConfig LIKE Sys_ObjectsPropertyConfig;
CREATE TABLE Sys_ReportParamsConfig LIKE Sys_ObjectsPropertyConfig;

-- How a param changes when another one does, as Sys_PropertyDependencies for objects.
CREATE TABLE Sys_ProcessDependencies LIKE Sys_PropertyDependencies;
ALTER TABLE Sys_ProcessDependencies RENAME COLUMN ObjectName TO ProcessName;
CREATE TABLE Sys_ReportDependencies LIKE Sys_PropertyDependencies;
ALTER TABLE Sys_ReportDependencies RENAME COLUMN ObjectName TO ReportName;

DELIMITER //

-- Puts a new row (Kind Separator or PlaceHolder, named Kind and a number) into a layout table (Name, PropertyName,
-- PositionX, PositionY, Width, Height) above (IsAbove <> 0) or below a property, moving the rows from there one
-- line down. A separator takes the whole width; a place holder the property's place.
CREATE PROCEDURE spInsertLayoutRow(IN TableName VARCHAR(64), IN OwnerName VARCHAR(100), IN NearProperty VARCHAR(100), IN IsAbove INT, IN Kind VARCHAR(20))
BEGIN
  DECLARE problem VARCHAR(300);
  DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
  SET @lr_x = NULL, @lr_y = NULL, @lr_w = NULL, @lr_h = NULL, @lr_full = NULL, @lr_n = NULL;
  START TRANSACTION;
  SET @lr_sql = CONCAT('SELECT PositionX, PositionY, Width, Height INTO @lr_x, @lr_y, @lr_w, @lr_h FROM ', TableName,
                       ' WHERE Name = ? AND PropertyName = ? FOR UPDATE');
  PREPARE lr FROM @lr_sql; EXECUTE lr USING OwnerName, NearProperty; DEALLOCATE PREPARE lr;
  IF @lr_y IS NULL THEN
    SET problem = CONCAT('The property ', COALESCE(NearProperty, ''), ' of ', COALESCE(OwnerName, ''), ' has no configuration.');
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = problem;
  END IF;
  SET @lr_top = IF(IsAbove <> 0, @lr_y, @lr_y + @lr_h);
  SET @lr_sql = CONCAT('SELECT MAX(PositionX + Width), COALESCE(MAX(IF(PropertyName REGEXP ?, CAST(SUBSTRING(PropertyName, ?) AS UNSIGNED), 0)), 0) + 1 ',
                       'INTO @lr_full, @lr_n FROM ', TableName, ' WHERE Name = ?');
  PREPARE lr FROM @lr_sql; EXECUTE lr USING CONCAT('^', Kind, '[0-9]+$'), CHAR_LENGTH(Kind) + 1, OwnerName; DEALLOCATE PREPARE lr;
  SET @lr_sql = CONCAT('UPDATE ', TableName, ' SET PositionY = PositionY + 1 WHERE Name = ? AND PositionY >= ?');
  PREPARE lr FROM @lr_sql; EXECUTE lr USING OwnerName, @lr_top; DEALLOCATE PREPARE lr;
  SET @lr_sql = CONCAT('INSERT INTO ', TableName, ' (Name, PropertyName, Label, WebComponent, PositionX, PositionY, Width, Height) VALUES (?, ?, '''', ?, ?, ?, ?, 1)');
  PREPARE lr FROM @lr_sql;
  EXECUTE lr USING OwnerName, CONCAT(Kind, @lr_n), LOWER(Kind), IF(Kind = 'Separator', 0, @lr_x), @lr_top, IF(Kind = 'Separator', GREATEST(@lr_full, 1), @lr_w);
  DEALLOCATE PREPARE lr;
  COMMIT;
END //

CREATE PROCEDURE spInsertObjectSeparator(IN Name VARCHAR(100), IN PropertyName VARCHAR(100), IN Above INT)
  CALL spInsertLayoutRow('Sys_ObjectsPropertyConfig', Name, PropertyName, Above, 'Separator') //
CREATE PROCEDURE spInsertProcessSeparator(IN ProcessName VARCHAR(100), IN PropertyName VARCHAR(100), IN Above INT)
  CALL spInsertLayoutRow('Sys_ProcessParamsConfig', ProcessName, PropertyName, Above, 'Separator') //
CREATE PROCEDURE spInsertReportSeparator(IN ReportName VARCHAR(100), IN PropertyName VARCHAR(100), IN Above INT)
  CALL spInsertLayoutRow('Sys_ReportParamsConfig', ReportName, PropertyName, Above, 'Separator') //
CREATE PROCEDURE spInsertObjectPlaceHolder(IN Name VARCHAR(100), IN PropertyName VARCHAR(100), IN Above INT)
  CALL spInsertLayoutRow('Sys_ObjectsPropertyConfig', Name, PropertyName, Above, 'PlaceHolder') //
CREATE PROCEDURE spInsertProcessPlaceHolder(IN ProcessName VARCHAR(100), IN PropertyName VARCHAR(100), IN Above INT)
  CALL spInsertLayoutRow('Sys_ProcessParamsConfig', ProcessName, PropertyName, Above, 'PlaceHolder') //
CREATE PROCEDURE spInsertReportPlaceHolder(IN ReportName VARCHAR(100), IN PropertyName VARCHAR(100), IN Above INT)
  CALL spInsertLayoutRow('Sys_ReportParamsConfig', ReportName, PropertyName, Above, 'PlaceHolder') //

-- Saves the place and size of properties (a JSON array of {Name, PropertyName, PositionX, PositionY, Width, Height})
-- into a layout table; a property without a row gets one.
CREATE PROCEDURE spSaveLayout(IN TableName VARCHAR(64), IN Props LONGTEXT)
BEGIN
  SET @sl_sql = CONCAT('INSERT INTO ', TableName, ' (Name, PropertyName, Label, PositionX, PositionY, Width, Height) ',
    'SELECT j.Name, j.PropertyName, j.PropertyName, COALESCE(j.PositionX, 0), COALESCE(j.PositionY, 0), COALESCE(j.Width, 1), COALESCE(j.Height, 1) ',
    'FROM JSON_TABLE(?, ''$[*]'' COLUMNS (Name VARCHAR(100) PATH ''$.Name'', PropertyName VARCHAR(100) PATH ''$.PropertyName'', ',
    'PositionX INT PATH ''$.PositionX'', PositionY INT PATH ''$.PositionY'', Width INT PATH ''$.Width'', Height INT PATH ''$.Height'')) j ',
    'ON DUPLICATE KEY UPDATE PositionX = VALUES(PositionX), PositionY = VALUES(PositionY), Width = VALUES(Width), Height = VALUES(Height)');
  PREPARE sl FROM @sl_sql; EXECUTE sl USING Props; DEALLOCATE PREPARE sl;
END //

CREATE PROCEDURE spSaveObjectPropertyPositions(IN Properties LONGTEXT)
  CALL spSaveLayout('Sys_ObjectsPropertyConfig', Properties) //
CREATE PROCEDURE spSaveProcessParamPositions(IN Properties LONGTEXT)
  CALL spSaveLayout('Sys_ProcessParamsConfig', Properties) //
CREATE PROCEDURE spSaveReportParamPositions(IN Properties LONGTEXT)
  CALL spSaveLayout('Sys_ReportParamsConfig', Properties) //

-- Replaces the dependencies of a property (OwnerName's TriggerProperty, the owner in KeyColumn) in a dependency
-- table by those of a JSON array of DependencyHelper rows; with no array, the property keeps none.
CREATE PROCEDURE spSaveDependencyRows(IN TableName VARCHAR(64), IN KeyColumn VARCHAR(64), IN OwnerName VARCHAR(100), IN TriggerProperty VARCHAR(100), IN Deps LONGTEXT)
BEGIN
  DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
  START TRANSACTION;
  SET @sd_sql = CONCAT('DELETE FROM ', TableName, ' WHERE ', KeyColumn, ' = ? AND PropertyName = ?');
  PREPARE sd FROM @sd_sql; EXECUTE sd USING OwnerName, TriggerProperty; DEALLOCATE PREPARE sd;
  IF Deps IS NOT NULL THEN
    SET @sd_sql = CONCAT('INSERT INTO ', TableName, ' (', KeyColumn, ', PropertyName, DependingPropertyName, Ordering, Active, Descrip, SQLValue, ',
      'SQLComboSentence, SQLComboFilter, SQLEnabled, EnabledValues, DisabledValues, SQLVisible, VisibleValues, HiddenValues, SQLClass, ',
      'SQLRequired, RequiredValues, NotRequiredValues, PropertyValue, CusPropName, SQLCustomProperty, ConnStringId) ',
      'SELECT ?, ?, j.DependingPropertyName, COALESCE(j.Ordering, 0), COALESCE(j.Active, 1), j.Descrip, j.SQLValue, ',
      'j.SQLComboSentence, j.SQLComboFilter, j.SQLEnabled, j.EnabledValues, j.DisabledValues, j.SQLVisible, j.VisibleValues, j.HiddenValues, j.SQLClass, ',
      'j.SQLRequired, j.RequiredValues, j.NotRequiredValues, j.PropertyValue, j.CusPropName, j.SQLCustomProperty, COALESCE(NULLIF(j.ConnStringId, ''''), ''OBRIVIA'') ',
      'FROM JSON_TABLE(?, ''$[*]'' COLUMNS (DependingPropertyName VARCHAR(100) PATH ''$.DependingPropertyName'', Ordering INT PATH ''$.Order'', ',
      'Active INT PATH ''$.Active'', Descrip VARCHAR(200) PATH ''$.Descrip'', SQLValue VARCHAR(2000) PATH ''$.SQLValue'', ',
      'SQLComboSentence VARCHAR(2000) PATH ''$.SQLComboSentence'', SQLComboFilter VARCHAR(2000) PATH ''$.SQLComboFilter'', ',
      'SQLEnabled VARCHAR(2000) PATH ''$.SQLEnabled'', EnabledValues VARCHAR(400) PATH ''$.EnabledValues'', DisabledValues VARCHAR(400) PATH ''$.DisabledValues'', ',
      'SQLVisible VARCHAR(2000) PATH ''$.SQLVisible'', VisibleValues VARCHAR(400) PATH ''$.VisibleValues'', HiddenValues VARCHAR(400) PATH ''$.HiddenValues'', ',
      'SQLClass VARCHAR(2000) PATH ''$.SQLClass'', SQLRequired VARCHAR(2000) PATH ''$.SQLRequired'', RequiredValues VARCHAR(400) PATH ''$.RequiredValues'', ',
      'NotRequiredValues VARCHAR(400) PATH ''$.NotRequiredValues'', PropertyValue VARCHAR(400) PATH ''$.PropertyValue'', CusPropName VARCHAR(100) PATH ''$.CusPropName'', ',
      'SQLCustomProperty VARCHAR(2000) PATH ''$.SQLCustomProperty'', ConnStringId VARCHAR(50) PATH ''$.ConnStringId'')) j');
    PREPARE sd FROM @sd_sql; EXECUTE sd USING OwnerName, TriggerProperty, Deps; DEALLOCATE PREPARE sd;
  END IF;
  COMMIT;
END //

CREATE PROCEDURE spSaveObjectDependencies(IN PropertyName VARCHAR(100), IN Dependencies LONGTEXT, IN Name VARCHAR(100))
  CALL spSaveDependencyRows('Sys_PropertyDependencies', 'ObjectName', Name, PropertyName, Dependencies) //
CREATE PROCEDURE spDeleteObjectDependencies(IN PropertyName VARCHAR(100), IN Name VARCHAR(100))
  CALL spSaveDependencyRows('Sys_PropertyDependencies', 'ObjectName', Name, PropertyName, NULL) //
CREATE PROCEDURE spSaveProcessDependencies(IN PropertyName VARCHAR(100), IN Dependencies LONGTEXT, IN ProcessName VARCHAR(100))
  CALL spSaveDependencyRows('Sys_ProcessDependencies', 'ProcessName', ProcessName, PropertyName, Dependencies) //
CREATE PROCEDURE spDeleteProcessDependencies(IN PropertyName VARCHAR(100), IN ProcessName VARCHAR(100))
  CALL spSaveDependencyRows('Sys_ProcessDependencies', 'ProcessName', ProcessName, PropertyName, NULL) //
CREATE PROCEDURE spSaveReportDependencies(IN PropertyName VARCHAR(100), IN Dependencies LONGTEXT, IN ReportName VARCHAR(100))
  CALL spSaveDependencyRows('Sys_ReportDependencies', 'ReportName', ReportName, PropertyName, Dependencies) //
CREATE PROCEDURE spDeleteReportDependencies(IN PropertyName VARCHAR(100), IN ReportName VARCHAR(100))
  CALL spSaveDependencyRows('Sys_ReportDependencies', 'ReportName', ReportName, PropertyName, NULL) //

-- Replaces the dependencies of a search's filter (Name's PropertyName, or the ObjectName that a row names) by those
-- of a JSON array of DependencyFilterHelper rows; with no array, the filter keeps none. Parameters are named as the
-- caller names them, so the table's columns are always qualified.
CREATE PROCEDURE spSaveFilterDependencies(IN PropertyName VARCHAR(100), IN Dependencies LONGTEXT, IN Name VARCHAR(100), IN SearchId CHAR(36))
BEGIN
  DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
  START TRANSACTION;
  DELETE f FROM Sys_FilterDependencies f
   WHERE f.SearchId = SearchId AND f.PropertyName = PropertyName
     AND (f.ObjectName = Name OR JSON_CONTAINS(COALESCE(JSON_EXTRACT(Dependencies, '$[*].ObjectName'), '[]'), JSON_QUOTE(f.ObjectName)));
  IF Dependencies IS NOT NULL THEN
    INSERT INTO Sys_FilterDependencies (SearchId, ObjectName, PropertyName, DependingObjectName, DependingPropertyName,
                                        SQLComboSentence, SQLComboFilter, Active, Descrip, Ordering, ConnStringId)
    SELECT SearchId, COALESCE(NULLIF(j.ObjectName, ''), Name), PropertyName, j.DependingObjectName, j.DependingPropertyName,
           j.SQLComboSentence, j.SQLComboFilter, COALESCE(j.Active, 1), j.Descrip, COALESCE(j.Ordering, 0), COALESCE(NULLIF(j.ConnStringId, ''), 'OBRIVIA')
      FROM JSON_TABLE(Dependencies, '$[*]' COLUMNS (
             ObjectName VARCHAR(100) PATH '$.ObjectName', DependingObjectName VARCHAR(100) PATH '$.DependingObjectName',
             DependingPropertyName VARCHAR(100) PATH '$.DependingPropertyName', SQLComboSentence VARCHAR(2000) PATH '$.SQLComboSentence',
             SQLComboFilter VARCHAR(2000) PATH '$.SQLComboFilter', Active INT PATH '$.Active', Descrip VARCHAR(200) PATH '$.Descrip',
             Ordering INT PATH '$.Order', ConnStringId VARCHAR(50) PATH '$.ConnStringId')) j;
  END IF;
  COMMIT;
END //

CREATE PROCEDURE spDeleteFilterDependencies(IN PropertyName VARCHAR(100), IN Name VARCHAR(100), IN SearchId CHAR(36))
  CALL spSaveFilterDependencies(PropertyName, NULL, Name, SearchId) //

-- The settings that a collection's column takes from its child object's property (its place and size excepted).
CREATE PROCEDURE spGetAddFieldInfo(IN ObjectName VARCHAR(100), IN PropertyName VARCHAR(100))
BEGIN
  SELECT c.Label, c.ControlType, c.WebComponent, c.DataType, c.SQLSentence, c.SQLEditSentence, c.SQLValueField, c.ConnStringId,
         c.SecurityObject, c.CssClass, c.DropDownRows, c.RootPath, c.RootPathType, c.ExtensionId
    FROM Sys_ObjectsPropertyConfig c
   WHERE c.Name = ObjectName AND c.PropertyName = PropertyName;
END //

-- Demo process run on the database for a form: when its City changes, Country takes the country of that city's
-- customers, and City is marked when no customer is there. One row per FormAction.
CREATE PROCEDURE spProcessCustomerCityChange(IN FormXml LONGTEXT, IN ContextVars LONGTEXT)
BEGIN
  DECLARE v_city VARCHAR(100) DEFAULT ExtractValue(FormXml, '/form/value[@property="City"]/@*[2]');
  DECLARE v_country VARCHAR(100);
  SELECT MIN(c.country) INTO v_country FROM customers c WHERE c.city = v_city;
  SELECT 'Country' AS PropertyName, v_country IS NOT NULL AS ChangeValue, v_country AS Value, 0 AS ChangeClass, NULL AS CssClass
  UNION ALL
  SELECT 'City', 0, NULL, 1, IF(v_country IS NULL, 'has-error', '');
END //

-- Demo process run by the user: the customers of the form's Country (and City when given).
CREATE PROCEDURE spRunCustomersByCountry(IN FormXml LONGTEXT, IN ContextVars LONGTEXT)
BEGIN
  DECLARE v_country VARCHAR(100) DEFAULT ExtractValue(FormXml, '/form/value[@property="Country"]/@*[2]');
  DECLARE v_city VARCHAR(100) DEFAULT ExtractValue(FormXml, '/form/value[@property="City"]/@*[2]');
  SELECT c.customerid, c.name, c.city, c.country FROM customers c
   WHERE c.country = v_country AND (v_city = '' OR c.city = v_city) ORDER BY c.name;
END //

DELIMITER ;

-- Demo: a process with two params (City's list follows Country; a change of City runs CustomerCityChange) and a
-- report with two params (FromDate takes the customer's creation date).
INSERT INTO Sys_Processes (ProcessName, ProcessDescrip, TypeId, ConnStringId, StoredName, RunButtonText, RunButtonIconName) VALUES
  ('CustomersByCountry', 'Customers of a country', 1, 'OBRIVIA', 'spRunCustomersByCountry', 'Search', 'fa-search'),
  ('CustomerCityChange', 'Country of a city', 1, 'OBRIVIA', 'spProcessCustomerCityChange', NULL, NULL);

INSERT INTO Sys_ProcessParamsConfig (Name, PropertyName, Label, ControlType, DataType, SQLSentence, PositionX, PositionY, Width, Required, OnChangeProcessName) VALUES
  ('CustomersByCountry', 'Country', 'Country', '3', 'System.String', 'select distinct [country], [country] from [customers] order by [country]', 0, 0, 2, 1, NULL),
  ('CustomersByCountry', 'City', 'City', '3', 'System.String', 'select distinct [city], [city] from [customers] order by [city]', 0, 1, 2, 0, 'CustomerCityChange');

INSERT INTO Sys_ProcessDependencies (ProcessName, PropertyName, DependingPropertyName, Ordering, Descrip, SQLComboFilter, SQLVisible) VALUES
  ('CustomersByCountry', 'Country', 'City', 1, 'Cities of the country',
   '[country] = ''{Country}''', 'select count(*) > 0 from [customers] where [country] = ''{Country}''');

INSERT INTO Sys_Reports (ReportName, ReportDescrip, LoadProcessName) VALUES
  ('CustomerOrders', 'Orders of a customer', NULL);

INSERT INTO Sys_ReportParamsConfig (Name, PropertyName, Label, ControlType, DataType, SQLSentence, PositionX, PositionY, Width, Required) VALUES
  ('CustomerOrders', 'CustomerId', 'Customer', '3', 'System.Int32', 'select [customerid], [name] from [customers] order by [name]', 0, 0, 2, 1),
  ('CustomerOrders', 'FromDate', 'From', '5', 'System.DateTime', NULL, 0, 1, 1, 0);

INSERT INTO Sys_ReportDependencies (ReportName, PropertyName, DependingPropertyName, Ordering, Descrip, SQLValue) VALUES
  ('CustomerOrders', 'CustomerId', 'FromDate', 1, 'Since the customer was created',
   'select [createdon] from [customers] where [customerid] = {CustomerId}');
