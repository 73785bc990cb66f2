USE obrivia;
-- Kanban boards, timelines, master tables, notices, the processes and reports of objects, and the demo
-- projects they run on. Runs again cleanly: it drops what it creates and deletes its own rows of shared tables.

DROP VIEW IF EXISTS ux_search;
DROP TABLE IF EXISTS moduleboards, kanbansettings, kanbansettingorders, kanbancardorders, timelinesettings,
  mastertables, mastertablecolumns, notices, noticereads, objectprocesses, objectreports,
  taskstages, projects, tasks, paymentterms;
DROP PROCEDURE IF EXISTS spGetKanbanSetting;
DROP PROCEDURE IF EXISTS spGetKanbanSettingOrders;
DROP PROCEDURE IF EXISTS spGetTimelineSetting;
DROP PROCEDURE IF EXISTS sp_Notification_SetRead;
DROP PROCEDURE IF EXISTS sp_Notification_GetBadgeValue;

-- What a module shows beyond the modules table: its kanban or timeline setting, its icon.
CREATE TABLE moduleboards (
  modulename VARCHAR(100) PRIMARY KEY,
  kanbansettingsname VARCHAR(100) NOT NULL DEFAULT '',
  timelinesettingname VARCHAR(100) NOT NULL DEFAULT '',
  iconclass VARCHAR(100) NOT NULL DEFAULT ''
);

