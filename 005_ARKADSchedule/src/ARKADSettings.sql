-- Schema of the settings database ARKADSettings.src (in place of the Access file the product
-- ships; read through the Jet stand-in, stubs/Jet). The programs open it and never create it.
-- Make it in the application folder with:  sqlite3 ARKADSettings.src < ARKADSettings.sql
-- Booleans are stored as 0/1. [Report Type], [Parameter Type] and the other INT columns are
-- compared in the programs' SQL as unquoted numbers.

-- ARKADSchedule: one row per scheduled task. [Report Type] is the kind of the task's reports, with
-- the values of 001's Common.ReportTypeEnum: 0 Active Directory objects, 3 FSMO role holders
-- (forest report), 4 AD object permissions, 5 built-in (security template) reports, 6 security
-- permissions (AD summary), 7 quick reports, 10 custom LDAP queries, 12 Terminal Services. A task
-- with no row in tblScheduledReports is an Azure task of ServerSettings.XML.
CREATE TABLE [tblScheduleMain] (
    [Task Name] TEXT,
    [Report Type] INT
);

-- ARKADSchedule: the reports of a task.
CREATE TABLE [tblScheduledReports] (
    [Task Name] TEXT,
    [Report ID] TEXT,
    [Object Name] TEXT,
    [Report Title] TEXT,
    [Report Type] INT
);

-- ARKADSchedule: the domain controller a task runs against (first row used).
CREATE TABLE [tblScheduledHosts] (
    [Task Name] TEXT,
    [Domain Name] TEXT,
    [Host Name] TEXT,
    [User Name] TEXT
);

-- ARKADSchedule: export and mail settings of a task. [Export Format] and [E-mail Format] are
-- CSV, HTML or XLSX; [Create time stamp folder] is the text Yes or No; [To Address] is split on ';'.
CREATE TABLE [tblExportSettings] (
    [Task Name] TEXT,
    [Export] BOOLEAN,
    [Export Path] TEXT,
    [Export Format] TEXT,
    [Printer] TEXT,
    [Create time stamp folder] TEXT,
    [E-mail] BOOLEAN,
    [E-mail Format] TEXT,
    [To Address] TEXT,
    [From Address] TEXT,
    [Mail Subject] TEXT,
    [Mail Body Text] TEXT,
    [SMTP Server] TEXT,
    [Is Zip Format] BOOLEAN
);

-- ARKADSchedule: built-in security reports of a task. [Object Name] and [Field Names] are
-- comma-separated lists.
CREATE TABLE [tblBrSecurityRptDetails] (
    [Task Name] TEXT,
    [Report Name] TEXT,
    [Report ID] TEXT,
    [Report Template ID] INT,
    [Object Name] TEXT,
    [Field Names] TEXT,
    [Host Name] TEXT,
    [Domain Name] TEXT,
    [Scan Option] INT
);

CREATE TABLE [tblBRSecurityRptADUserList] (
    [Task Name] TEXT,
    [Account Name] TEXT
);

CREATE TABLE [tblBRSecurityRptADContainerList] (
    [Task Name] TEXT,
    [Container DN] TEXT,
    [Container Level] INT,
    [Include SubContainers] BOOLEAN
);

-- ActiveDirectory (custom LDAP queries): [Scope] and [One level] are '|'-separated lists.
CREATE TABLE [tblCustomQueryFieldsList] (
    [Custom Query Name] TEXT,
    [LDAP Query] TEXT,
    [Scope] TEXT,
    [One level] TEXT,
    [Description] TEXT
);

-- ActiveDirectory (saved report filters): one condition per row; [Task Name] is NULL for a
-- filter not bound to a task.
CREATE TABLE [tblReportFilterCriteria] (
    [Filter Criteria Name] TEXT,
    [Report ID] TEXT,
    [Report Type] INT,
    [Task Name] TEXT,
    [Field Name] TEXT,
    [Operator] TEXT,
    [Field Value] TEXT
);

-- Built-in report parameters (ActiveDirectory, ARKADSchedule).
CREATE TABLE [tblBuiltinReportSettings] (
    [Task Name] TEXT,
    [Report ID] TEXT,
    [Report Index] TEXT,
    [Object Name] TEXT,
    [Parameter Name] TEXT,
    [Parameter Type] INT,
    [Parameter Value] TEXT
);

-- Default fields of a built-in report (ActiveDirectory).
CREATE TABLE [tblBuiltinReportFields] (
    [Report ID] TEXT,
    [Object Name] TEXT,
    [Fields Value] TEXT
);

-- Insight report parameters (ActiveDirectory, ARKADSchedule).
CREATE TABLE [tblInsightParameters] (
    [DomainName] TEXT,
    [Report ID] TEXT,
    [Parameter Name] TEXT,
    [Parameter Type] INT,
    [Parameter Value] TEXT
);
