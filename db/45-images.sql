USE obrivia;
-- Images of records: how each object keeps them (image entity configuration), their classifications, the images
-- (the platform's own table, and that of an external instance), the procedures that the image managers call,
-- and the process that computes the images' encodings (its procedure, a stand-in, is stubs/ImageEncodings.sql).
-- Re-runnable: it drops and deletes what it makes first.

DROP TABLE IF EXISTS ImageEntityConfiguration, ImageClassification, Image, InstanceImage, InstanceImageDemoted;
DROP PROCEDURE IF EXISTS spInsertNewImage;
DROP PROCEDURE IF EXISTS spInsertNewImageELVAVEL;
DROP PROCEDURE IF EXISTS spDeleteImageELVAVEL;
DELETE FROM objects WHERE objectname IN ('Image', 'ImageCollection', 'InstanceImage', 'SubentityConfiguration');
DELETE FROM objectrights WHERE objectname IN ('Image', 'ImageCollection', 'InstanceImage', 'SubentityConfiguration');
DELETE FROM Sys_Processes WHERE ProcessName = 'ImageFaceRecognitionEncodingGen';
DELETE FROM appsettings WHERE settingkey = 'InstanceImagesPath';

-- How an object's records keep images: the object's key column and table; an instanceName keeps them in the
-- instance's table (InstanceImage, files in the folder of the InstanceImagesPath setting), a blank one in Image,
-- files under the images root in defaultRootPath ({fields} of the record allowed), in a folder per record when
-- subfolderById. allowedExtensions: '.png|.jpg', or '*' for any. internalUse rows are not offered to the managers.
CREATE TABLE ImageEntityConfiguration (
  name VARCHAR(100) PRIMARY KEY,
  PrimaryKey VARCHAR(100) NOT NULL,
  tableName VARCHAR(100) NOT NULL DEFAULT '',
  instanceName VARCHAR(100) NOT NULL DEFAULT '',
  allowedExtensions VARCHAR(400) NOT NULL DEFAULT '*',
  defaultRootPath VARCHAR(400) NOT NULL DEFAULT '',
  subfolderById BOOLEAN NOT NULL DEFAULT 0,
  defaultImageClassId INT NULL,
  internalUse BOOLEAN NOT NULL DEFAULT 0
);

CREATE TABLE ImageClassification (
  imageClassId INT PRIMARY KEY,
  description VARCHAR(200) NOT NULL
);

-- The images of records (path: under the images root). One main image per record, orderNumber from 1.
CREATE TABLE Image (
  id VARCHAR(36) PRIMARY KEY,
  ownerObjectName VARCHAR(100) NOT NULL,
  ownerObjectId VARCHAR(100) NOT NULL,
  name VARCHAR(200) NOT NULL,
  description VARCHAR(400) NOT NULL DEFAULT '',
  path VARCHAR(600) NOT NULL,
  imageClassId INT NULL,
  mainImage BOOLEAN NOT NULL DEFAULT 0,
  orderNumber INT NOT NULL DEFAULT 1,
  createdOn DATETIME NULL,
  faceRecognitionEncoding VARCHAR(1000) NOT NULL DEFAULT '',
  lastError VARCHAR(400) NOT NULL DEFAULT '',
  KEY (ownerObjectName, ownerObjectId)
);

-- The images of an external instance's records: by table and record id, files by fileName in one folder.
CREATE TABLE InstanceImage (
  id INT AUTO_INCREMENT PRIMARY KEY,
  tableName VARCHAR(100) NOT NULL,
  recordId VARCHAR(100) NOT NULL,
  fileName VARCHAR(200) NOT NULL,
  description VARCHAR(400) NOT NULL DEFAULT '',
  imageClassId INT NULL,
  mainImage BOOLEAN NOT NULL DEFAULT 0,
  orderNumber INT NOT NULL DEFAULT 1,
  KEY (tableName, recordId)
);

-- Keeps (for the signed-in user, the connection's @UserId) the image that last stopped being main, so that the
-- next command, on whatever connection, passes the main role to another one.
CREATE TABLE InstanceImageDemoted (
  userid INT PRIMARY KEY,
  id INT NOT NULL
);
CREATE TRIGGER InstanceImage_demoted BEFORE UPDATE ON InstanceImage
  FOR EACH ROW INSERT INTO InstanceImageDemoted (userid, id) SELECT COALESCE(@UserId, 0), OLD.id FROM DUAL
    WHERE OLD.mainImage = 1 AND NEW.mainImage = 0 ON DUPLICATE KEY UPDATE id = OLD.id;

DELIMITER //

-- Adds an image of a record, last in order; the record's first image is its main one. createdOn as text
-- (yyyy-MM-dd hh:mm:ss, or MM/dd/yyyy with the time); now when blank, in another form or not a date. Answers the new row.
CREATE PROCEDURE spInsertNewImage(IN ownerObjectName VARCHAR(100), IN ownerObjectId VARCHAR(100), IN name VARCHAR(200), IN description VARCHAR(400),
                                  IN path VARCHAR(600), IN imageClassId INT, IN createdOn VARCHAR(40))
BEGIN
  DECLARE newId VARCHAR(36) DEFAULT UUID();
  DECLARE nextOrder INT;
  DECLARE hasMain INT;
  DECLARE madeOn DATETIME;
  BEGIN
    DECLARE EXIT HANDLER FOR 1292, 1411 SET madeOn = NULL;
    SET madeOn = CASE
      WHEN createdOn REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}( [0-9]{2}:[0-9]{2}:[0-9]{2})?$' THEN CAST(createdOn AS DATETIME)
      WHEN createdOn REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4} [0-9]{1,2}:[0-9]{2}:[0-9]{2}$' THEN STR_TO_DATE(createdOn, '%m/%d/%Y %H:%i:%s')
      WHEN createdOn REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4} [0-9]{1,2}:[0-9]{2}:[0-9]{2} [AP]M$' THEN STR_TO_DATE(createdOn, '%m/%d/%Y %r') END;
  END;
  SET madeOn = COALESCE(madeOn, NOW());
  SELECT COALESCE(MAX(i.orderNumber), 0) + 1, COALESCE(MAX(i.mainImage), 0) INTO nextOrder, hasMain
    FROM Image i WHERE i.ownerObjectName = ownerObjectName AND i.ownerObjectId = ownerObjectId;
  INSERT INTO Image (id, ownerObjectName, ownerObjectId, name, description, path, imageClassId, mainImage, orderNumber, createdOn)
  VALUES (newId, ownerObjectName, ownerObjectId, name, COALESCE(description, ''), path, imageClassId, hasMain = 0, nextOrder, madeOn);
  SELECT i.* FROM Image i WHERE i.id = newId;
