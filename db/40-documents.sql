USE obrivia;
-- Documents of records: how each object keeps them, their categories and kinds, the boxes (files stored under the
-- documents' root, or links) and their links to records, the ERP's register; chatter on records and the people one
-- may mention; the demo contracts with their documents and a customer's chatter. Re-runnable.

DROP VIEW IF EXISTS FWORKSDOCUMENTFLEX, chatterusers, chattermessagesview;
DROP TABLE IF EXISTS documentlinks, erpdocumentlinks, documents, FWORKSDOCUMENTERPFLEX, documentconfig, documentcategories,
  documentextensions, contracts, chatterconfig, chattermessages, chatterprofiles;
DROP PROCEDURE IF EXISTS spSetDocument;
DROP PROCEDURE IF EXISTS spAppendDocument;

-- How an object keeps its documents: STORAGEMODE flx (here) or erp (the ERP's register, OBJECT its object there);
-- MODULE the table of its records, keyed by CODE; DOCPATH the box under the documents' root ({fields} of the record;
-- a folder per record when DOCCREATLEVEL); what may be created or linked of each kind (diskFile, diskPhoto,
-- diskAttachment, diskFolder, dropboxFile, driveFile, and the cloud folders the browser offers); the default category,
-- the filter of its categories and its allowed extensions (Sys_FileExtensions).
CREATE TABLE documentconfig (
  OBJECTNAME VARCHAR(100) PRIMARY KEY,
  STORAGEMODE VARCHAR(10) NOT NULL DEFAULT 'flx',
  MODULE VARCHAR(100) NOT NULL,
  OBJECT VARCHAR(100) NOT NULL DEFAULT '',
  DOCPATH VARCHAR(400) NOT NULL DEFAULT '',
  DOCCREATLEVEL BOOLEAN NOT NULL DEFAULT 0,
  diskFileCreate BOOLEAN NOT NULL DEFAULT 0, diskFileLink BOOLEAN NOT NULL DEFAULT 0,
  diskPhotoCreate BOOLEAN NOT NULL DEFAULT 0, diskPhotoLink BOOLEAN NOT NULL DEFAULT 0,
  diskAttachmentCreate BOOLEAN NOT NULL DEFAULT 0, diskAttachmentLink BOOLEAN NOT NULL DEFAULT 0,
  diskFolderCreate BOOLEAN NOT NULL DEFAULT 0, diskFolderLink BOOLEAN NOT NULL DEFAULT 0,
  dropboxFileCreate BOOLEAN NOT NULL DEFAULT 0, dropboxFileLink BOOLEAN NOT NULL DEFAULT 0,
  dropboxFolderCreate BOOLEAN NOT NULL DEFAULT 0, dropboxFolderLink BOOLEAN NOT NULL DEFAULT 0,
  driveFileCreate BOOLEAN NOT NULL DEFAULT 0, driveFileLink BOOLEAN NOT NULL DEFAULT 0,
  driveFolderCreate BOOLEAN NOT NULL DEFAULT 0, driveFolderLink BOOLEAN NOT NULL DEFAULT 0,
  DEFAULTCATEGORY VARCHAR(20) NOT NULL DEFAULT '',
  CATEGORYFILTER VARCHAR(400) NOT NULL DEFAULT '',
  EXTENSIONID VARCHAR(50) NOT NULL DEFAULT ''
);

-- Categories of documents; OBJECTNAME the object whose documents they sort (NULL: any).
CREATE TABLE documentcategories (
  CATEGID VARCHAR(20) PRIMARY KEY,
  MEMO VARCHAR(200) NOT NULL,
  OBJECTNAME VARCHAR(100) NULL
);

-- Kinds of file by extension (without the dot): the ERP's code of each, its name and icon.
CREATE TABLE documentextensions (
  EXTENSION VARCHAR(20) PRIMARY KEY,
  EXTENSIONID VARCHAR(20) NOT NULL,
  DOCTYPENAME VARCHAR(100) NOT NULL,
  ICONCLASS VARCHAR(100) NOT NULL
);

-- The boxes: a document stored under the documents' root (DOCPATH relative to it) or a link (DOCPATH its address);
-- INPROGRESS while its parts are still being uploaded; DOCORIGIN FLX, or DOCORIGIN when the ERP's path made it.
CREATE TABLE documents (
  DOCGUID VARCHAR(36) PRIMARY KEY,
  NAME VARCHAR(200) NOT NULL DEFAULT '',
  DOCEXT VARCHAR(20) NOT NULL DEFAULT '',
  DOCTYPE VARCHAR(50) NOT NULL DEFAULT '',
  DOCPATH VARCHAR(1000) NOT NULL DEFAULT '',
  DOWNPATH VARCHAR(1000) NOT NULL DEFAULT '',
  CLOUDGUID VARCHAR(200) NULL,
  CODCATEGORY VARCHAR(20) NULL,
  DESCRIPTION VARCHAR(400) NOT NULL DEFAULT '',
  DOCORIGIN VARCHAR(20) NOT NULL DEFAULT 'FLX',
  INPROGRESS BOOLEAN NOT NULL DEFAULT 0,
  CREATEDATE DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CREATEDBY INT NULL
);

-- A box linked to a record (CODSUBJUNCTION its CODE) of an object; a box may be linked to several.
CREATE TABLE documentlinks (
  DOCGUID VARCHAR(36) NOT NULL,
  OBJECTNAME VARCHAR(100) NOT NULL,
  CODSUBJUNCTION VARCHAR(100) NOT NULL,
  PRIMARY KEY (DOCGUID, OBJECTNAME, CODSUBJUNCTION),
  FOREIGN KEY (DOCGUID) REFERENCES documents (DOCGUID) ON DELETE CASCADE
);

-- The ERP's register of documents, and their links to the ERP's records (OBJECTNAME its object, CODOBJERP the CODE).
CREATE TABLE FWORKSDOCUMENTERPFLEX (
  DOCGUID VARCHAR(36) PRIMARY KEY DEFAULT (UUID()),
  CODDOC VARCHAR(200) NOT NULL DEFAULT '',
  DOCNAME VARCHAR(200) NOT NULL DEFAULT '',
  DOCEXTENSION VARCHAR(20) NOT NULL DEFAULT '',
  CREATEDATE DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CATEGID VARCHAR(20) NULL,
  DESCRIPTION VARCHAR(400) NOT NULL DEFAULT ''
);
CREATE TABLE erpdocumentlinks (
  DOCGUID VARCHAR(36) NOT NULL,
  OBJECTNAME VARCHAR(100) NOT NULL,
  CODOBJERP VARCHAR(100) NOT NULL,
  PRIMARY KEY (DOCGUID, OBJECTNAME, CODOBJERP),
  FOREIGN KEY (DOCGUID) REFERENCES FWORKSDOCUMENTERPFLEX (DOCGUID) ON DELETE CASCADE
);

-- The documents of records as the lists show them: one row per box and record.
CREATE VIEW FWORKSDOCUMENTFLEX AS
SELECT d.DOCGUID, l.OBJECTNAME, l.CODSUBJUNCTION AS CODOBJERP, d.NAME, d.CREATEDATE, c.MEMO AS CATEGORY,
       d.CODCATEGORY AS CATEGID, d.CODCATEGORY, d.DESCRIPTION, d.DESCRIPTION AS MEMO, d.DOCORIGIN,
       IF(d.DOCPATH LIKE '%://%', 'fa-link', COALESCE(x.ICONCLASS, 'fa-file-o')) AS ICONCLASS,
       x.DOCTYPENAME, d.INPROGRESS, d.DOCPATH, d.DOCTYPE
  FROM documents d
  JOIN documentlinks l ON l.DOCGUID = d.DOCGUID
  LEFT JOIN documentcategories c ON c.CATEGID = d.CODCATEGORY
  LEFT JOIN documentextensions x ON CONCAT('.', x.EXTENSION) = d.DOCEXT;

DELIMITER //

-- Registers a document of a record (stored in its box, or a link) and links it to the record; a partial upload
-- stays in progress until its last part. Answers it as the lists show it.
CREATE PROCEDURE spSetDocument(IN DOCNAME VARCHAR(200), IN DOCEXT VARCHAR(20), IN OBJECTNAME VARCHAR(100), IN DOCTYPE VARCHAR(50),
  IN CODSUBJUNCTION VARCHAR(100), IN DOCPATH VARCHAR(1000), IN DOWNPATH VARCHAR(1000), IN DOCPARTIALUPLOAD BOOLEAN,
  IN CLOUDGUID VARCHAR(200), IN CODCATEGORY VARCHAR(20))
BEGIN
  DECLARE g VARCHAR(36) DEFAULT UUID();
  INSERT INTO documents (DOCGUID, NAME, DOCEXT, DOCTYPE, DOCPATH, DOWNPATH, CLOUDGUID, CODCATEGORY, INPROGRESS, CREATEDBY)
    VALUES (g, DOCNAME, DOCEXT, DOCTYPE, DOCPATH, COALESCE(DOWNPATH, ''), CLOUDGUID, CODCATEGORY, COALESCE(DOCPARTIALUPLOAD, 0), @UserId);
  INSERT INTO documentlinks (DOCGUID, OBJECTNAME, CODSUBJUNCTION) VALUES (g, OBJECTNAME, CODSUBJUNCTION);
  SELECT f.* FROM FWORKSDOCUMENTFLEX f WHERE f.DOCGUID = g AND f.OBJECTNAME = OBJECTNAME AND f.CODOBJERP = CODSUBJUNCTION;
END //

-- The last part of a document's upload has come: it is no longer in progress.
CREATE PROCEDURE spAppendDocument(IN DOCGUID VARCHAR(36))
BEGIN
  UPDATE documents d SET d.INPROGRESS = 0 WHERE d.DOCGUID = DOCGUID;
END //

DELIMITER ;

-- Demo records that keep documents: contracts of the customers, keyed by CODE.
CREATE TABLE contracts (
  CODE VARCHAR(20) PRIMARY KEY,
  customerid INT NOT NULL,
  title VARCHAR(200) NOT NULL,
  signedon DATE NULL
);

-- Chatter of an object's records: the field that keys them and the one of the mails' subject, whether mentions are
-- notified and mailed, the object and view of the people one may mention, the editor's options.
CREATE TABLE chatterconfig (
  objectname VARCHAR(100) PRIMARY KEY,
  keyfield VARCHAR(100) NOT NULL,
  subjectfield VARCHAR(100) NOT NULL DEFAULT '',
  notifymentions BOOLEAN NOT NULL DEFAULT 0,
  mailmentions BOOLEAN NOT NULL DEFAULT 0,
  mentionsobject VARCHAR(100) NOT NULL DEFAULT '',
  mentionsview VARCHAR(100) NOT NULL DEFAULT '',
  customoptions VARCHAR(1000) NOT NULL DEFAULT ''
);

-- Messages on a record (objectname, objectid), or replies to a message; CODE keys them, so that they keep documents.
CREATE TABLE chattermessages (
  CODE VARCHAR(36) PRIMARY KEY DEFAULT (UUID()),
  objectname VARCHAR(100) NULL,
  objectid VARCHAR(100) NULL,
  parentmessage VARCHAR(36) NULL,
  content TEXT,
  contentmarked TEXT,
  userid INT NULL,
  username VARCHAR(100) NOT NULL DEFAULT '',
  createdon DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- What the chatter shows of a user: avatar and mail address.
CREATE TABLE chatterprofiles (
  userid INT PRIMARY KEY,
  avatar VARCHAR(200) NOT NULL DEFAULT '',
  email VARCHAR(200) NOT NULL DEFAULT ''
);

-- The people one may mention, and the messages with their author, avatar and number of attachments.
CREATE VIEW chatterusers AS
SELECT u.userid AS id, u.username AS name, COALESCE(p.avatar, '') AS avatar, COALESCE(p.email, '') AS email
  FROM users u LEFT JOIN chatterprofiles p ON p.userid = u.userid;
CREATE VIEW chattermessagesview AS
SELECT m.*, COALESCE(u.username, m.username) AS author, COALESCE(p.avatar, '') AS avatar,
       (SELECT COUNT(*) FROM documentlinks l WHERE l.OBJECTNAME = 'ChatterMessage' AND l.CODSUBJUNCTION = m.CODE) AS attachments
  FROM chattermessages m LEFT JOIN users u ON u.userid = m.userid LEFT JOIN chatterprofiles p ON p.userid = m.userid;

DELETE FROM objects WHERE objectname IN ('DocumentConfig', 'DocumentBox', 'DocumentLink', 'DocumentERPLink', 'EFWORKSDOCUMENTFLEX',
  'FWORKSDOCUMENTFLEX', 'FWORKSDOCUMENTERPFLEX', 'Contracts', 'Contract', 'ChatterConfig', 'ChatterMessage', 'ChatterUsers', 'ChatterUser');
INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('DocumentConfig', 'documentconfig', 'OBJECTNAME', 'OBRIVIA', 0, '', '', 'Document configuration', 'fa-cog', ''),
  ('DocumentBox', 'documents', 'DOCGUID', 'OBRIVIA', 0, '', '', 'Document', 'fa-file-o', ''),
  ('DocumentLink', 'documentlinks', 'DOCGUID', 'OBRIVIA', 0, '', '', 'Document of a record', 'fa-paperclip', ''),
  ('DocumentERPLink', 'erpdocumentlinks', 'DOCGUID', 'OBRIVIA', 0, '', '', 'Document of an ERP record', 'fa-paperclip', ''),
  ('EFWORKSDOCUMENTFLEX', 'FWORKSDOCUMENTFLEX', 'DOCGUID', 'OBRIVIA', 1, 'FWORKSDOCUMENTFLEX', '', 'Documents of records', 'fa-files-o', ''),
  ('FWORKSDOCUMENTFLEX', 'FWORKSDOCUMENTFLEX', 'DOCGUID', 'OBRIVIA', 0, '', 'EFWORKSDOCUMENTFLEX', 'Document of a record', 'fa-file-o', ''),
  ('FWORKSDOCUMENTERPFLEX', 'FWORKSDOCUMENTERPFLEX', 'DOCGUID', 'OBRIVIA', 0, 'FWORKSDOCUMENTERPFLEX', '', 'ERP document', 'fa-file-o', ''),
  ('Contracts', 'contracts', 'CODE', 'OBRIVIA', 1, 'Contract', '', 'Contracts', 'fa-files-o', ''),
  ('Contract', 'contracts', 'CODE', 'OBRIVIA', 0, '', 'Contracts', 'Contract {CODE}', 'fa-file-text-o', ''),
  ('ChatterConfig', 'chatterconfig', 'objectname', 'OBRIVIA', 0, '', '', 'Chatter configuration', 'fa-cog', ''),
  ('ChatterMessage', 'chattermessages', 'CODE', 'OBRIVIA', 0, '', '', 'Message', 'fa-comment', ''),
  ('ChatterUsers', 'chatterusers', 'id', 'OBRIVIA', 1, 'ChatterUser', '', 'People to mention', 'fa-users', ''),
  ('ChatterUser', 'chatterusers', 'id', 'OBRIVIA', 0, '', 'ChatterUsers', 'Person to mention', 'fa-user', '');

-- The user profile sees the contracts and their documents but adds none; it writes chatter.
DELETE FROM objectrights WHERE objectname IN ('DocumentLink', 'DocumentBox', 'EFWORKSDOCUMENTFLEX', 'FWORKSDOCUMENTFLEX', 'Contracts', 'Contract', 'ChatterMessage', 'ChatterUsers');
INSERT INTO objectrights (profileid, objectname, canview, canviewcollection, caninsert, canupdate, candelete) VALUES
  (2, 'DocumentLink', 1, 1, 0, 0, 0), (2, 'DocumentBox', 1, 1, 0, 0, 0), (2, 'EFWORKSDOCUMENTFLEX', 1, 1, 0, 0, 0),
  (2, 'FWORKSDOCUMENTFLEX', 1, 1, 0, 0, 0), (2, 'Contracts', 1, 1, 0, 0, 0), (2, 'Contract', 1, 1, 0, 0, 0),
  (2, 'ChatterMessage', 1, 1, 1, 0, 0), (2, 'ChatterUsers', 1, 1, 0, 0, 0);

DELETE FROM objectviews WHERE objectname IN ('EFWORKSDOCUMENTFLEX', 'FWORKSDOCUMENTERPFLEX', 'ChatterMessage', 'ChatterUsers');
INSERT INTO objectviews (objectname, viewname, description, sqlsentence) VALUES
  ('EFWORKSDOCUMENTFLEX', 'Documents', 'Documents', 'select * from [FWORKSDOCUMENTFLEX]'),
  ('FWORKSDOCUMENTERPFLEX', 'Documents', 'Documents', 'select r.[DOCGUID], r.[CODDOC] as [NAME], r.[CREATEDATE], c.[MEMO] as [CATEGORY], r.[CATEGID], r.[DESCRIPTION], d.[DOCORIGIN], coalesce(x.[ICONCLASS], ''fa-file-o'') as [ICONCLASS], d.[DOCPATH], x.[DOCTYPENAME], l.[OBJECTNAME], l.[CODOBJERP] from [FWORKSDOCUMENTERPFLEX] r join [erpdocumentlinks] l on l.[DOCGUID] = r.[DOCGUID] join [documents] d on d.[DOCGUID] = r.[DOCGUID] left join [documentcategories] c on c.[CATEGID] = r.[CATEGID] left join [documentextensions] x on x.[EXTENSIONID] = r.[DOCEXTENSION]'),
  ('ChatterMessage', 'Messages', 'Messages', 'select * from [chattermessagesview]'),
  ('ChatterUsers', 'Mentions', 'People to mention', 'select [id], [name], [avatar], [email] from [chatterusers]');

DELETE FROM appsettings WHERE settingkey = 'ERPDocumentsFolder';
INSERT INTO appsettings (settingkey, value) VALUES ('ERPDocumentsFolder', 'erpdocuments/');

-- Demo: contracts keep their files in a box per customer and contract; chatter messages keep attachments.
INSERT INTO documentconfig (OBJECTNAME, STORAGEMODE, MODULE, DOCPATH, DOCCREATLEVEL, diskFileCreate, diskFileLink, diskPhotoCreate,
    driveFileLink, dropboxFileLink, DEFAULTCATEGORY, CATEGORYFILTER, EXTENSIONID) VALUES
  ('Contract', 'flx', 'contracts', 'contracts/{customerid}', 1, 1, 0, 1, 1, 1, 'GEN', '[OBJECTNAME] is null or [OBJECTNAME] = ''contract''', 'documents'),
  ('ChatterMessage', 'flx', 'chattermessages', 'chatter', 1, 1, 0, 1, 0, 0, '', '', '');
INSERT INTO documentcategories (CATEGID, MEMO, OBJECTNAME) VALUES
  ('GEN', 'General', NULL), ('SIG', 'Signed copies', 'Contract'), ('ANX', 'Annexes', 'Contract'), ('INV', 'Invoices', 'Order');
INSERT INTO documentextensions (EXTENSION, EXTENSIONID, DOCTYPENAME, ICONCLASS) VALUES
  ('pdf', 'PDF', 'PDF document', 'fa-file-pdf-o'), ('txt', 'TXT', 'Text', 'fa-file-text-o'),
  ('docx', 'DOCX', 'Word document', 'fa-file-word-o'), ('png', 'PNG', 'Picture', 'fa-file-image-o');
INSERT INTO contracts (CODE, customerid, title, signedon) VALUES
  ('C-001', 1, 'Tools maintenance 2026', '2026-01-20'),
  ('C-002', 2, 'Harbor logistics', '2026-02-10'),
  ('C-003', 4, 'Food supply', NULL);
INSERT INTO documents (DOCGUID, NAME, DOCEXT, DOCTYPE, DOCPATH, CODCATEGORY, DESCRIPTION, CREATEDATE, CREATEDBY) VALUES
  ('d0c00000-0000-4000-8000-000000000001', 'Terms', '.pdf', 'driveFile', 'https://example.com/contracts/C-001/terms.pdf', 'SIG', 'Signed terms', '2026-01-20 10:00:00', 1),
  ('d0c00000-0000-4000-8000-000000000002', 'Price list', '.pdf', 'dropboxFile', 'https://example.com/prices/2026.pdf', 'ANX', 'Shared by both contracts', '2026-02-10 12:30:00', 1);
INSERT INTO documentlinks (DOCGUID, OBJECTNAME, CODSUBJUNCTION) VALUES
  ('d0c00000-0000-4000-8000-000000000001', 'Contract', 'C-001'),
  ('d0c00000-0000-4000-8000-000000000002', 'Contract', 'C-001'),
  ('d0c00000-0000-4000-8000-000000000002', 'Contract', 'C-002');

INSERT INTO chatterconfig (objectname, keyfield, subjectfield, notifymentions, mailmentions, mentionsobject, mentionsview, customoptions) VALUES
  ('Customer', 'customerid', 'name', 1, 1, 'ChatterUsers', 'Mentions', '{"maxLength":500}'),
  ('Contract', 'CODE', 'title', 0, 1, 'ChatterUsers', 'Mentions', '');
INSERT INTO chatterprofiles (userid, avatar, email) VALUES (1, 'img/avatars/admin.png', 'admin@example.com'), (2, '', 'user@example.com');
INSERT INTO chattermessages (CODE, objectname, objectid, parentmessage, content, contentmarked, userid, username, createdon) VALUES
  ('c4a70000-0000-4000-8000-000000000001', 'Customer', '1', NULL, 'New prices agreed with user.', 'New prices agreed with @[user](2).', 1, 'admin', '2026-03-02 09:15:00'),
  ('c4a70000-0000-4000-8000-000000000002', NULL, NULL, 'c4a70000-0000-4000-8000-000000000001', 'Thanks, I will update the orders.', 'Thanks, I will update the orders.', 2, 'user', '2026-03-02 10:40:00'),
  ('c4a70000-0000-4000-8000-000000000003', 'Contract', 'C-001', NULL, 'Signed copy is on its way.', 'Signed copy is on its way.', 1, 'admin', '2026-01-21 16:05:00');
