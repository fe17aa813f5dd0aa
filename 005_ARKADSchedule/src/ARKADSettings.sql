-- Schema of the settings database ARKADSettings.src (in place of the Access file the product
-- ships; read through the Jet stand-in, stubs/Jet). The programs open it and never create it.
-- Make it in the application folder with:  sqlite3 ARKADSettings.src < ARKADSettings.sql
-- Booleans are stored as 0/1. [Report Type], [Parameter Type] and the other INT columns are
-- compared in the programs' SQL as unquoted numbers. Text compares without regard to case, as
-- in Jet (COLLATE NOCASE).

-- ARKADSchedule: one row per scheduled task. [Report Type] is the kind of the task's reports, with
-- the values of 001's Common.ReportTypeEnum: 0 Active Directory objects, 3 FSMO role holders
-- (forest report), 4 AD object permissions, 5 built-in (security template) reports, 6 security
-- permissions (AD summary), 7 quick reports, 10 custom LDAP queries, 12 Terminal Services. A task
-- with no row in tblScheduledReports is an Azure task of ServerSettings.XML.
CREATE TABLE [tblScheduleMain] (
    [Task Name] TEXT COLLATE NOCASE,
    [Report Type] INT
);

-- ARKADSchedule: the reports of a task.
CREATE TABLE [tblScheduledReports] (
    [Task Name] TEXT COLLATE NOCASE,
    [Report ID] TEXT COLLATE NOCASE,
    [Object Name] TEXT COLLATE NOCASE,
    [Report Title] TEXT COLLATE NOCASE,
    [Report Type] INT
);

-- ARKADSchedule: the domain controller a task runs against (first row used).
CREATE TABLE [tblScheduledHosts] (
    [Task Name] TEXT COLLATE NOCASE,
    [Domain Name] TEXT COLLATE NOCASE,
    [Host Name] TEXT COLLATE NOCASE,
    [User Name] TEXT COLLATE NOCASE
);

-- ARKADSchedule: export and mail settings of a task. [Export Format] and [E-mail Format] are
-- CSV, HTML or XLSX; [Create time stamp folder] is the text Yes or No; [To Address] is split on ';'.
CREATE TABLE [tblExportSettings] (
    [Task Name] TEXT COLLATE NOCASE,
    [Export] BOOLEAN,
    [Export Path] TEXT COLLATE NOCASE,
    [Export Format] TEXT COLLATE NOCASE,
    [Printer] TEXT COLLATE NOCASE,
    [Create time stamp folder] TEXT COLLATE NOCASE,
    [E-mail] BOOLEAN,
    [E-mail Format] TEXT COLLATE NOCASE,
    [To Address] TEXT COLLATE NOCASE,
    [From Address] TEXT COLLATE NOCASE,
    [Mail Subject] TEXT COLLATE NOCASE,
    [Mail Body Text] TEXT COLLATE NOCASE,
    [SMTP Server] TEXT COLLATE NOCASE,
    [Is Zip Format] BOOLEAN
);

-- ARKADSchedule: built-in security reports of a task. [Object Name] and [Field Names] are
-- comma-separated lists.
CREATE TABLE [tblBrSecurityRptDetails] (
    [Task Name] TEXT COLLATE NOCASE,
    [Report Name] TEXT COLLATE NOCASE,
    [Report ID] TEXT COLLATE NOCASE,
    [Report Template ID] INT,
    [Object Name] TEXT COLLATE NOCASE,
    [Field Names] TEXT COLLATE NOCASE,
    [Host Name] TEXT COLLATE NOCASE,
    [Domain Name] TEXT COLLATE NOCASE,
    [Scan Option] INT
);

CREATE TABLE [tblBRSecurityRptADUserList] (
    [Task Name] TEXT COLLATE NOCASE,
    [Account Name] TEXT COLLATE NOCASE
);

CREATE TABLE [tblBRSecurityRptADContainerList] (
    [Task Name] TEXT COLLATE NOCASE,
    [Container DN] TEXT COLLATE NOCASE,
    [Container Level] INT,
    [Include SubContainers] BOOLEAN
);

-- ActiveDirectory (custom LDAP queries): [Scope] and [One level] are '|'-separated lists.
CREATE TABLE [tblCustomQueryFieldsList] (
    [Custom Query Name] TEXT COLLATE NOCASE,
    [LDAP Query] TEXT COLLATE NOCASE,
    [Scope] TEXT COLLATE NOCASE,
    [One level] TEXT COLLATE NOCASE,
    [Description] TEXT COLLATE NOCASE
);

-- ActiveDirectory (saved report filters): one condition per row; [Task Name] is NULL for a
-- filter not bound to a task.
CREATE TABLE [tblReportFilterCriteria] (
    [Filter Criteria Name] TEXT COLLATE NOCASE,
    [Report ID] TEXT COLLATE NOCASE,
    [Report Type] INT,
    [Task Name] TEXT COLLATE NOCASE,
    [Field Name] TEXT COLLATE NOCASE,
    [Operator] TEXT COLLATE NOCASE,
    [Field Value] TEXT COLLATE NOCASE
);

-- Built-in report parameters (ActiveDirectory, ARKADSchedule).
CREATE TABLE [tblBuiltinReportSettings] (
    [Task Name] TEXT COLLATE NOCASE,
    [Report ID] TEXT COLLATE NOCASE,
    [Report Index] TEXT COLLATE NOCASE,
    [Object Name] TEXT COLLATE NOCASE,
    [Parameter Name] TEXT COLLATE NOCASE,
    [Parameter Type] INT,
    [Parameter Value] TEXT COLLATE NOCASE
);

-- Default fields of a built-in report (ActiveDirectory).
CREATE TABLE [tblBuiltinReportFields] (
    [Report ID] TEXT COLLATE NOCASE,
    [Object Name] TEXT COLLATE NOCASE,
    [Fields Value] TEXT COLLATE NOCASE
);

-- Insight report parameters (ActiveDirectory, ARKADSchedule).
CREATE TABLE [tblInsightParameters] (
    [DomainName] TEXT COLLATE NOCASE,
    [Report ID] TEXT COLLATE NOCASE,
    [Parameter Name] TEXT COLLATE NOCASE,
    [Parameter Type] INT,
    [Parameter Value] TEXT COLLATE NOCASE
);
