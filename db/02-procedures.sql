-- Stored procedures that the code calls by name, with named parameters.
USE obrivia;
DELIMITER //

-- The rows of ObjectName whose key the user put in the basket.
CREATE PROCEDURE spGetBasketList(IN ObjectName VARCHAR(100), IN UserId INT)
BEGIN
  DECLARE t VARCHAR(100);
  DECLARE k VARCHAR(100);
  SELECT o.tablename, o.uniqueidentifier INTO t, k FROM objects o WHERE o.objectname = ObjectName;
  SET @basketsql = CONCAT('SELECT * FROM `', REPLACE(t, '`', ''), '` WHERE CAST(`', REPLACE(k, '`', ''),
                          '` AS CHAR) IN (SELECT value FROM ftcBasket WHERE userid = ?)');
  SET @basketuser = UserId;
  PREPARE basketstmt FROM @basketsql;
  EXECUTE basketstmt USING @basketuser;
  DEALLOCATE PREPARE basketstmt;
END //

-- The user's favourite modules that the profile's matrix (comma list of security elements) still opens.
CREATE PROCEDURE spGetFavoritesLight(IN Matrix VARCHAR(4000), IN UserId INT)
BEGIN
  SELECT DISTINCT f.modulename
    FROM favorites f JOIN menus m ON m.modulename = f.modulename
   WHERE f.userid = UserId AND FIND_IN_SET(m.seid, Matrix) > 0
   ORDER BY f.modulename;
END //

-- The walkthrough steps of an object that the user has not done yet.
CREATE PROCEDURE spGetWalkthroughList(IN ObjectName VARCHAR(100), IN UserId INT)
BEGIN
  SELECT w.walkthrough AS Walkthrough, w.action, w.iconclass, w.iconname
    FROM walkthroughs w
   WHERE w.objectname = ObjectName
     AND NOT EXISTS (SELECT 1 FROM walkthroughsdone d WHERE d.userid = UserId AND d.walkthrough = w.walkthrough)
   ORDER BY w.ordering;
END //

CREATE PROCEDURE spGetPreferences(IN UserId INT)
BEGIN
  SELECT p.userid, p.showpreferences FROM userpreferences p WHERE p.userid = UserId ORDER BY p.showpreferences;
END //

DELIMITER ;
