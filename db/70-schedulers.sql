USE obrivia;
-- Schedulers: the settings of each scheduler, the objects it shows and the markers of its year view,
-- holidays, and the demo appointments (dates across months and into the next year). Re-runnable.


DROP TABLE IF EXISTS schedulers, schedulerobjects, SYS_SCHEDULER_CAT, holidays, appointments;

-- A scheduler's settings: its views and hours, the combo that filters it (object, view, value, display and
-- filter fields, template), the clicks, the user token that filters it by default, and its holidays.
CREATE TABLE schedulers (
  SchedulerName VARCHAR(100) PRIMARY KEY,
  ActiveMode VARCHAR(50) NOT NULL DEFAULT 'month',
  MonthView VARCHAR(50) NOT NULL DEFAULT '', AgendaWeekView VARCHAR(50) NOT NULL DEFAULT '',
  AgendaDayView VARCHAR(50) NOT NULL DEFAULT '', ListWeekView VARCHAR(50) NOT NULL DEFAULT '',
  SQLValueField VARCHAR(100) NOT NULL DEFAULT '', SQLDisplayField VARCHAR(100) NOT NULL DEFAULT '',
  SQLFilterField VARCHAR(100) NOT NULL DEFAULT '', DirectTemplate VARCHAR(1000) NOT NULL DEFAULT '',
  ObjectName VARCHAR(100) NOT NULL DEFAULT '', ViewName VARCHAR(100) NOT NULL DEFAULT '',
  MinTime VARCHAR(8) NOT NULL DEFAULT '', MaxTime VARCHAR(8) NOT NULL DEFAULT '',
  OnClickEvent VARCHAR(100) NOT NULL DEFAULT '', OnClickJS VARCHAR(1000) NOT NULL DEFAULT '',
  OnClickDayJS VARCHAR(1000) NOT NULL DEFAULT '', TokenDefault VARCHAR(100) NOT NULL DEFAULT '',
  AllDaySlot VARCHAR(10) NOT NULL DEFAULT 'true', SlotDuration VARCHAR(8) NOT NULL DEFAULT '00:30:00',
  PageType VARCHAR(50) NOT NULL DEFAULT '', Target VARCHAR(50) NOT NULL DEFAULT '',
  EventLimit BOOLEAN NOT NULL DEFAULT 0, DisableResize BOOLEAN NOT NULL DEFAULT 0, DisableDrag BOOLEAN NOT NULL DEFAULT 0,
  HolidayObject VARCHAR(100) NOT NULL DEFAULT '', HolidayView VARCHAR(100) NOT NULL DEFAULT '',
  HolidayDateField VARCHAR(100) NOT NULL DEFAULT ''
);

-- The objects a scheduler shows: the view that gives their rows and the fields of each row's dates,
-- times, duration, colours, all-day flag and owner (a user id), and the template of its text.
CREATE TABLE schedulerobjects (
  SchedulerName VARCHAR(100) NOT NULL,
  ObjectName VARCHAR(100) NOT NULL,
  ObjectDescrip VARCHAR(200) NOT NULL DEFAULT '',
  ViewName VARCHAR(100) NOT NULL,
  StartDateField VARCHAR(100) NOT NULL, EndDateField VARCHAR(100) NOT NULL DEFAULT '',
  StartTimeField VARCHAR(100) NOT NULL DEFAULT '', EndTimeField VARCHAR(100) NOT NULL DEFAULT '',
  DurationField VARCHAR(100) NOT NULL DEFAULT '', ColorField VARCHAR(100) NOT NULL DEFAULT '',
  TextColorField VARCHAR(100) NOT NULL DEFAULT '', AllDayField VARCHAR(100) NOT NULL DEFAULT '',
  UserIdField VARCHAR(100) NOT NULL DEFAULT '', DescripTemplate VARCHAR(1000) NOT NULL DEFAULT '',
  PRIMARY KEY (SchedulerName, ObjectName)
);

