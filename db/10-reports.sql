-- Report definitions (aoReport, aoReportFields): fields by source, saved filters and sorts by report,
-- the value lists of filter fields, the words for amounts, and two reports over the sales orders.
-- :reports is the folder of the layout files, set by load.sh.
CREATE TABLE ListFilter (ListFilterID integer PRIMARY KEY, ValuesSQL citext);
CREATE TABLE refReports_Data (
  ReportSource citext NOT NULL, RptDataFieldName citext NOT NULL, RptDataDataType citext, RptDataDisplayOrder integer,
  RptDataFieldFormat citext, RptDataDisplayNull boolean NOT NULL DEFAULT false, RptDataDisplayShowEdit boolean NOT NULL DEFAULT true,
  RptDataDisplayFilter boolean NOT NULL DEFAULT true, RptDataDisplaySort boolean NOT NULL DEFAULT true,
  RptDataIsDataField integer NOT NULL DEFAULT 0, RptDataFormula citext,
  PRIMARY KEY (ReportSource, RptDataFieldName));
CREATE TABLE refReports_Filters (
  RptDataReportName citext NOT NULL, RptDataFieldName citext NOT NULL, RptDataFilterFrom citext, RptDataFilterTo citext,
  RptDataFilterOperator citext, RptDataFilterOpNull boolean NOT NULL DEFAULT false, RptDataFilterMandatory boolean NOT NULL DEFAULT false,
  PRIMARY KEY (RptDataReportName, RptDataFieldName));
CREATE TABLE refReports_Sorts (
  RptDataReportName citext NOT NULL, RptDataFieldName citext NOT NULL, RptDataSortOrder integer NOT NULL,
  RptDataSortMandatory boolean NOT NULL DEFAULT false, RptDataSortDefault boolean NOT NULL DEFAULT false,
  PRIMARY KEY (RptDataReportName, RptDataFieldName));
-- NSVerbID 1 names a single number (1 to 19), 2 a multiple (tens, hundred, thousand, million).
CREATE TABLE refNumberStrings (NSNumber integer NOT NULL, NSVerbID integer NOT NULL, NSLangID citext NOT NULL, NSString citext NOT NULL,
  PRIMARY KEY (NSNumber, NSVerbID, NSLangID));
INSERT INTO refNumberStrings (NSNumber, NSVerbID, NSLangID, NSString)
SELECT n, 1, 'EN', w FROM unnest(ARRAY['One','Two','Three','Four','Five','Six','Seven','Eight','Nine','Ten','Eleven','Twelve',
  'Thirteen','Fourteen','Fifteen','Sixteen','Seventeen','Eighteen','Nineteen']) WITH ORDINALITY AS t(w, n);
INSERT INTO refNumberStrings (NSNumber, NSVerbID, NSLangID, NSString) VALUES
  (20, 2, 'EN', 'Twenty'), (30, 2, 'EN', 'Thirty'), (40, 2, 'EN', 'Forty'), (50, 2, 'EN', 'Fifty'), (60, 2, 'EN', 'Sixty'),
  (70, 2, 'EN', 'Seventy'), (80, 2, 'EN', 'Eighty'), (90, 2, 'EN', 'Ninety'), (100, 2, 'EN', 'Hundred'), (1000, 2, 'EN', 'Thousand'),
  (1000000, 2, 'EN', 'Million');

INSERT INTO ListFilter (ListFilterID, ValuesSQL) VALUES (265, 'SELECT LocLocation FROM tblLocations ORDER BY LocLocation');

CREATE VIEW qryRptSalesOrders AS
  SELECT so.SOID, so.SOOrderDate AS OrderDate, c.Name AS Customer, so.SOSalesRepID AS SalesRepID, l.LocLocation AS Location,
         so.SOAmount AS Amount
  FROM tblSalesOrder so LEFT JOIN Customer c ON c.NCCustomerID = so.SOCustomerID LEFT JOIN tblLocations l ON l.LocID = so.SOShipFromID;
INSERT INTO refReports_Data (ReportSource, RptDataFieldName, RptDataDataType, RptDataDisplayOrder, RptDataFieldFormat, RptDataIsDataField) VALUES
  ('qryRptSalesOrders', 'SOID', 'Number', 1, NULL, 0), ('qryRptSalesOrders', 'OrderDate', 'Date', 2, NULL, 0),
  ('qryRptSalesOrders', 'Customer', 'String', 3, NULL, 0), ('qryRptSalesOrders', 'SalesRepID', 'Number', 4, NULL, 0),
  ('qryRptSalesOrders', 'Location', 'String', 5, NULL, 265), ('qryRptSalesOrders', 'Amount', 'Number', 6, 'Total', 0);

-- 'Sales Orders To Date' reads the orders up to the end of its OrderDate filter day (ReportSPFieldOP 17, today)
-- through sp_rptSalesOrdersToDate, which fills a table for the user.
INSERT INTO refReports (ReportText, ReportSource, ReportDisplayOrder, ReportType, ReportGroupName, ReportTextReportRPX, ReportGroup,
  ReportIsDefault, ReportOriginal, ReportXML, DateFilterField, ReportLblRepeat, ReportTranType, ReportSP, ReportSPFilterField, ReportSPFieldOP) VALUES
  ('Sales Orders', 'qryRptSalesOrders', 1, 'Report', 'GroupHeader|CustomerHeader', :'reports' || '/SalesOrders.rpx', 1,
   true, 'Sales Orders', '<ActiveReportsLayout/>', 'OrderDate', 0, 1, NULL, NULL, NULL),
  ('Sales Orders To Date', 'qryRptSalesOrders', 2, 'Report', '', :'reports' || '/SalesOrders.rpx', 1,
   false, 'Sales Orders', '<ActiveReportsLayout/>', NULL, 0, 1, 'sp_rptSalesOrdersToDate', 'OrderDate', 17);
INSERT INTO refReports_Filters (RptDataReportName, RptDataFieldName, RptDataFilterFrom, RptDataFilterOperator) VALUES
  ('Sales Orders', 'Amount', '1', '>=');
INSERT INTO refReports_Sorts (RptDataReportName, RptDataFieldName, RptDataSortOrder, RptDataSortDefault) VALUES
  ('Sales Orders', 'OrderDate', 1, true);

CREATE FUNCTION sp_rptSalesOrdersToDate(p_Filter citext, p_Table citext, p_AsOf timestamp) RETURNS void
LANGUAGE plpgsql AS $$
BEGIN
  EXECUTE format('DROP TABLE IF EXISTS %I', lower(p_Table));
  EXECUTE format('CREATE TABLE %I AS SELECT * FROM qryRptSalesOrders WHERE OrderDate <= %L', lower(p_Table), p_AsOf);
END $$;