END //

CREATE PROCEDURE spInsertNewImageELVAVEL(IN ownerObjectName VARCHAR(100), IN ownerObjectId VARCHAR(100), IN name VARCHAR(200), IN path VARCHAR(600))
  CALL spInsertNewImage(ownerObjectName, ownerObjectId, name, '', path, NULL, NULL) //

-- Removes an image (an error when there is none of that id): the images after it move up one place, and when it
-- was the main one the record's first image becomes main. Answers the id.
CREATE PROCEDURE spDeleteImageELVAVEL(IN id VARCHAR(36))
BEGIN
  DECLARE ownerName, ownerId VARCHAR(100);
  DECLARE place INT;
  DECLARE wasMain INT;
  SELECT i.ownerObjectName, i.ownerObjectId, i.orderNumber, i.mainImage INTO ownerName, ownerId, place, wasMain FROM Image i WHERE i.id = id;
  IF ownerName IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'There is no image of that id.';
  END IF;
  DELETE i FROM Image i WHERE i.id = id;
  UPDATE Image i SET i.orderNumber = i.orderNumber - 1 WHERE i.ownerObjectName = ownerName AND i.ownerObjectId = ownerId AND i.orderNumber > place;
  IF wasMain = 1 THEN
    UPDATE Image i SET i.mainImage = 1 WHERE i.ownerObjectName = ownerName AND i.ownerObjectId = ownerId ORDER BY i.orderNumber LIMIT 1;
  END IF;
  SELECT id AS id;
END //

DELIMITER ;

INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('Image', 'Image', 'id', 'OBRIVIA', 0, 'Image', 'ImageCollection', 'Image', 'fa-picture-o', ''),
  ('ImageCollection', 'Image', 'id', 'OBRIVIA', 1, 'Image', '', 'Images', 'fa-picture-o', ''),
  ('InstanceImage', 'InstanceImage', 'id', 'OBRIVIA', 0, 'InstanceImage', '', 'Instance image', 'fa-picture-o', ''),
  ('SubentityConfiguration', 'ImageEntityConfiguration', 'name', 'OBRIVIA', 0, '', '', 'Image configuration', 'fa-cog', '');

-- The user profile sees images but may not add, change or remove them.
INSERT INTO objectrights (profileid, objectname, canview, canviewcollection, caninsert, canupdate, candelete) VALUES
  (2, 'Image', 1, 1, 0, 0, 0), (2, 'ImageCollection', 1, 1, 0, 0, 0), (2, 'InstanceImage', 1, 1, 0, 0, 0);

INSERT INTO Sys_Processes (ProcessName, ProcessDescrip, TypeId, ConnStringId, StoredName) VALUES
  ('ImageFaceRecognitionEncodingGen', 'Encodings of the images', 1, 'OBRIVIA', 'spGenerateImageEncodings');

-- The folder of the instance's image files: a path of the machine, so the demo leaves it unset.
INSERT INTO appsettings (settingkey, value) VALUES ('InstanceImagesPath', NULL);

-- Demo: customers keep photos in a folder each; orders keep theirs in the ERP instance's table.
INSERT INTO ImageClassification (imageClassId, description) VALUES (1, 'General'), (2, 'Product'), (3, 'Document');
INSERT INTO ImageEntityConfiguration (name, PrimaryKey, tableName, instanceName, allowedExtensions, defaultRootPath, subfolderById, defaultImageClassId) VALUES
  ('Customer', 'customerid', 'customers', '', '.png|.jpg|.jpeg|.gif', 'customers/', 1, NULL),
  ('Order', 'orderid', 'orders', 'ERP', '.png|.jpg', '', 0, 2);
INSERT INTO Image (id, ownerObjectName, ownerObjectId, name, description, path, imageClassId, mainImage, orderNumber, createdOn) VALUES
  ('6f1c2a52-3e0b-4d7e-9a51-0c6a1f2b7d01', 'Customer', '1', 'storefront', 'Shop front', '~/customers/1/storefront.jpg', 1, 1, 1, '2026-01-12 10:00:00'),
  ('6f1c2a52-3e0b-4d7e-9a51-0c6a1f2b7d02', 'Customer', '1', 'catalogue', 'Catalogue cover', '~/customers/1/catalogue.png', 2, 0, 2, '2026-01-15 16:30:00');
INSERT INTO InstanceImage (tableName, recordId, fileName, description, imageClassId, mainImage, orderNumber) VALUES
  ('orders', '1', 'order1-delivery.jpg', 'Delivery note', 3, 1, 1);
