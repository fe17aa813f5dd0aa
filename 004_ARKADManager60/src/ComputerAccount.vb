' Maps the report tabs for computer accounts to report IDs, column lists, table names and SQL
' SELECT text, and runs data collection for one domain and host through a MelteRio.ComputerAccount
' collector. A tab name goes to a report ID through GetReportID. Fields, GetReportQuery and
' GetSortOrder then join that ID into the text that Query returns. Collect clears old report,
' status, error and ADEnum rows as needed, copies this object's connection settings onto the
' collector and reads the report status back. _DomainName and _HostName scope every query and
' delete, so set them before calling Query or Collect. During an insight report,
' InsightReportGeneratingMode and IsADEnumOpen make sure tblADEnum is cleared only once per batch.
Imports ActiveDirectory
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
<System.Runtime.InteropServices.ProgId("ComputerAccount_NET.ComputerAccount")> _
Partial Public Class ComputerAccount

#Region "CONSTANTS"

    ''' <summary>
    ''' Report IDs are the keys that every lookup in this class switches on. GetReportID turns a tab
    ''' name into one of these, and GetTableName, GetAllFields and GetReportQuery turn it into
    ''' tables and SQL.
    ''' </summary>
    Private Const CONST_GENERAL_REPORT_NAME As String = "ComputerAccountReport1"
    Private Const CONST_MEMBEROF_REPORT_NAME As String = "ComputerAccountReport2"
    Private Const CONST_OS_REPORT_NAME As String = "ComputerAccountReport3"
    Private Const CONST_LOCATION_REPORT_NAME As String = "ComputerAccountReport4"
    Private Const CONST_MANAGEDBY_REPORT_NAME As String = "ComputerAccountReport5"
    Private Const CONST_OBJECT_REPORT_NAME As String = "ComputerAccountReport6"
    Private Const CONST_SECURITY_REPORT_NAME As String = "ComputerAccountReport7"
    Private Const CONST_AUDIT_REPORT_NAME As String = "ComputerAccountReport8"
    Private Const CONST_DELETED_REPORT_NAME As String = "ComputerAccountReport9"
    Private Const CONST_ADDITIONAL_REPORT_NAME As String = "ComputerAccountReport10"
    Private Const CONST_INSIGHT_REPORT_NAME As String = "ComputerAccountInsightReport"

    ''' <summary>
    ''' This class filter is passed to the collector, is used when deleting rows from tblADEnum, and
    ''' is what GetPermissionsReportFilterClassName returns for every report.
    ''' </summary>
    Private Const CLASS_NAME As String = "Computer"
    Private Const ENUM_FILE_NAME As String = "ARKADComputer.ark"

#End Region

#Region "VARIABLE"

    ' Directory structure
    Private _AppPath As String

    ''' <summary>
    ''' The connection credentials are only stored here and handed to the collector in Collect.
    ''' </summary>
    Private _ConnectAsUser As String
    ''' <summary>
    ''' The domain and host below are placed in the WHERE clause of every report query and every row
    ''' delete, so they must be set before Query, DefaultQuery or Collect is used.
    ''' </summary>
    Private _DomainName As String
    Private _ConnectAsPassword As String
    Private _HostName As String
    Private _ErrorLogFile As String
    ''' <summary>
    ''' Collect sets this from its iReportType argument only while it still equals
    ''' ReportTypeUnknown, so the first report type seen stays for later calls.
    ''' </summary>
    Private m_ReportType As ARKADCollectionCOM.Support.Common.ReportTypeEnum
    Private m_InsightReportGeneratingMode As Boolean

    Private Const CLASS_NAME_COMPUTER As String = "ComputerAccount"
    Private m_enuADEnumOpen As Boolean
    Private m_enuADEnum_ComputerAccountTableEmptied As Boolean
    Private m_InstallFolderPath As String
    Private m_TargetHostName As String
    Private m_IsFromQuickReport As Boolean
    Private m_QuickReportID As String

    ''' <summary>
    ''' This property, TargetHostName, IsFromQuickReport and QuickReportID are only stored, then
    ''' copied onto the collector object when Collect runs.
    ''' </summary>
    Public Property AppInstallFolderPath() As String
        Get
            Return m_InstallFolderPath
        End Get
        Set(ByVal Value As String)
            m_InstallFolderPath = Value
        End Set
    End Property

    Public Property TargetHostName() As String
        Get
            Return m_TargetHostName
        End Get
        Set(ByVal value As String)
            m_TargetHostName = value
        End Set
    End Property

    Public Property IsFromQuickReport() As Boolean
        Get
            Return m_IsFromQuickReport
        End Get
        Set(ByVal value As Boolean)
            m_IsFromQuickReport = value
        End Set
    End Property

    Public Property QuickReportID() As String
        Get
            Return m_QuickReportID
        End Get
        Set(ByVal value As String)
            m_QuickReportID = value
        End Set
    End Property

    Public Property AppPath() As String
        Get
            Return _AppPath
        End Get
        Set(ByVal Value As String)
            _AppPath = Value
            ' The value is also copied into gstrAppPath, so anything reading that variable follows
            ' this setter.
            gstrAppPath = Value
        End Set
    End Property

    Public Property HostName() As String
        Get
            Return _HostName
        End Get
        Set(ByVal Value As String)
            _HostName = Value
        End Set
    End Property

    Public Property ConnectAsPassword() As String
        Get
            Return _ConnectAsPassword
        End Get
        Set(ByVal Value As String)
            _ConnectAsPassword = Value
        End Set
    End Property

    Public Property DomainName() As String
        Get
            Return _DomainName
        End Get
        Set(ByVal Value As String)
            _DomainName = Value
        End Set
    End Property

    Public Property ConnectAsUser() As String
        Get
            Return _ConnectAsUser
        End Get
        Set(ByVal Value As String)
            _ConnectAsUser = Value
        End Set
    End Property
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' This is the default property, so an instance can be indexed directly with a tab name. An
    ''' unknown name gives an empty string rather than an error.
    ''' </summary>
    Default Friend ReadOnly Property GetReportID(ByVal strTabName As String) As String
        Get
            Dim strResult As String = String.Empty
            Dim strName As String = Trim(strTabName)
            ' Text up to and including the first hyphen is dropped, so both the bare tab name and
            ' the prefixed form from GetReportNames resolve. For example, "Computer
            ' Accounts-Security" becomes "Security" and then ComputerAccountReport7.
            If InStr(strName, "-") <> 0 Then
                strName = Mid(strName, InStr(strName, "-") + 1)
            End If
            Select Case strName
                Case "General"
                    strResult = CONST_GENERAL_REPORT_NAME
                Case "Member Of"
                    strResult = CONST_MEMBEROF_REPORT_NAME
                Case "Operating System"
                    strResult = CONST_OS_REPORT_NAME
                Case "Location"
                    strResult = CONST_LOCATION_REPORT_NAME
                Case "Managed By"
                    strResult = CONST_MANAGEDBY_REPORT_NAME
                Case "Object"
                    strResult = CONST_OBJECT_REPORT_NAME
                Case "Security"
                    strResult = CONST_SECURITY_REPORT_NAME
                Case "Auditing"
                    strResult = CONST_AUDIT_REPORT_NAME
                Case "Deleted Objects"
                    strResult = CONST_DELETED_REPORT_NAME
                Case "Additional Attributes"
                    strResult = CONST_ADDITIONAL_REPORT_NAME
                Case "Insight Summary"
                    strResult = CONST_INSIGHT_REPORT_NAME
            End Select
            GetReportID = strResult
        End Get
    End Property

    ''' <summary>
    ''' Each entry is returned as "tab;reportID", for example "General;ComputerAccountReport1".
    ''' ListOption 0 gives all ten tabs. ListOption 2 gives nine, leaving out Deleted Objects. Any
    ''' other value leaves Result as Nothing. The insight tab is not listed here and is fetched
    ''' through GetInsightReportName.
    ''' </summary>
    Public ReadOnly Property GetTabNames(Optional ByVal ListOption As Short = 0) As String()
        Get
            Dim i As Short
            Dim Result() As String = Nothing
            Dim strTempResult As String

            Select Case ListOption
                Case 0
                    'View All 
                    ReDim Result(9)
                    Result(0) = "General"
                    Result(1) = "Member Of"
                    Result(2) = "Operating System"
                    Result(3) = "Location"
                    Result(4) = "Managed By"
                    Result(5) = "Object"
                    Result(6) = "Security"
                    Result(7) = "Auditing"
                    Result(8) = "Deleted Objects"
                    Result(9) = "Additional Attributes"
                Case 2
                    'View Set Tab
                    ReDim Result(8)
                    Result(0) = "General"
                    Result(1) = "Member Of"
                    Result(2) = "Operating System"
                    Result(3) = "Location"
                    Result(4) = "Managed By"
                    Result(5) = "Object"
                    Result(6) = "Security"
                    Result(7) = "Auditing"
                    Result(8) = "Additional Attributes"
            End Select
            ' The report ID is found by passing each tab name back through GetReportID, so the
            ' names here must match its Case labels exactly.
            If Result IsNot Nothing Then
                For i = 0 To UBound(Result)
                    strTempResult = GetReportID(Trim(Result(i)))
                    Result(i) = Result(i) & ";" & strTempResult
                Next
            End If
            GetTabNames = VB6.CopyArray(Result)

        End Get
    End Property

    ''' <summary>
    ''' The report ID is ignored, and the same class name is returned for every report.
    ''' </summary>
    Public ReadOnly Property GetPermissionsReportFilterClassName(ByVal strReportID As String) As String
        Get
            Dim strClassName As String

            strClassName = CLASS_NAME

            GetPermissionsReportFilterClassName = strClassName
        End Get
    End Property

    ''' <summary>
    ''' These names serve as the report's column captions and also as the bracketed column names in
    ''' the SELECT built by Fields. They must therefore match the columns of the table that
    ''' GetReportQuery picks. Security and Auditing share one layout. Deleted Objects has no FQDN
    ''' column. The insight ID and unknown IDs return Nothing.
    ''' </summary>
    Public ReadOnly Property GetAllFields(ByVal strReportID As String) As Object
        Get
            Select Case strReportID
                Case CONST_GENERAL_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                                "Fully qualified domain name of object", _
                                                "Computer name (pre-Windows 2000)", _
                                                "DNS name", _
                                                "Role", _
                                                "Description", _
                                                "Trust computer for delegation", _
                                                "Account is disabled", _
                                                "Last Logon"}
                Case CONST_MEMBEROF_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                                "Fully qualified domain name of object", _
                                                "Member of", _
                                                "Active Directory Folder", _
                                                "Primary group name"}
                Case CONST_OS_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                                "Fully qualified domain name of object", _
                                                "Operating System", _
                                                "Version", _
                                                "Service Pack"}
                Case CONST_LOCATION_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                                "Fully qualified domain name of object", _
                                                "Location"}
                Case CONST_MANAGEDBY_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                               "Fully qualified domain name of object", _
                                               "Managed By"}
                Case CONST_OBJECT_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                               "Fully qualified domain name of object", _
                                               "Object class", _
                                               "Created", _
                                               "Modified", _
                                               "Original USN", _
                                               "Current USN"}
                Case CONST_SECURITY_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                               "Fully qualified domain name of object", _
                                               "Owner", _
                                               "Name", _
                                               "Type", _
                                               "Permissions", _
                                               "Inherited", _
                                               "Apply To"}
                Case CONST_AUDIT_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                               "Fully qualified domain name of object", _
                                               "Owner", _
                                               "Name", _
                                               "Type", _
                                               "Permissions", _
                                               "Inherited", _
                                               "Apply To"}
                Case CONST_DELETED_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                               "Object GUID", _
                                               "Object SID", _
                                                "Created", _
                                               "Deleted", _
                                               "Last known parent"}
                Case CONST_ADDITIONAL_REPORT_NAME
                    GetAllFields = New Object() {"Object Name", _
                                            "Fully qualified domain name of object", _
                                            "Account is disabled", _
                                            "Last Logon"}
                Case Else
                    GetAllFields = Nothing
            End Select
        End Get

    End Property
    ''' <summary>
    ''' Builds a SELECT column list such as "[Object Name],[Fully qualified domain name of
    ''' object],[Location]" for the Location report. An ID with no fields gives an empty string,
    ''' which Query then treats as "no query".
    ''' </summary>
    Public ReadOnly Property Fields(ByVal strReportID As String, Optional ByVal strQuickReportID As String = "") As String
        Get
            Dim i As Short
            Dim ReportFields As Object
            Dim tmpString As String
            Dim FieldCount As Short
            ReportFields = Nothing
            tmpString = ""
            ReportFields = GetAllFields(strReportID)

            If Not IsNothing(ReportFields) Then

                ' FieldCount holds the upper bound, not the length. So for three fields the loop
                ' runs i = 0 to 2, and a comma is added after items 0 and 1 only.
                FieldCount = UBound(ReportFields)

                For i = 0 To FieldCount
                    tmpString = tmpString & "[" & ReportFields(i) & "]"
                    If i < UBound(ReportFields) Then
                        tmpString = tmpString & ","
                    End If
                Next

            End If
            Fields = tmpString

        End Get
    End Property

    ''' <summary>
    ''' Each result starts with a space so it can be appended straight after the column list. It is
    ''' filtered to the current domain and host through Quotes. The insight and unknown IDs get an
    ''' empty string.
    ''' </summary>
    Private ReadOnly Property GetReportQuery(ByVal strReportID As String) As String
        Get
            Select Case strReportID
                Case CONST_GENERAL_REPORT_NAME
                    GetReportQuery = " From tblComputerGeneral where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_MEMBEROF_REPORT_NAME
                    GetReportQuery = " From tblComputerMemberOf where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_OS_REPORT_NAME
                    GetReportQuery = " From tblComputerOS where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_LOCATION_REPORT_NAME
                    GetReportQuery = " From tblComputerLocation where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_MANAGEDBY_REPORT_NAME
                    GetReportQuery = " From tblComputerManagedBy where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_OBJECT_REPORT_NAME
                    GetReportQuery = " From tblComputerObject where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_SECURITY_REPORT_NAME
                    GetReportQuery = " From tblComputerSecurity where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_AUDIT_REPORT_NAME
                    GetReportQuery = " From tblComputerAuditing where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_DELETED_REPORT_NAME
                    GetReportQuery = " From [tblComputerDeletedObjects] where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case CONST_ADDITIONAL_REPORT_NAME
                    GetReportQuery = " From [tblComputerAdditionaAttributes] where [DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName)
                Case Else
                    GetReportQuery = ""
            End Select
        End Get
    End Property

    Private ReadOnly Property GetSortOrder(ByVal strReportID As String) As String
        Get
            Dim strSort As String = String.Empty
            Select Case strReportID
                ' Only the two permission reports are sorted, by object name and then by the Name
                ' column, which keeps the rows for one object together.
                Case CONST_SECURITY_REPORT_NAME, CONST_AUDIT_REPORT_NAME
                    strSort = " ORDER BY [OBJECT NAME], [NAME]"
            End Select
            GetSortOrder = strSort
        End Get
    End Property

    ''' <summary>
    ''' Returns "Select &lt;fields&gt; From &lt;table&gt; where ... [ORDER BY ...]" only when both
    ''' the column list and the FROM clause are non-empty. Otherwise it returns an empty string, so
    ''' the insight ID and unknown IDs yield no query.
    ''' </summary>
    Public ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            Dim TmpQuery As String = String.Empty
            Dim strFlds As String
            Dim strQuery As String
            Dim strSort As String

            strFlds = Fields(strReportID)
            strQuery = GetReportQuery(strReportID)
            strSort = GetSortOrder(strReportID)

            If Not ISEmpty(strFlds) And Not ISEmpty(strQuery) Then
                TmpQuery = "Select " & strFlds & strQuery & strSort
            End If
            Query = TmpQuery
        End Get
    End Property

    ''' <summary>
    ''' Unlike Query, this adds no sort clause and does not check for empty parts. The "Select "
    ''' prefix is always joined to whatever Fields and GetReportQuery return.
    ''' </summary>
    Public ReadOnly Property DefaultQuery(ByVal strReportID As String) As String
        Get
            Dim strFlds As String
            Dim strQuery As String
            Dim strSQL As String = String.Empty

            strFlds = Fields(strReportID)
            strQuery = GetReportQuery(strReportID)
            strSQL = "Select " & strFlds & strQuery

            DefaultQuery = strSQL

        End Get
    End Property

    ''' <summary>
    ''' Always returns a one-element array. Collect deletes rows from every table in it during a
    ''' refresh and passes element 0 to the collector. The insight ID maps to tblComputerInsight
    ''' here, although GetReportQuery has no case for it. An unknown ID leaves the element unset.
    ''' </summary>
    Public ReadOnly Property GetTableName(ByVal strReportID As String) As String()
        Get
            Dim strTableName(0) As String

            Select Case strReportID
                Case CONST_GENERAL_REPORT_NAME
                    strTableName(0) = "tblComputerGeneral"
                Case CONST_MEMBEROF_REPORT_NAME
                    strTableName(0) = "tblComputerMemberOf"
                Case CONST_OS_REPORT_NAME
                    strTableName(0) = "tblComputerOS"
                Case CONST_LOCATION_REPORT_NAME
                    strTableName(0) = "tblComputerLocation"
                Case CONST_MANAGEDBY_REPORT_NAME
                    strTableName(0) = "tblComputerManagedBy"
                Case CONST_OBJECT_REPORT_NAME
                    strTableName(0) = "tblComputerObject"
                Case CONST_SECURITY_REPORT_NAME
                    strTableName(0) = "tblComputerSecurity"
                Case CONST_AUDIT_REPORT_NAME
                    strTableName(0) = "tblComputerAuditing"
                Case CONST_DELETED_REPORT_NAME
                    strTableName(0) = "tblComputerDeletedObjects"
                Case CONST_ADDITIONAL_REPORT_NAME
                    strTableName(0) = "tblComputerAdditionaAttributes"
                Case CONST_INSIGHT_REPORT_NAME
                    strTableName(0) = "tblComputerInsight"
            End Select
            GetTableName = VB6.CopyArray(strTableName)

        End Get
    End Property
#End Region

#Region "PUBLIC FUNCTION"

    ''' <summary>
    ''' Collects data depending upon the data.
    ''' </summary>
    ''' <param name="strCollectionStatus">Status in which data is collected.</param>
    ''' <param name="strReportID">Specifies the report.</param>
    ''' <param name="iReportType">Specifies the type of report Standard or Permission.</param>
    ''' <param name="strDatabaseName">The database name.</param>
    ''' <param name="lngWndHandle">The process status bar handle.</param>
    ''' <param name="blnRefreshData">Refresh will be done or not.</param>
    ''' <param name="IsScheduleMode">Specifies auto-refresh is in progress or not.</param>
    ''' <param name="varInsightReportItemObjects">Array of selected insight item objects.</param>
    ''' <param name="blnIsAnyInsightItemPrimaryReportDataCollected">Is any selected insight item 's data collected.</param>
    ''' <returns>boolean value</returns>
    Public Function Collect(ByRef strCollectionStatus As String, ByRef strReportID As String, ByVal iReportType As Short, ByVal strDatabaseName As String, ByRef lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean, Optional ByRef varInsightReportItemObjects As Object = Nothing, Optional ByRef blnIsAnyInsightItemPrimaryReportDataCollected As Boolean = False) As Boolean
        ' Any runtime error jumps to ErrHandler, which logs it and makes the function return
        ' False.
        On Error GoTo ErrHandler
        Dim objAD As MelteRio.ComputerAccount
        Dim boolError As Boolean
        Dim flgRefreshStatus As Boolean
        Dim i As Short
        Dim DBStatus As Boolean
        Dim list() As String
        Dim blnTableNeedToBeZapped As Boolean
        ' InitializePaths sets _ErrorLogFile, so the paths are set up only on the first call for
        ' this instance.
        If ISEmpty(_ErrorLogFile) Then
            InitializePaths(strDatabaseName)
        End If
        If m_ReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeUnknown Then
            ReportType = CType(iReportType, ARKADCollectionCOM.Support.Common.ReportTypeEnum)
        End If
        ' If the database check fails, the function returns False before any rows are touched.
        DBStatus = CheckDB(CurrentPath(strDatabaseName))
        If DBStatus = False Then Exit Function
        flgRefreshStatus = False
        boolError = False
        Collect = False

        ' The stored status for this report, domain and host decides below whether old data is
        ' kept, asked about or replaced.
        strCollectionStatus = GetReportStatus(strReportID, CurrentPath(strDatabaseName), _DomainName, _HostName)

        ' Without an explicit refresh, a non-insight report whose last run was "Canceled" is
        ' either refreshed or skipped. When lngWndHandle is non-zero the user is asked, and
        ' answering Yes forces a refresh. When it is zero there is no prompt and nothing is
        ' collected.
        If blnRefreshData = False Then
            If strReportID <> CONST_INSIGHT_REPORT_NAME Then
                If strCollectionStatus = "Canceled" Then
                    If Not lngWndHandle = 0 Then
                        Dim Result1 As DialogResult
                        Result1 = MessageBox.Show("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", "ARKAD", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If Result1 = Windows.Forms.DialogResult.Cancel Or Result1 = Windows.Forms.DialogResult.No Then
                            Exit Function
                        Else
                            flgRefreshStatus = True
                        End If
                    Else
                        Exit Function
                    End If
                End If
            Else
                ' An insight report is always rebuilt, even when no refresh was asked for. Its
                ' status is reset to "Not collected" so the collection step further down runs.
                flgRefreshStatus = True
                strCollectionStatus = "Not collected"
            End If
        End If

        list = GetTableName(strReportID)

        ' A refresh first removes this domain and host's rows from the report tables, then removes
        ' the report's tblStatus row, so the collector starts from empty tables.
        If blnRefreshData = True Or flgRefreshStatus = True Then

            For i = 0 To UBound(list)
                DeleteTableRows(list(i), CurrentPath(strDatabaseName), "[DomainName] = " & Quotes(_DomainName) & " and [HostName] = " & Quotes(_HostName))
            Next

            DeleteTableRows("tblStatus", CurrentPath(strDatabaseName), "[DomainName]=" & Quotes(_DomainName) & " And [HostName]=" & Quotes(_HostName) & " And [ReportID]=" & Quotes(strReportID))

            ' tblADEnum in ARKADEnum.ark is left alone for the insight and Deleted Objects
            ' reports. For the other reports it is cleared of this host's computer-class rows as
            ' described in the comment below.
            If strReportID <> CONST_INSIGHT_REPORT_NAME And strReportID <> CONST_DELETED_REPORT_NAME Then

                'The ADEnum table is cleared when:
                '1. this is not part of an insight based data generation
                '2. this is the first computer account object in an insight based data generation
                If InsightReportGeneratingMode = True Then  'this is insight based data generation
                    If IsADEnumOpen = False Then   ' this is FIRST COMPUTER ACCOUNT OBJECT in the list
                        blnTableNeedToBeZapped = True
                    Else
                        blnTableNeedToBeZapped = False
                    End If
                Else ' not insight based report
                    blnTableNeedToBeZapped = True
                End If

                If blnTableNeedToBeZapped = True Then
                    DeleteTableRows("tblADEnum", CurrentPath("ARKADEnum.ark"), "[HostName] =" & Quotes(_HostName) & "and [ClassName] = " & Quotes(CLASS_NAME))
                    If InsightReportGeneratingMode = True Then
                        ' Setting IsADEnumOpen after the first clear makes later calls in the same
                        ' insight batch take the False branch above, so earlier results in
                        ' tblADEnum are not wiped.
                        IsADEnumOpen = True
                    End If
                End If
            End If

        Else
            ' With no refresh and no forced refresh, a status of "Done" or "Error" keeps the
            ' existing data, and the function returns False without collecting.
            If strCollectionStatus = "Done" Then
                Exit Function
            ElseIf strCollectionStatus = "Error" Then
                Exit Function
            End If
        End If

        ' Stale error rows for this report are removed from both databases before collecting. In
        ' ARKADEnum.ark they match the host. In the report database they match the host, the local
        ' machine name from the COMPUTERNAME environment variable, or the domain.
        If (strCollectionStatus <> "Done") Or blnRefreshData = True Then

            DeleteTableRows("tblError", CurrentPath("ARKADEnum.ark"), "[Src]=" & Quotes(_HostName) & " and [ReportName] =" & Quotes(strReportID))

            DeleteTableRows("tblError", CurrentPath(strDatabaseName), "([Src]=" & Quotes(_HostName) & " or [Src] = " & Quotes(Environ("COMPUTERNAME")) & " or [Src] = " & Quotes(_DomainName) & ") and [ReportName] =" & Quotes(strReportID))

            ' A new collector is created on every call, and every connection, path and
            ' quick-report setting held by this object is copied onto it.
            objAD = New MelteRio.ComputerAccount
            objAD.ErrorLogFile = CurrentPath("ARKADErrorLog.Log")
            objAD.HostName = _HostName
            objAD.TargetHostName = m_TargetHostName
            objAD.DomainName = _DomainName
            objAD.ConnectAsUser = _ConnectAsUser
            objAD.ConnectAsPassword = _ConnectAsPassword
            objAD.AppPath = _AppPath
            objAD.IsFromQuickReport = m_IsFromQuickReport
            objAD.QuickReportID = m_QuickReportID
            objAD.AppInstallFolderPath = m_InstallFolderPath
            If strReportID = CONST_INSIGHT_REPORT_NAME Then 'the insight report item objects have to be obtained
                Dim v_ReportType As Short
                ' Without caller-supplied item objects the standard insight type is used. With
                ' them, the user-defined type is used.
                If IsNothing(varInsightReportItemObjects) Then
                    v_ReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeInsight
                Else
                    v_ReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeUserDefined
                End If

                FillInsightReportItems(varInsightReportItemObjects, v_ReportType, _DomainName, _HostName)


                ' These two flags are what the ADEnum clearing branch above reads. They are set
                ' while the primary reports for the insight items are collected, then reset to
                ' False so later standalone calls clear tblADEnum each time.
                InsightReportGeneratingMode = True
                IsADEnumOpen = False
                blnIsAnyInsightItemPrimaryReportDataCollected = CollectPrimaryReportForInsightReportItems(varInsightReportItemObjects, _DomainName, _HostName, lngWndHandle, blnRefreshData, IsScheduleMode)
                objAD.PutInsightReportItemObjects(varInsightReportItemObjects)
                InsightReportGeneratingMode = False
                IsADEnumOpen = False
            End If

            ' Only the Member Of report gets the ARKADEnum.ark path as its last argument. Every
            ' other report passes an empty string there.
            If strReportID <> CONST_MEMBEROF_REPORT_NAME Then
                objAD.CollectData(strReportID, iReportType, CLASS_NAME, CurrentPath("ARKADEnum.ark"), CurrentPath(strDatabaseName), list(0), lngWndHandle, blnRefreshData, IsScheduleMode, "")
            Else
                ' This report has to fetch the data pertaining to ARKAD Enum
                objAD.CollectData(strReportID, iReportType, CLASS_NAME, CurrentPath("ARKADEnum.ark"), CurrentPath(strDatabaseName), list(0), lngWndHandle, blnRefreshData, IsScheduleMode, CurrentPath("ARKADEnum.ark"))
            End If
            ' The status is read again so the caller gets the state the collector left behind.
            ' boolError set to True is what makes Collect return True, meaning this collection ran
            ' without a trapped error.
            strCollectionStatus = GetReportStatus(strReportID, CurrentPath(strDatabaseName), _DomainName, _HostName)
            boolError = True
        End If
Last:
        Collect = boolError
        objAD = Nothing
        ' The local reference to the table list is cleared on both the normal and the error path,
        ' since ErrHandler resumes at Last.
        If Not IsNothing(list) Then
            list = Nothing
        End If
        Exit Function
ErrHandler:
        ' On an error, strCollectionStatus keeps whatever value it had at the failing step.
        WriteToLog(Err.Number, Err.Description, "Computer Account", "Collect")
        boolError = False
        Resume Last
    End Function

    ''' <summary>
    ''' Returns "Insight Summary;ComputerAccountInsightReport", in the same "tab;reportID" form as
    ''' GetTabNames.
    ''' </summary>
    Public ReadOnly Property GetInsightReportName() As String
        Get
            Dim strSummaryRName As String = "Insight Summary"
            Dim strTmpRName As String
            strTmpRName = GetReportID(strSummaryRName)
            strSummaryRName = strSummaryRName & ";" & strTmpRName
            GetInsightReportName = strSummaryRName
        End Get
    End Property

    ''' <summary>
    ''' Set while a batch of calls for an insight report generation is in progress.
    ''' </summary>
    Private Property InsightReportGeneratingMode() As Boolean
        Get
            InsightReportGeneratingMode = m_InsightReportGeneratingMode
        End Get

        Set(ByVal Value As Boolean)
            m_InsightReportGeneratingMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Set once the ADEnum table has been cleared for the first computer account in a batch.
    ''' </summary>
    Private Property IsADEnumOpen() As Boolean
        Get
            IsADEnumOpen = m_enuADEnumOpen
        End Get
        Set(ByVal Value As Boolean)
            m_enuADEnumOpen = Value
        End Set
    End Property


    ''' <summary>
    ''' This is written only by Collect, while the stored value is still ReportTypeUnknown.
    ''' </summary>
    Private Property ReportType() As ARKADCollectionCOM.Support.Common.ReportTypeEnum
        Get
            ReportType = m_ReportType
        End Get

        Set(ByVal Value As ARKADCollectionCOM.Support.Common.ReportTypeEnum)
            m_ReportType = Value
        End Set
    End Property

    Private Property ADEnumComputerAccountTableEmptied() As Boolean
        Get
            ADEnumComputerAccountTableEmptied = m_enuADEnum_ComputerAccountTableEmptied
        End Get

        Set(ByVal Value As Boolean)
            m_enuADEnum_ComputerAccountTableEmptied = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds "Computer Accounts-&lt;tab&gt;" display names. An unknown ID is echoed after the
    ''' prefix. GetReportID strips everything up to the hyphen, so "Computer Accounts-Member Of"
    ''' leads back to ComputerAccountReport2.
    ''' </summary>
    Private Function GetReportNames(ByRef strReportID As String) As String
        Select Case strReportID
            Case CONST_GENERAL_REPORT_NAME
                GetReportNames = "Computer Accounts-General"
            Case CONST_MEMBEROF_REPORT_NAME
                GetReportNames = "Computer Accounts-Member Of"
            Case CONST_OS_REPORT_NAME
                GetReportNames = "Computer Accounts-Operating System"
            Case CONST_LOCATION_REPORT_NAME
                GetReportNames = "Computer Accounts-Location"
            Case CONST_MANAGEDBY_REPORT_NAME
                GetReportNames = "Computer Accounts-Managed By"
            Case CONST_OBJECT_REPORT_NAME
                GetReportNames = "Computer Accounts-Object"
            Case CONST_SECURITY_REPORT_NAME
                GetReportNames = "Computer Accounts-Security"
            Case CONST_AUDIT_REPORT_NAME
                GetReportNames = "Computer Accounts-Auditing"
            Case CONST_DELETED_REPORT_NAME
                GetReportNames = "Computer Accounts-Deleted Objects"
            Case CONST_ADDITIONAL_REPORT_NAME
                GetReportNames = "Computer Accounts-Additional Attributes"
            Case CONST_INSIGHT_REPORT_NAME
                GetReportNames = "Computer Accounts-Insight"
            Case Else
                GetReportNames = "Computer Accounts-" & strReportID
        End Select
    End Function

    ''' <summary>
    ''' Keeps the folder of the report database, the folder of ARKADEnum.ark, the host and the log
    ''' file, which the insight report items use to find their databases.
    ''' </summary>
    Private Sub InitializePaths(ByVal strDatabaseName As String)
        ' The database folder is taken from the full path that CurrentPath gives for the report
        ' database.
        mstrDatabaseDirectory = IO.Path.GetDirectoryName(CurrentPath(strDatabaseName))
        mstrCommonDirectory = CurrentPath(String.Empty)
        mstrReportHostName = _HostName
        ' _ErrorLogFile is the value Collect tests before calling this routine again, so once it
        ' is set, the routine does not run again for this instance.
        _ErrorLogFile = CurrentPath("ARKADErrorLog.Log")
    End Sub
#End Region


End Class