-- The markers of a year view: each object's rows marked on the day of its date field.
CREATE TABLE SYS_SCHEDULER_CAT (
  SchedulerName VARCHAR(100) NOT NULL,
  ObjectName VARCHAR(100) NOT NULL,
  ViewName VARCHAR(100) NOT NULL,
  StartDateField VARCHAR(100) NOT NULL,
  ColorField VARCHAR(100) NOT NULL DEFAULT '',
  DescripTemplate VARCHAR(1000) NOT NULL DEFAULT '',
  UserIdField VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (SchedulerName, ObjectName)
);

CREATE TABLE holidays (
  holidayid INT PRIMARY KEY,
  holidaydate DATE NOT NULL,
  description VARCHAR(200) NOT NULL
);

CREATE TABLE appointments (
  appointmentid INT PRIMARY KEY,
  customerid INT NOT NULL,
  userid INT NOT NULL,
  subject VARCHAR(200) NOT NULL,
  startdate DATE NOT NULL, enddate DATE NULL,
  starttime TIME NULL, endtime TIME NULL, duration INT NULL,
  allday BOOLEAN NOT NULL DEFAULT 0,
  color VARCHAR(20) NOT NULL DEFAULT '#3a87ad', textcolor VARCHAR(20) NOT NULL DEFAULT '#ffffff'
);

DELETE FROM objects WHERE objectname IN ('Appointments', 'Appointment', 'Holidays', 'Holiday');
INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('Appointments', 'appointments', 'appointmentid', 'OBRIVIA', 1, 'Appointment', '', 'Appointments', 'fa-calendar', ''),
  ('Appointment', 'appointments', 'appointmentid', 'OBRIVIA', 0, '', 'Appointments', 'Appointment', 'fa-calendar-o', ''),
  ('Holidays', 'holidays', 'holidayid', 'OBRIVIA', 1, 'Holiday', '', 'Holidays', 'fa-flag', ''),
  ('Holiday', 'holidays', 'holidayid', 'OBRIVIA', 0, '', 'Holidays', 'Holiday', 'fa-flag-o', '');

-- The user profile sees the appointments, only its own, and may not change them.
DELETE FROM objectrights WHERE objectname IN ('Appointments', 'Appointment');
INSERT INTO objectrights (profileid, objectname, canview, canviewcollection, caninsert, canupdate, candelete, visiblefilter) VALUES
  (2, 'Appointment', 1, 1, 0, 0, 0, '[userid] = {UserId}'),
  (2, 'Appointments', 1, 1, 0, 0, 0, '');

DELETE FROM objectviews WHERE (objectname, viewname) IN (('Appointments', 'Schedule'), ('Appointments', 'Owners'), ('Orders', 'Schedule'), ('Holidays', 'Schedule'));
INSERT INTO objectviews (objectname, viewname, description, sqlsentence) VALUES
  ('Appointments', 'Schedule', 'Schedule', 'select a.*, c.[name] as [customer] from [appointments] a join [customers] c on c.[customerid] = a.[customerid]'),
  ('Appointments', 'Owners', 'Owners', 'select distinct a.[userid], u.[username] from [appointments] a join [users] u on u.[userid] = a.[userid]'),
  ('Orders', 'Schedule', 'Schedule', 'select o.*, c.[name] as [customer], case when o.[amount] >= 1000 then ''#d9534f'' else ''#5cb85c'' end as [color] from [orders] o join [customers] c on c.[customerid] = o.[customerid]'),
  ('Holidays', 'Schedule', 'Schedule', 'select [holidayid], [holidaydate], [description], ''#f0ad4e'' as [color] from [holidays]');

DELETE FROM modules WHERE modulename IN ('AppointmentsCalendar', 'AppointmentsYear', 'AppointmentsList');
INSERT INTO modules (modulename, typeid, objectname, objectfilter, connstringid, title, descrip, schedulername) VALUES
  ('AppointmentsCalendar', 'scheduler', 'Appointments', '', 'OBRIVIA', 'Calendar', 'Appointments and orders', 'DemoCalendar'),
  ('AppointmentsYear', 'scheduleryear', 'Appointments', '', 'OBRIVIA', 'Year', 'The year of appointments and orders', 'DemoYear'),
  ('AppointmentsList', 'collection', 'Appointments', '', 'OBRIVIA', 'Appointments', 'Appointments', '');

