USE obrivia;
-- Charts, easy pies, maps, org charts, feeds, unit tests and spreadsheet reports: their settings, procedures and
-- demo rows. Runs again without harm: it drops what it creates and deletes its own rows of shared tables first.

DROP TABLE IF EXISTS moduleoptions, chartsettings, citylocations, orgunits, unittests, reportsettings;
DROP PROCEDURE IF EXISTS spGetUnitTests;
DROP PROCEDURE IF EXISTS spGetReportConfig;
DELETE FROM objects WHERE objectname IN ('ChartSettings', 'ReportSettings');
DELETE FROM modules WHERE modulename IN ('OrdersChart', 'OrdersMixedChart', 'CustomerPie', 'CustomerMarkers', 'CompanyOrgChart', 'NewsFeed', 'OrdersFeed');
DELETE FROM moduletoolbars WHERE toolbarid = 'ChartsBar';
DELETE FROM objectviews WHERE objectname = 'Customers' AND viewname = 'ExcelReport';
DELETE FROM Sys_Reports WHERE ReportName = 'CustomersExcel';

-- Options of chart and feed modules beyond the modules table: the chart's settings (chartsettings), the
-- columns of its labels, series and values, its types, colours and cache; a feed's params and XSL file.
CREATE TABLE moduleoptions (
  modulename VARCHAR(100) PRIMARY KEY,
  chartsettingname VARCHAR(100) NULL,
  charttypeid VARCHAR(50) NULL,
  labels VARCHAR(100) NULL,
  series VARCHAR(100) NULL,
  chartvalues VARCHAR(100) NULL,
  chartbackground VARCHAR(400) NULL,
  chartborder VARCHAR(400) NULL,
  mixedcharttypes VARCHAR(400) NULL,
  mixedchartlabels VARCHAR(400) NULL,
  chartlineborderdash BIT NOT NULL DEFAULT 0,
  chartlinefill BIT NOT NULL DEFAULT 0,
  cache INT NOT NULL DEFAULT 0,
  params VARCHAR(1000) NULL,
  transformfilepath VARCHAR(400) NULL
);

-- How a chart is drawn (object ChartSettings): legend, stacking, aspect ratio and further options.
CREATE TABLE chartsettings (
  chartsettingname VARCHAR(100) PRIMARY KEY,
  description VARCHAR(200) NOT NULL DEFAULT '',
  showlegend BIT NOT NULL DEFAULT 1,
  legendposition VARCHAR(20) NOT NULL DEFAULT 'top',
  stacked BIT NOT NULL DEFAULT 0,
  aspectratio DECIMAL(4,2) NOT NULL DEFAULT 2,
  jsonoptions TEXT NULL
);

-- Where the demo's cities are, for the map.
CREATE TABLE citylocations (
  city VARCHAR(100) PRIMARY KEY,
  lat DECIMAL(9,6) NOT NULL,
  lng DECIMAL(9,6) NOT NULL
);

-- The demo company's units, for the org chart.
CREATE TABLE orgunits (
  unitid INT PRIMARY KEY,
  parentid INT NULL,
  name VARCHAR(100) NOT NULL,
  head VARCHAR(100) NOT NULL DEFAULT ''
);

-- Assemblies of tests that administrators run from the application: the file (under the files root) and
-- the category whose tests are left out.
CREATE TABLE unittests (
  testid VARCHAR(50) PRIMARY KEY,
  title VARCHAR(200) NOT NULL,
  path VARCHAR(400) NOT NULL,
  excludecategories VARCHAR(100) NOT NULL DEFAULT ''
);

-- The spreadsheet of a report (object ReportSettings): the view of the object it lists, the file's name,
-- and whether the records of a collection are counted.
CREATE TABLE reportsettings (
  ReportName VARCHAR(100) PRIMARY KEY,
  ObjectName VARCHAR(100) NOT NULL,
  ViewName VARCHAR(100) NOT NULL,
  FileName VARCHAR(100) NOT NULL,
  ShowCount INT NOT NULL DEFAULT 0
);

DELIMITER //

-- The configured test assemblies.
CREATE PROCEDURE spGetUnitTests()
BEGIN
  SELECT testid, title, path, excludecategories FROM unittests ORDER BY testid;
END //

-- A report with its spreadsheet settings; with an object, only when the report lists that object.
CREATE PROCEDURE spGetReportConfig(IN ReportName VARCHAR(100), IN ObjectName VARCHAR(100))
BEGIN
  SELECT r.ReportName, r.ReportDescrip, r.LoadProcessName, s.ObjectName, s.ViewName, s.FileName, s.ShowCount
  FROM Sys_Reports r JOIN reportsettings s ON s.ReportName = r.ReportName
  WHERE r.ReportName = ReportName AND (ObjectName IS NULL OR s.ObjectName = ObjectName);
END //

DELIMITER ;

INSERT INTO objects (objectname, tablename, uniqueidentifier, connstringid, iscollection, defaultchild, parentname, description, iconclass, imagepath) VALUES
  ('ChartSettings', 'chartsettings', 'chartsettingname', 'OBRIVIA', 0, '', '', 'Chart settings', 'fa-bar-chart', ''),
  ('ReportSettings', 'reportsettings', 'ReportName', 'OBRIVIA', 0, '', '', 'Report settings', 'fa-file-excel-o', '');

INSERT INTO chartsettings (chartsettingname, description, showlegend, legendposition, stacked, aspectratio, jsonoptions) VALUES
  ('MonthlyBars', 'Amount per month', 1, 'top', 0, 2.00, '{"scales":{"y":{"beginAtZero":true}}}'),
  ('MonthlyMixed', 'Amount and orders per month', 1, 'bottom', 0, 1.50, NULL);