-- A kanban board: the record it is of (a module's object), its columns (a view of that record) and its cards
-- (a view of a related collection; CardColumnIdField is the card's column). Templates take the record's {fields}.
CREATE TABLE kanbansettings (
  KanbanSettingsName VARCHAR(100) PRIMARY KEY,
  BoardTitleTemplate VARCHAR(400) NOT NULL DEFAULT '',
  BoardDescripTemplate VARCHAR(400) NOT NULL DEFAULT '',
  BoardObjectName VARCHAR(100) NOT NULL DEFAULT '',
  ColumnViewName VARCHAR(100) NOT NULL,
  ColumnDescripField VARCHAR(100) NOT NULL DEFAULT '',
  ColumnIdField VARCHAR(100) NOT NULL,
  ColumnCssClassField VARCHAR(100) NOT NULL DEFAULT '',
  ColumnIconIdField VARCHAR(100) NOT NULL DEFAULT '',
  CardObjectName VARCHAR(100) NOT NULL,
  CardViewName VARCHAR(100) NOT NULL,
  CardIdField VARCHAR(100) NOT NULL,
  CardColumnIdField VARCHAR(100) NOT NULL,
  CardDescripField VARCHAR(100) NOT NULL DEFAULT '',
  CardContentTemplate VARCHAR(2000) NOT NULL DEFAULT '',
  onChangeColumnProcess VARCHAR(100) NOT NULL DEFAULT '',
  onCardClick VARCHAR(400) NOT NULL DEFAULT '',
  EndBoxLastState VARCHAR(100) NOT NULL DEFAULT '',
  EndBoxProcess VARCHAR(100) NOT NULL DEFAULT '',
  EndBoxText VARCHAR(200) NOT NULL DEFAULT '',
  EndBoxIconName VARCHAR(100) NOT NULL DEFAULT '',
  EndBoxCssClass VARCHAR(100) NOT NULL DEFAULT ''
);

-- The order of a board's cards: by these fields, first the lowest Order (OrderType ASC or DESC).
CREATE TABLE kanbansettingorders (
  KanbanSettingsName VARCHAR(100) NOT NULL,
  OrderField VARCHAR(100) NOT NULL,
  OrderType VARCHAR(5) NOT NULL DEFAULT 'ASC',
  `Order` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (KanbanSettingsName, OrderField)
);

-- The order in which the cards of one board (a setting and the board record's key) were last left.
CREATE TABLE kanbancardorders (
  DF_KANBANSETTINGS VARCHAR(100) NOT NULL,
  DF_ITEMID VARCHAR(100) NOT NULL,
  VL_CARDS VARCHAR(4000) NOT NULL DEFAULT '',
  PRIMARY KEY (DF_KANBANSETTINGS, DF_ITEMID)
);

-- A timeline: the object whose records are its items (dates, description, group property) or, when
-- advanced, the views of its collection that give the items and the groups ({ObjectWhere} in the group view
-- is the module's filter).
CREATE TABLE timelinesettings (
  TimelineSettingName VARCHAR(100) PRIMARY KEY,
  TimelineSettingDescrip VARCHAR(200) NOT NULL DEFAULT '',
  ObjectName VARCHAR(100) NOT NULL,
  Advanced BIT NOT NULL DEFAULT 0,
  Editable BIT NOT NULL DEFAULT 0,
  EventPageTypeId VARCHAR(20) NOT NULL DEFAULT '',
  WithGroups BIT NOT NULL DEFAULT 0,
  ShowItemsWithoutGroup BIT NOT NULL DEFAULT 0,
  TitleItemsWithoutGroup VARCHAR(200) NOT NULL DEFAULT '',
  LayoutName VARCHAR(100) NOT NULL DEFAULT '',
  DefaultRangeName VARCHAR(100) NOT NULL DEFAULT '',
  ShowControls BIT NOT NULL DEFAULT 1,
  OnInsertOpenNewWithDefaults BIT NOT NULL DEFAULT 0,
  PropertyDescrip VARCHAR(100) NOT NULL DEFAULT '',
  PropertyStartDate VARCHAR(100) NOT NULL DEFAULT '',
  PropertyEndDate VARCHAR(100) NOT NULL DEFAULT '',
  PropertyGroup VARCHAR(100) NOT NULL DEFAULT '',
  GroupViewName VARCHAR(100) NOT NULL DEFAULT '',
  GroupIdField VARCHAR(100) NOT NULL DEFAULT '',
  GroupDescripField VARCHAR(100) NOT NULL DEFAULT '',
  GroupClassNameField VARCHAR(100) NOT NULL DEFAULT '',
  GroupStyleField VARCHAR(100) NOT NULL DEFAULT '',
  GroupContentTemplate VARCHAR(2000) NOT NULL DEFAULT '',
  ItemViewName VARCHAR(100) NOT NULL DEFAULT '',
  ItemDescripField VARCHAR(100) NOT NULL DEFAULT '',
  ItemStartDateField VARCHAR(100) NOT NULL DEFAULT '',
  ItemEndDateField VARCHAR(100) NOT NULL DEFAULT '',
  ItemGroupField VARCHAR(100) NOT NULL DEFAULT '',
  ItemEditableField VARCHAR(100) NOT NULL DEFAULT '',
  ItemClassNameField VARCHAR(100) NOT NULL DEFAULT '',
  ItemStyleField VARCHAR(100) NOT NULL DEFAULT '',
  ItemTypeField VARCHAR(100) NOT NULL DEFAULT '',
  ItemContentTemplate VARCHAR(2000) NOT NULL DEFAULT '',
  ItemVisibleFrameTemplate VARCHAR(2000) NOT NULL DEFAULT '',
  OnMovingFunction VARCHAR(400) NOT NULL DEFAULT '',
  OnMoveFunction VARCHAR(400) NOT NULL DEFAULT '',
  OnDropObjectOnItemFunction VARCHAR(400) NOT NULL DEFAULT '',
  OnDeleteFunction VARCHAR(400) NOT NULL DEFAULT '',
  OnAddFunction VARCHAR(400) NOT NULL DEFAULT '',
  CustomOptions VARCHAR(2000) NOT NULL DEFAULT '',
  DefaultTime INT NOT NULL DEFAULT 0,
  MaxItems SMALLINT NOT NULL DEFAULT 5000
);

-- Master tables: small tables that their users keep by hand. A profile with the security element seid
-- (or an administrator) reads and writes them, as far as caninsert, canupdate and candelete allow.
CREATE TABLE mastertables (
  tablename VARCHAR(100) PRIMARY KEY,
  title VARCHAR(200) NOT NULL DEFAULT '',
  connstringid VARCHAR(50) NOT NULL DEFAULT 'OBRIVIA',
  seid VARCHAR(50) NOT NULL DEFAULT '',
  caninsert BIT NOT NULL DEFAULT 1,
  canupdate BIT NOT NULL DEFAULT 1,
  candelete BIT NOT NULL DEFAULT 1,
  orderby VARCHAR(100) NOT NULL DEFAULT ''
);

-- The columns that a master table shows and takes; an identity key is given by the database.
CREATE TABLE mastertablecolumns (
  tablename VARCHAR(100) NOT NULL,
  columnname VARCHAR(100) NOT NULL,
  label VARCHAR(200) NOT NULL DEFAULT '',
  iskey BIT NOT NULL DEFAULT 0,
  isidentity BIT NOT NULL DEFAULT 0,
  isreadonly BIT NOT NULL DEFAULT 0,
  required BIT NOT NULL DEFAULT 0,
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (tablename, columnname)
);

-- Notices, shown as navigation nodes: to one user, to a profile (referenceid), or to everyone (both null).
CREATE TABLE notices (
  noticeid INT AUTO_INCREMENT PRIMARY KEY,
  userid INT NULL,
  referenceid INT NULL,
  caption VARCHAR(200) NOT NULL,
  pagename VARCHAR(100) NOT NULL DEFAULT '',
  icon VARCHAR(100) NOT NULL DEFAULT '',
  createdon DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE noticereads (
  noticeid INT NOT NULL,
  userid INT NOT NULL,
  readon DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (noticeid, userid)
);

-- The processes and reports that an object's records offer; a blank seid is for every profile.
CREATE TABLE objectprocesses (
  objectname VARCHAR(100) NOT NULL,
  processname VARCHAR(100) NOT NULL,
  menutext VARCHAR(200) NOT NULL DEFAULT '',
  iconclass VARCHAR(100) NOT NULL DEFAULT '',
  targetid VARCHAR(100) NOT NULL DEFAULT '',
  defaults VARCHAR(400) NOT NULL DEFAULT '',
  seid VARCHAR(50) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (objectname, processname)
);

CREATE TABLE objectreports (
  objectname VARCHAR(100) NOT NULL,
  reportname VARCHAR(100) NOT NULL,
  iconclass VARCHAR(100) NOT NULL DEFAULT '',
  paramstargetid VARCHAR(100) NOT NULL DEFAULT '',
  seid VARCHAR(50) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (objectname, reportname)
);

-- The searches as the boards read them (object UX_SEARCH): a search's id and its own where.
CREATE VIEW ux_search AS SELECT searchid AS Guid_ID, objectname, name, searchwhere AS CM_TLE FROM searches;

DELIMITER //

CREATE PROCEDURE spGetKanbanSetting(IN KanbanSettingsName VARCHAR(100))
BEGIN
  SELECT k.* FROM kanbansettings k WHERE k.KanbanSettingsName = KanbanSettingsName;
END //

CREATE PROCEDURE spGetKanbanSettingOrders(IN KanbanSettingsName VARCHAR(100))
BEGIN
  SELECT o.OrderField, o.OrderType, o.`Order` FROM kanbansettingorders o
   WHERE o.KanbanSettingsName = KanbanSettingsName ORDER BY o.`Order`, o.OrderField;
END //

CREATE PROCEDURE spGetTimelineSetting(IN TimelineSettingName VARCHAR(100))
BEGIN
  SELECT t.* FROM timelinesettings t WHERE t.TimelineSettingName = TimelineSettingName;
END //

-- Marks a notice of the user read (all of them when NotificationId is null).
CREATE PROCEDURE sp_Notification_SetRead(IN NotificationId INT, IN UserId INT)
BEGIN
  INSERT IGNORE INTO noticereads (noticeid, userid)
  SELECT n.noticeid, u.userid FROM notices n JOIN users u ON u.userid = UserId
   WHERE (NotificationId IS NULL OR n.noticeid = NotificationId)
     AND (n.userid = u.userid OR n.referenceid = u.profileid OR (n.userid IS NULL AND n.referenceid IS NULL));
END //

-- How many notices to the user or to the reference (the user's profile) the user has not read.
CREATE PROCEDURE sp_Notification_GetBadgeValue(IN UserId INT, IN ReferenceId INT)
BEGIN
  SELECT COUNT(*) AS badge FROM notices n
   WHERE (n.userid = UserId OR n.referenceid = ReferenceId OR (n.userid IS NULL AND n.referenceid IS NULL))
     AND NOT EXISTS (SELECT 1 FROM noticereads r WHERE r.noticeid = n.noticeid AND r.userid = UserId);
END //

DELIMITER ;

-- Shared tables: this file's own rows, written afresh.
DELETE FROM objects WHERE objectname IN ('Projects', 'Project', 'Tasks', 'Task', 'UX_SEARCH', 'UX_KANBANSETTINGSORDERS');
DELETE FROM objectrights WHERE objectname IN ('Projects', 'Project', 'Tasks', 'Task');
DELETE FROM objectrelations WHERE objectname = 'Project';
DELETE FROM objectviews WHERE objectname IN ('Project', 'Tasks');
DELETE FROM Sys_ObjectsPropertyConfig WHERE Name = 'Task';
DELETE FROM searchproperties WHERE searchid = '5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4b01';
DELETE FROM searches WHERE searchid = '5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4b01';
DELETE FROM modules WHERE modulename IN ('ProjectBoard', 'TasksTimeline', 'TasksPriorityTimeline', 'ProjectPlanTimeline', 'ProjectTimelineMismatch',
  'ProjectSummary', 'WelcomeNote', 'TasksFunnel', 'TaskPriorities', 'ProjectRelations');
DELETE FROM moduletoolbars WHERE toolbarid = 'TasksBoard';

-- Demo: projects, their tasks and the stages a task goes through.
CREATE TABLE taskstages (
  stageid INT PRIMARY KEY,
  name VARCHAR(100) NOT NULL,
  cssclass VARCHAR(100) NOT NULL DEFAULT '',
  icon VARCHAR(100) NOT NULL DEFAULT '',
  ordering INT NOT NULL DEFAULT 0
);
CREATE TABLE projects (
  projectid INT PRIMARY KEY,
  name VARCHAR(100) NOT NULL
);
CREATE TABLE tasks (
  taskid INT PRIMARY KEY,
  projectid INT NOT NULL,
  stageid INT NOT NULL,
  title VARCHAR(200) NOT NULL,
  priority INT NOT NULL DEFAULT 1,
  startdate DATE NOT NULL,
  enddate DATE NOT NULL
);
-- Demo master table.
CREATE TABLE paymentterms (
  termid INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(100) NOT NULL,
  days INT NOT NULL DEFAULT 0
);

INSERT INTO taskstages (stageid, name, cssclass, icon, ordering) VALUES
  (1, 'To do', 'stage-todo', 'fa-inbox', 1), (2, 'Doing', 'stage-doing', 'fa-cogs', 2), (3, 'Done', 'stage-done', 'fa-check', 3),
  (4, 'Cancelled', 'stage-cancelled', 'fa-ban', 4);
INSERT INTO projects (projectid, name) VALUES (1, 'Website'), (2, 'Warehouse'), (3, 'Archive');
INSERT INTO tasks (taskid, projectid, stageid, title, priority, startdate, enddate) VALUES
  (1, 1, 1, 'Write the texts', 2, '2026-05-04', '2026-05-08'),
  (2, 1, 2, 'Draw the pages', 3, '2026-05-01', '2026-05-06'),
  (3, 1, 2, 'Buy a domain', 1, '2026-04-28', '2026-04-29'),
  (4, 1, 3, 'Choose a host', 2, '2026-04-20', '2026-04-24'),
  (5, 2, 1, 'Count the stock', 3, '2026-06-01', '2026-06-05');
INSERT INTO paymentterms (termid, name, days) VALUES (1, 'Cash', 0), (2, '30 days', 30), (3, '60 days', 60);

INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('Projects', 'projects', 'projectid', 'OBRIVIA', 1, 'Project', '', 'Projects', 'fa-folder', ''),
  ('Project', 'projects', 'projectid', 'OBRIVIA', 0, '', 'Projects', 'Project', 'fa-folder-open', ''),
  ('Tasks', 'tasks', 'taskid', 'OBRIVIA', 1, 'Task', '', 'Tasks', 'fa-tasks', ''),
  ('Task', 'tasks', 'taskid', 'OBRIVIA', 0, '', 'Tasks', 'Task', 'fa-check-square', ''),
  ('UX_SEARCH', 'ux_search', 'Guid_ID', 'OBRIVIA', 0, '', '', 'Searches of the boards', 'fa-search', ''),
  ('UX_KANBANSETTINGSORDERS', 'kanbancardorders', 'DF_ITEMID', 'OBRIVIA', 0, '', '', 'Order of the cards of a board', '', '');

-- The user profile sees projects and the tasks below priority 3, changes nothing, and has no task list in its menus.
INSERT INTO objectrights (profileid, objectname, canview, canviewcollection, caninsert, canupdate, candelete, visiblefilter) VALUES
  (2, 'Projects', 1, 1, 0, 0, 0, ''), (2, 'Project', 1, 1, 0, 0, 0, ''),
  (2, 'Tasks', 1, 0, 0, 0, 0, ''), (2, 'Task', 1, 1, 0, 0, 0, '[priority] < 3');
INSERT INTO objectrelations (objectname, relatedobject, parentfield, childfield) VALUES ('Project', 'Tasks', 'projectid', 'projectid');
INSERT INTO objectviews (objectname, viewname, description, sqlsentence) VALUES
  ('Project', 'TaskStages', 'Stages of a board', 'select [stageid], [name], [cssclass], [icon] from [taskstages] order by [ordering]'),
  ('Tasks', 'BoardCards', 'Cards of a board', 'select [taskid], [title], [stageid], [priority] from [tasks]'),
  ('Tasks', 'TimelineItems', 'Items of a plan', 'select [taskid], [title], [startdate], [enddate], [stageid] from [tasks]'),
  ('Tasks', 'TimelineStages', 'Stages of a plan', 'select s.[stageid], s.[name] from [taskstages] s where s.[stageid] in (select [stageid] from [tasks] where {ObjectWhere}) order by s.[ordering]');
INSERT INTO Sys_ObjectsPropertyConfig (Name, PropertyName, Label, ControlType, SQLSentence, SQLValueField, PositionX, PositionY) VALUES
  ('Task', 'stageid', 'Stage', '3', 'select [stageid], [name] from [taskstages] order by [ordering]', 'stageid', 0, 1);

-- A search of tasks: the open ones (its own where) by title and priority.
INSERT INTO searches (searchid, objectname, name, description, searchwhere, ordering) VALUES
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4b01', 'Task', 'Find open tasks', 'Open tasks by title and priority', '[stageid] < 3', 1);
INSERT INTO searchproperties (searchid, objectname, propertyname, filtertype, sqlwhere, ordering) VALUES
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4b01', 'Task', 'title', 'text', '', 1),
  ('5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4b01', 'Task', 'priority', 'numberinterval', '', 2);

INSERT INTO kanbansettings (KanbanSettingsName, BoardTitleTemplate, BoardDescripTemplate, BoardObjectName, ColumnViewName, ColumnDescripField, ColumnIdField,
  ColumnCssClassField, ColumnIconIdField, CardObjectName, CardViewName, CardIdField, CardColumnIdField, CardDescripField, CardContentTemplate,
  onChangeColumnProcess, onCardClick, EndBoxLastState, EndBoxProcess, EndBoxText, EndBoxIconName, EndBoxCssClass) VALUES
  ('ProjectTasks', '{name}', 'Tasks of project {projectid}', 'Project', 'TaskStages', 'name', 'stageid', 'cssclass', 'icon',
   'Task', 'BoardCards', 'taskid', 'stageid', 'title', '<b>{title}</b>', '', 'openTask', '3', '', 'Cancel', 'fa-ban', 'end-box');
INSERT INTO kanbansettingorders (KanbanSettingsName, OrderField, OrderType, `Order`) VALUES
  ('ProjectTasks', 'priority', 'DESC', 1), ('ProjectTasks', 'title', 'ASC', 2);
INSERT INTO kanbancardorders (DF_KANBANSETTINGS, DF_ITEMID, VL_CARDS) VALUES ('ProjectTasks', '1', '3,2,1,4');

INSERT INTO timelinesettings (TimelineSettingName, TimelineSettingDescrip, ObjectName, Advanced, Editable, WithGroups, PropertyDescrip,
  PropertyStartDate, PropertyEndDate, PropertyGroup, GroupViewName, GroupIdField, GroupDescripField, ItemViewName, ItemDescripField,
  ItemStartDateField, ItemEndDateField, ItemGroupField, ItemContentTemplate, CustomOptions, DefaultTime, MaxItems) VALUES
  ('TasksByStage', 'Tasks by stage', 'Task', 0, 1, 1, 'title', 'startdate', 'enddate', 'stageid', '', '', '', '', '', '', '', '', '{title}', '{"user":"{UserName}"}', 30, 100),
  ('TasksByPriority', 'Tasks by priority', 'Task', 0, 0, 1, 'title', 'startdate', 'enddate', 'priority', '', '', '', '', '', '', '', '', '{title}', '', 30, 100),
  ('ProjectPlan', 'Plan of a project', 'Task', 1, 0, 1, '', '', '', '', 'TimelineStages', 'stageid', 'name', 'TimelineItems', 'title',
   'startdate', 'enddate', 'stageid', '{title}', '', 60, 2);

INSERT INTO mastertables (tablename, title, connstringid, seid, caninsert, canupdate, candelete, orderby) VALUES
  ('paymentterms', 'Payment terms', 'OBRIVIA', 'ADMIN', 1, 1, 1, 'days');
INSERT INTO mastertablecolumns (tablename, columnname, label, iskey, isidentity, isreadonly, required, ordering) VALUES
  ('paymentterms', 'termid', 'Id', 1, 1, 1, 0, 1), ('paymentterms', 'name', 'Name', 0, 0, 0, 1, 2), ('paymentterms', 'days', 'Days', 0, 0, 0, 0, 3);

INSERT INTO notices (noticeid, userid, referenceid, caption, pagename, icon, createdon) VALUES
  (1, 1, NULL, 'Your boards are ready', 'Home', 'fa-columns', '2026-05-01 09:00:00'),
  (2, NULL, 1, 'New master table: payment terms', '', 'fa-table', '2026-05-02 09:00:00'),
  (3, NULL, NULL, 'Maintenance on Sunday', '', 'fa-wrench', '2026-05-03 09:00:00'),
  (4, 2, NULL, 'A task of yours is due', 'Home', 'fa-clock-o', '2026-05-04 09:00:00');
INSERT INTO noticereads (noticeid, userid) VALUES (3, 2);

INSERT INTO objectprocesses (objectname, processname, menutext, iconclass, targetid, defaults, seid, ordering) VALUES
  ('Project', 'CustomersByCountry', 'Customers of a country', 'fa-search', 'modal', '{"Country":"Spain"}', 'ADMIN', 1);
INSERT INTO objectreports (objectname, reportname, iconclass, paramstargetid, seid, ordering) VALUES
  ('Project', 'CustomerOrders', 'fa-print', 'modal', '', 1);

INSERT INTO moduletoolbars (toolbarid, buttonid, typeid, caption, icon, action, actionvalues, ordering) VALUES
  ('TasksBoard', 'New', 'create', 'New task', 'fa-plus', 'New', 'projectid={projectid}', 1),
  ('TasksBoard', 'Refresh', 'action', 'Refresh', 'fa-refresh', 'Refresh', '', 2);

INSERT INTO modules (modulename, typeid, objectname, objectfilter, connstringid, sqlsentence, pagesize, title, htmltext, header, footer, csstext, scripttext, jsonoptions, toolbarid) VALUES
  ('ProjectBoard', 'kanban', '@object', '@where', 'OBRIVIA', '', 0, 'Board', NULL, NULL, NULL, NULL, NULL, NULL, 'TasksBoard'),
  ('TasksTimeline', 'timeline', 'Task', '[projectid] = {projectid}', 'OBRIVIA', '', 0, 'Tasks', NULL, NULL, NULL, NULL, NULL, NULL, 'TasksBoard'),
  ('TasksPriorityTimeline', 'timeline', 'Task', '', 'OBRIVIA', '', 0, 'Tasks by priority', NULL, NULL, NULL, NULL, NULL, NULL, ''),
  ('ProjectPlanTimeline', 'timeline', 'Task', '[projectid] = {projectid}', 'OBRIVIA', '', 0, 'Plan', NULL, NULL, NULL, NULL, NULL, NULL, ''),
  ('ProjectTimelineMismatch', 'timeline', 'Project', '', 'OBRIVIA', '', 0, 'Projects', NULL, NULL, NULL, NULL, NULL, NULL, ''),
  ('ProjectSummary', 'html', 'Project', '[projectid] = {projectid}', 'OBRIVIA', '', 0, 'Summary', '<h3>{name}</h3>', '<div id="p{projectid}">', '</div>',
   '#p{projectid} h3 { color: navy; }', 'var project = {projectid};', NULL, 'TasksBoard'),
  ('WelcomeNote', 'html', '', '', 'OBRIVIA', '', 0, 'Welcome', 'Hello {UserName}', '<div>', '</div>', '', '', NULL, ''),
  ('TasksFunnel', 'funnel', 'Project', '[projectid] = {projectid}', 'OBRIVIA',
   'select s.[name] as [stage], count(*) as [tasks] from [tasks] t join [taskstages] s on s.[stageid] = t.[stageid] group by s.[stageid], s.[name], s.[ordering] order by s.[ordering]',
   0, 'Tasks by stage', NULL, NULL, NULL, NULL, NULL, '{"type":"funnel"}', ''),
  ('TaskPriorities', 'sparkline', 'Project', '[projectid] = {projectid}', 'OBRIVIA', 'select [priority] from [tasks] order by [startdate]',
   0, 'Priorities', NULL, NULL, NULL, NULL, NULL, '{"type":"bar"}', 'TasksBoard'),
  ('ProjectRelations', 'relations', '', '', 'OBRIVIA', '', 0, 'Related', '<li>@@xMenuText</li>', '<ul title="{name}">', '</ul>', 'ul { margin: 0; }',
   'var related = true;', NULL, 'TasksBoard');
INSERT INTO moduleboards (modulename, kanbansettingsname, timelinesettingname, iconclass) VALUES
  ('ProjectBoard', 'ProjectTasks', '', 'fa-columns'),
  ('TasksTimeline', '', 'TasksByStage', 'fa-clock-o'),
  ('TasksPriorityTimeline', '', 'TasksByPriority', 'fa-clock-o'),
  ('ProjectPlanTimeline', '', 'ProjectPlan', 'fa-calendar'),
  ('ProjectTimelineMismatch', '', 'TasksByStage', ''),
  ('ProjectRelations', '', '', 'fa-link');
