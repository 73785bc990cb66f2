-- STAND-IN for the face-recognition service that ImageRecognitionManager.GenerateEncodings runs through the
-- process ImageFaceRecognitionEncodingGen (db/45-images.sql): no recognition service is at hand, so the database
-- gives each image without an encoding the fingerprint it can compute, SHA-256 of its owner and stored file; an
-- image whose object has no image configuration gets a lastError instead. Answers how many images it encoded.
-- Loaded by db/load.sh after db/.
USE obrivia;
DROP PROCEDURE IF EXISTS spGenerateImageEncodings;
DELIMITER //
CREATE PROCEDURE spGenerateImageEncodings(IN FormXml LONGTEXT, IN ContextVars LONGTEXT)
BEGIN
  UPDATE Image i LEFT JOIN ImageEntityConfiguration c ON c.name = i.ownerObjectName
     SET i.lastError = IF(c.name IS NULL, CONCAT('No image configuration for ', i.ownerObjectName), '')
   WHERE i.faceRecognitionEncoding = '';
  UPDATE Image i SET i.faceRecognitionEncoding = SHA2(CONCAT_WS('|', i.ownerObjectName, i.ownerObjectId, i.path), 256)
   WHERE i.faceRecognitionEncoding = '' AND i.lastError = '';
  SELECT ROW_COUNT() AS encoded;
END //
DELIMITER ;