INSERT INTO schedulers (SchedulerName, ActiveMode, MonthView, AgendaWeekView, AgendaDayView, ListWeekView, SQLValueField, SQLDisplayField, SQLFilterField,
                        DirectTemplate, ObjectName, ViewName, MinTime, MaxTime, OnClickEvent, OnClickJS, OnClickDayJS, TokenDefault, AllDaySlot, SlotDuration,
                        PageType, Target, EventLimit, DisableResize, DisableDrag, HolidayObject, HolidayView, HolidayDateField) VALUES
  ('DemoCalendar', 'month', 'month', 'agendaWeek', 'agendaDay', 'listWeek', 'userid', 'username', 'userid', '{username}', 'Appointments', 'Owners',
   '08:00:00', '20:00:00', 'open', '', '', 'UserId', 'true', '00:30:00', 'Edit', 'modal', 1, 0, 0, 'Holiday', 'Schedule', 'holidaydate'),
  ('DemoYear', 'year', '', '', '', '', 'userid', 'username', 'userid', '{username}', 'Appointments', 'Owners',
   '', '', 'open', '', '', '', 'false', '', 'View', 'blank', 0, 1, 1, 'Holiday', 'Schedule', 'holidaydate');

INSERT INTO schedulerobjects (SchedulerName, ObjectName, ObjectDescrip, ViewName, StartDateField, EndDateField, StartTimeField, EndTimeField, DurationField,
                              ColorField, TextColorField, AllDayField, UserIdField, DescripTemplate) VALUES
  ('DemoCalendar', 'Appointment', 'Appointments', 'Schedule', 'startdate', 'enddate', 'starttime', 'endtime', 'duration', 'color', 'textcolor', 'allday', 'userid', '{subject} ({customer})'),
  ('DemoCalendar', 'Order', 'Orders', 'Schedule', 'orderdate', '', '', '', '', 'color', '', '', '', '{customer}: {amount}');

INSERT INTO SYS_SCHEDULER_CAT (SchedulerName, ObjectName, ViewName, StartDateField, ColorField, DescripTemplate, UserIdField) VALUES
  ('DemoYear', 'Appointment', 'Schedule', 'startdate', 'color', '{subject}', 'userid'),
  ('DemoYear', 'Order', 'Schedule', 'orderdate', 'color', '{customer}', '');

INSERT INTO holidays (holidayid, holidaydate, description) VALUES
  (1, '2026-01-01', 'New Year'), (2, '2026-05-01', 'Labour Day'), (3, '2026-08-15', 'Assumption'),
  (4, '2026-12-25', 'Christmas'), (5, '2027-01-01', 'New Year');

-- Appointments of both users from January 2026 into February 2027; one runs over the year's end, and
-- one has a duration instead of an end.
INSERT INTO appointments (appointmentid, customerid, userid, subject, startdate, enddate, starttime, endtime, duration, allday, color) VALUES
  (1, 1, 1, 'Kick-off', '2026-01-15', '2026-01-15', '09:00', '10:30', NULL, 0, '#3a87ad'),
  (2, 2, 2, 'Site visit', '2026-02-03', '2026-02-04', NULL, NULL, NULL, 1, '#5bc0de'),
  (3, 3, 1, 'Contract review', '2026-03-10', NULL, '14:00', NULL, 90, 0, '#3a87ad'),
  (4, 4, 2, 'Training', '2026-06-22', '2026-06-26', NULL, NULL, NULL, 1, '#5bc0de'),
  (5, 1, 1, 'Quarterly review', '2026-09-30', '2026-09-30', '16:00', '17:00', NULL, 0, '#3a87ad'),
  (6, 5, 2, 'Year-end stock count', '2026-12-30', '2027-01-02', NULL, NULL, NULL, 1, '#d9534f'),
  (7, 2, 1, 'Planning', '2027-02-14', '2027-02-14', '23:00', NULL, 120, 0, '#3a87ad');