INSERT INTO modules (modulename, typeid, objectname, objectfilter, connstringid, sqlsentence, templateid, pagesize, title, descrip, htmltext, path, searcher, toolbarid, gridbarid) VALUES
  ('OrdersChart', 'chart', '', '', 'OBRIVIA', 'select date_format([orderdate], ''%Y-%m'') as [month], sum([amount]) as [amount], ''Amount'' as [serie] from [orders] group by date_format([orderdate], ''%Y-%m'') order by 1', '', 0, 'Orders per month', '', NULL, '', 0, 'ChartsBar', ''),
  ('OrdersMixedChart', 'chart', '', '', 'OBRIVIA', 'select date_format([orderdate], ''%Y-%m'') as [month], sum([amount]) as [amount] from [orders] group by date_format([orderdate], ''%Y-%m'');select date_format([orderdate], ''%Y-%m'') as [month], count(*) as [amount] from [orders] group by date_format([orderdate], ''%Y-%m'')', '', 0, 'Amount and orders per month', '', NULL, '', 0, '', ''),
  ('CustomerPie', 'easypie', '', '', 'OBRIVIA', 'select count(*) as [orders], coalesce(sum([amount]), 0) as [amount] from [orders]', '', 0, 'Orders of the customer', '', NULL, '', 0, 'ChartsBar', ''),
  ('CustomerMarkers', 'map', '', '', 'OBRIVIA', 'select c.[name] as [title], concat(c.[city], '', '', c.[country]) as [address], l.[lat], l.[lng], c.[name] as [content] from [customers] c join [citylocations] l on l.[city] = c.[city] order by c.[customerid]', '', 0, 'Where the customers are', '', NULL, '', 0, '', ''),
  ('CompanyOrgChart', 'orgchart', '', '', 'OBRIVIA', 'select [unitid], [parentid], [name], [head] from [orgunits] order by [unitid]', '', 0, 'Organisation', '', '<div class="unit">{name}<br/>{head}</div>', '', 0, '', ''),
  ('NewsFeed', 'rss', '', '', 'OBRIVIA', '', '', 0, 'News', '', NULL, 'feeds/news.xml', 0, '', ''),
  ('OrdersFeed', 'sqlfeed', '', '', 'OBRIVIA', 'select [orderid], [orderdate], [amount] from [orders] order by [orderid]', '', 0, 'Latest orders', '', NULL, '', 0, '', '');
UPDATE modules SET jsonoptions = '{"barColor":"#3c8dbc","size":110}' WHERE modulename = 'CustomerPie';
UPDATE modules SET jsonoptions = '{"zoom":5}' WHERE modulename = 'CustomerMarkers';
UPDATE modules SET jsonoptions = '{"direction":"t2b"}', header = '<div class="orgchart">', footer = '</div>', empty = '<p>-</p>' WHERE modulename = 'CompanyOrgChart';

INSERT INTO moduleoptions (modulename, chartsettingname, charttypeid, labels, series, chartvalues, chartbackground, chartborder, mixedcharttypes, mixedchartlabels, chartlineborderdash, chartlinefill, cache, params, transformfilepath) VALUES
  ('OrdersChart', 'MonthlyBars', 'bar', 'month', 'serie', 'amount', '#3c8dbc', '#1f5f8b', NULL, NULL, 0, 0, 60, 'period=month', NULL),
  ('OrdersMixedChart', 'MonthlyMixed', 'bar', 'month', NULL, 'amount', '#3c8dbc|#f39c12', '#1f5f8b|#b36b00', 'bar|line', 'Amount|Orders', 1, 1, 0, NULL, NULL),
  ('NewsFeed', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0, 0, 'heading=News', 'feeds/feed.xsl'),
  ('OrdersFeed', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 0, 0, 'heading=Orders', 'feeds/feed.xsl');

INSERT INTO moduletoolbars (toolbarid, buttonid, typeid, caption, icon, action, actionvalues, ordering) VALUES
  ('ChartsBar', 'Edit', 'edit', 'Edit customer', 'fa-pencil', 'Edit', '{customerid}', 1),
  ('ChartsBar', 'Refresh', 'action', 'Refresh', 'fa-refresh', 'Refresh', '', 2);

INSERT INTO citylocations (city, lat, lng) VALUES
  ('Madrid', 40.416800, -3.703800), ('Lisbon', 38.722300, -9.139300), ('Paris', 48.856600, 2.352200), ('Berlin', 52.520000, 13.405000);

INSERT INTO orgunits (unitid, parentid, name, head) VALUES
  (1, NULL, 'Company', 'Ana Ruiz'), (2, 1, 'Sales', 'Luis Gil'), (3, 1, 'Support', 'Marta Sanz'), (4, 2, 'Iberia', 'Pedro Vaz');

INSERT INTO unittests (testid, title, path, excludecategories) VALUES
  ('Demo', 'Demo tests', 'tests/OBRIVIA.Tests.dll', 'Slow');

INSERT INTO objectviews (objectname, viewname, description, sqlsentence) VALUES
  ('Customers', 'ExcelReport', 'Customers for the spreadsheet', 'select [customerid], [name], [city], [country], [createdon] from [customers]');
INSERT INTO Sys_Reports (ReportName, ReportDescrip, LoadProcessName) VALUES ('CustomersExcel', 'Customers as a spreadsheet', NULL);
INSERT INTO reportsettings (ReportName, ObjectName, ViewName, FileName, ShowCount) VALUES ('CustomersExcel', 'Customers', 'ExcelReport', 'customers', 1);
