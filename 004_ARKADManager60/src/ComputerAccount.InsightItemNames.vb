' Sets up and queries the Access database behind the computer-account reports. CheckDB creates the
' .mdb and its tables when the file is missing. GetDbName joins the shared directory and file-name
' fields into a path. GetReportIDForBuiltinFilter maps a built-in filter ID to a report ID.
' GetInsightReportItemNames produces "caption;key" strings. The key part, either a plain item name
' or "Others~<operating system>", is what GetPrimaryReportDetailsForInsightReportItem and
' GetInsightReportQuery take; both cut it at the first "~" to choose a detail tab or to build a
' COUNT query.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6.Support
Imports System.IO
Imports ActiveDirectory

Partial Public Class ComputerAccount


	''' <summary>
	''' Folder half of the path that GetDbName builds; it is combined with mstrDatabaseFileName.
	''' </summary>
	Private mstrDatabaseDirectory As String
	''' <summary>
	''' Host name passed to DirectoryHelpers.GetReportDatabaseName when GetDbName resolves the file
	''' name for the first time.
	''' </summary>
	Private mstrReportHostName As String

    ''---------------------------------------------------
    ''PURPOSE: Check/create .mdb
    ''INPUT: Database name to be opened/created
    ''OUTPUT: None
    ''RETURN: True or False
    ''EFFECTS: None
    ''---------------------------------------------------
	Public Function CheckDB(ByVal strDBName As String) As Boolean

        ' Any runtime error jumps to ErrHandler, which sets False and resumes at ExitHandler, so
        ' the connection is still closed and the caller gets False instead of an exception.
        On Error GoTo ErrHandler

        Dim bReturn As Boolean
        Dim oConn As Object = Nothing

		bReturn = True

        ' The ReadOnly, Hidden and System flags let Dir also find files with those attributes. If
        ' the file already exists, nothing below runs and the result stays True; no table is
        ' created or checked.
        If Len(Trim(Dir(strDBName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System))) = 0 Then
            ' False is set before the create and open steps, so a failed OpenConnection falls
            ' through with False.
            bReturn = False

            ' Exit Function skips the assignment at ExitHandler, so the function returns its
            ' default value, False; oConn is still Nothing here, so there is nothing to close.
            If DirectoryHelpers.CreateMDB(strDBName) = False Then
                bReturn = False
                Exit Function
            End If

            If DirectoryHelpers.OpenConnection(oConn, strDBName) = True Then

                ' Tables are created one by one on the same connection. If any Execute fails, the
                ' error path returns False and keeps the tables made so far. The bracketed column
                ' names with spaces are the names the insight queries filter on, e.g. [Role],
                ' [Trust computer for delegation] and [Account is disabled].
                oConn.Execute("Create table [tblComputerGeneral] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Memo,[Distinguished Name] Memo, [Computer name (pre-Windows 2000)] Text(25), [DNS name] Text(255), [Role] Text(50), [Description] Text(255), [Trust computer for delegation] Text(3), [Account is disabled]  Text(6), [Last Logon] Date)", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerOS] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Operating System] Text(100), [Version] Text(50), [Service Pack] Text(50))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerLocation] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Location] Text(255))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerManagedBy] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Managed by] Text(255))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerObject] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Object class] Text(100), [Created] Date, [Modified] Date, [Original USN] Text(100), [Current USN] Text(100))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerSecurity] ([DomainName] Text(25), [HostName] Text(255),  [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Owner] Text(255), [Name] Text(255), [Type] Text(25), [Permissions] Text(255), [Inherited] Text(6), [Apply To] Text(50))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerAuditing] ([DomainName] Text(25), [HostName] Text(255),  [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Owner] Text(255), [Name] Text(255), [Type] Text(25), [Permissions] Text(255), [Inherited] Text(6), [Apply To] Text(50))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerMemberOf] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Member of] Text(255), [Active Directory Folder] Text(255), [Primary group name] Text(255))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerAdditionalAcctInfo] ([DomainName] Text(25), [HostName] Text(255),  [Object Name] Text(255), [Fully qualified domain name of object] Text(255), [Last Logon] Date, [Last Logoff] Date)", , AdoExecuteOptions.adExecuteNoRecords)
                ' A property value is stored in one of three typed columns (text, date, integer)
                ' next to the report ID and property name.
                oConn.Execute("Create table [tblComputerInsight] ([DomainName] Text(25), [HostName] Text(255), [Report ID] Text(55), [Report Name] Text(100), [Property Name] Text(255), [Property ValueText] Text(255), [Property ValueDate] Date, [Property ValueNumeric] Integer)", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblDCList] ([Domain Name] Text(25), [DC Name] Text(35), [DC Type] Text(5))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblInsightParameters] ([DomainName] Text(25), [Report ID] Text(55), [Parameter Name] Text(25), [Parameter Type] Integer, [Parameter Value] Text(100))", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerDeletedObjects] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Object GUID] Text(255), [Object SID] Text(255), [Created] Date, [Deleted] Date, [Last known parent] Memo)", , AdoExecuteOptions.adExecuteNoRecords)
                oConn.Execute("Create table [tblComputerAdditionaAttributes] ([DomainName] Text(25), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Memo, [Account is disabled]  Text(6), [Last Logon] Date)", , AdoExecuteOptions.adExecuteNoRecords)

                ' Runs on the same open connection before True is set, so an error inside it still
                ' makes CheckDB return False.
                DirectoryHelpers.CreateDefaultTables(oConn)
                bReturn = True
            End If
        End If

ExitHandler:
        ' Reached on both the success and the error path, so an opened connection is always closed
        ' before returning.
        If oConn IsNot Nothing Then
            Call DirectoryHelpers.CloseConnection(oConn)
        End If

        CheckDB = bReturn

        Exit Function

ErrHandler:
        bReturn = False
        Resume ExitHandler

	End Function
	
	Public Function GetDbName() As String
		
		Dim strDBName As String
		
		strDBName = ""
		' Before the first Collect (a built-in report item is made first) the folders and the host
		' are kept here, as Collect keeps them.
		If ISEmpty(_ErrorLogFile) Then InitializePaths(ActiveDirectoryConstants.DB_NAME_AD_ENUMERATION_DATABASE)

		' The name is resolved only once, while mstrDatabaseFileName is blank. Later calls reuse it
		' even if mstrReportHostName or ReportType change. For example, mstrDatabaseDirectory
		' "C:\Reports" and mstrDatabaseFileName "a.mdb" give "C:\Reports\a.mdb".
		If (DirectoryHelpers.ISEmpty(Trim(mstrDatabaseFileName))) Then
            ' The resolved name comes back through strDBName. If the helper leaves it blank,
            ' mstrDatabaseFileName stays blank and the lookup runs again on the next call.
            Call DirectoryHelpers.GetReportDatabaseName(mstrReportHostName, ReportType, "ComputerAccount", String.Empty, strDBName)

			mstrDatabaseFileName = strDBName
		End If

        ' Path.Combine adds a separator only when one is needed. An empty directory gives the bare
        ' file name, e.g. "" and "a.mdb" give "a.mdb".
        GetDbName = System.IO.Path.Combine(mstrDatabaseDirectory, mstrDatabaseFileName)
						
	End Function
	
	''' <summary>
	''' Maps a built-in filter ID to the report whose data it filters. An unknown ID returns False
	''' with an empty report ID.
	''' </summary>
	Public Function GetReportIDForBuiltinFilter(ByVal strFilterID As String, ByRef strReportIDForFilter As String) As Boolean
		
		' Cleared first so that a False result always comes with an empty ID.
		strReportIDForFilter = String.Empty
		
		GetReportIDForBuiltinFilter = True
        
		Select Case strFilterID
			Case "SecurityFullControl"
				strReportIDForFilter = "ComputerAccountReport7"
			Case "AuditSuccess", "AuditFailure"
				strReportIDForFilter = "ComputerAccountReport8"
			Case "CompTrustedForDelegation", "DisabledComputers", "DCComputers", "MemberComputers"
				' The delegation, disabled and role filters all map to the general report name
				' constant.
				strReportIDForFilter = CONST_GENERAL_REPORT_NAME
			Case "NTComputers", "2000ServerComputers", "2003ServerComputers", "2000ProfComputers", "XPComputers"
				' All operating-system filters share report 3.
				strReportIDForFilter = "ComputerAccountReport3"
			Case Else
				GetReportIDForBuiltinFilter = False
        End Select
	End Function
	
	Private Function GetPrimaryReportDetailsForInsightReportItem(ByVal strChildName As String, ByRef colDetailFields As Object) As Boolean
		
		'------------------------------------------------------------------------------
		'   Name            : GetPrimaryReportDetailsForInsightReportItem
		'   Parameter       : Insight report item for which detail fields need to be filled
		'                   : Object - out param - Collection containing detail filed values
		'   Description     : This function fills the detail tab option for the passed
		'                   : insight report item
		'   Return          : Success or Failure
		'------------------------------------------------------------------------------
		
		Dim bReturn As Boolean
		Dim intPosition As Integer
		Dim strProcessing As String = Nothing

		intPosition = 0

		' Any incoming value is dropped, so on False the caller gets Nothing rather than a stale
		' array.
		If IsNothing(colDetailFields) = False Then colDetailFields = Nothing

		bReturn = True

        ' Only the text before the first "~" picks the case. A key without "~" is used whole. A
        ' null or empty key leaves strProcessing Nothing, which matches no literal and returns
        ' False.
        If strChildName IsNot Nothing AndAlso Not String.IsNullOrEmpty(strChildName) Then
            intPosition = InStr(strChildName, "~", CompareMethod.Binary)
            If intPosition = 0 Then
                strProcessing = strChildName
            Else
                ' Example: "Others~Windows XP" has "~" at position 7, so Mid(…, 1, 6) gives
                ' "Others".
                strProcessing = Mid(strChildName, 1, intPosition - 1)
            End If
        End If
		
		Select Case strProcessing
			Case "ComputerAccountInsightReportItem2", "ComputerAccountInsightReportItem3"
                ' Each matching case returns a one-element array naming a detail tab. Items 2 and
                ' 3 map to "Object", whose table holds [Created] and [Modified]. Item 1 has no
                ' case and returns False.
                colDetailFields = New Object(0) {}
                colDetailFields(0) = "Object"

			Case "ComputerAccountInsightReportItem8", "ComputerAccountInsightReportItem9", "ComputerAccountInsightReportItem10", "ComputerAccountInsightReportItem11", "ComputerAccountInsightReportItem12", "ComputerAccountInsightReportItem14", "ComputerAccountInsightReportItem15", "ComputerAccountInsightReportItem16"
                colDetailFields = New Object(0) {}
                colDetailFields(0) = "Operating System"

			Case "ComputerAccountInsightReportItem13"
                colDetailFields = New Object(0) {}
                colDetailFields(0) = "Deleted Objects"

			Case "ComputerAccountInsightReportItem4", "ComputerAccountInsightReportItem5", "ComputerAccountInsightReportItem6", "ComputerAccountInsightReportItem7"
                colDetailFields = New Object(0) {}
                colDetailFields(0) = "General"

			' The per-OS "Others~…" items use the same "Operating System" tab as the fixed OS
			' items 8–12 and 14–16.
			Case "Others"
                colDetailFields = New Object(0) {}
                colDetailFields(0) = "Operating System"

			Case Else
				bReturn = False
        End Select

		GetPrimaryReportDetailsForInsightReportItem = bReturn
	End Function
	
	
	''' <summary>
	''' Returns "caption;key" strings: eight fixed items, followed by one entry per operating system
	''' found in the directory. The credentials are used only for the naming-context and OS-name
	''' lookups.
	''' </summary>
	Public Function GetInsightReportItemNames(ByVal HostValue As String, ByVal DomainValue As String, ByVal UsernameVal As String, ByVal PasswordValues As String) As String()
		
		Dim lstGroups, lstOperatingSys As New List(Of String)
        Dim strItemNames() As String
        Dim strNamingContext As String = Nothing

        ' If the naming context cannot be read, lstOperatingSys stays the empty list created
        ' above, and only the fixed items are returned.
        If GetDefaultNamingContext(HostValue, UsernameVal, PasswordValues, strNamingContext, Nothing) Then

            ' Replaces the list created in the Dim with the helper's result.
            lstOperatingSys = GetAllOperatingSystemName(strNamingContext, UsernameVal, PasswordValues)
        End If

        ' Both branches emit the same keys in the same order; only the captions differ.
        ' Object-based built-in reports get plain names such as "Disabled Computer Accounts", and
        ' other report types get "Number of …" counts. Keys 8–12 and 14–16 are not listed here, so
        ' operating systems are offered only through "Others~" keys.
        If ReportType <> ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectBasedBuiltinReport Then
            lstGroups.Add("Total number of Computer Accounts;ComputerAccountInsightReportItem1")
            lstGroups.Add("Number of recently created Computer Accounts;ComputerAccountInsightReportItem2")
            lstGroups.Add("Number of recently modified Computer Accounts;ComputerAccountInsightReportItem3")
            lstGroups.Add("Number of recently deleted Computer Accounts;ComputerAccountInsightReportItem13")
            lstGroups.Add("Number of disabled Computer Accounts;ComputerAccountInsightReportItem4")
            lstGroups.Add("Number of Domain Controllers;ComputerAccountInsightReportItem5")
            lstGroups.Add("Number of workstations and servers;ComputerAccountInsightReportItem6")
            lstGroups.Add("Number of computers trusted for delegation;ComputerAccountInsightReportItem7")

            ' The GoTo only skips an empty loop; the result is the same as running it.
            If lstOperatingSys.Count = 0 Then GoTo LastPart
            For Each OneOperatingSystemName As String In lstOperatingSys
                ' The OS name goes into both the caption and the key. Because the key is split at
                ' the first "~", a name that itself contains "~" is still recovered whole by
                ' GetInsightReportQuery.
                lstGroups.Add("Computers running " & OneOperatingSystemName & ";Others~" & OneOperatingSystemName)
            Next

        Else
            lstGroups.Add("Total number of Computer Accounts;ComputerAccountInsightReportItem1")
            lstGroups.Add("Recently created Computer Accounts;ComputerAccountInsightReportItem2")
            lstGroups.Add("Recently modified Computer Accounts;ComputerAccountInsightReportItem3")
            lstGroups.Add("Recently deleted Computer Accounts;ComputerAccountInsightReportItem13")
            lstGroups.Add("Disabled Computer Accounts;ComputerAccountInsightReportItem4")
            lstGroups.Add("Domain Controllers;ComputerAccountInsightReportItem5")
            lstGroups.Add("Workstations and servers;ComputerAccountInsightReportItem6")
            lstGroups.Add("Computers trusted for delegation;ComputerAccountInsightReportItem7")

            If lstOperatingSys.Count = 0 Then GoTo LastPart
            For Each OneOperatingSystemName As String In lstOperatingSys
                lstGroups.Add("Computers running " & OneOperatingSystemName & ";Others~" & OneOperatingSystemName)
            Next

        End If

LastPart:
        Dim intLoopCount As Integer

        ' At least eight items are always added, so the upper bound is never -1.
        ReDim strItemNames(lstGroups.Count - 1)
        For intLoopCount = 0 To lstGroups.Count - 1
            strItemNames(intLoopCount) = lstGroups.Item(intLoopCount)
        Next
        lstGroups.Clear()

        lstOperatingSys.Clear()

        ' The array is returned through VB6.CopyArray and cast back to String().
        GetInsightReportItemNames = CType(VB6.CopyArray(strItemNames), String())
        Exit Function

	End Function
	
	''' <summary>
	''' Builds SQL that counts rows for one insight item key. strTagName holds property values; the
	''' first value is used either as the table name or as the date-range argument. An unrecognised
	''' key returns an empty string.
	''' </summary>
	Private Function GetInsightReportQuery(ByVal strChildName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal strObjectClass As String, ByRef strTagName As Object) As String
		Dim strProcessing As String = Nothing
		Dim strQuery As String = ""
		Dim strWhere As String = ""
		Dim strOrderBy As String = ""
		Dim strFilterQuery As String = ""
		
		Dim strPropertyTag As String = ""
		Dim strPropertyName() As String = Nothing
		Dim intPosition As Integer = 0
		
		' strPropertyName is filled only when a tag is passed. Every case except item 1 reads
		' strPropertyName(0), so those items need a tag.
		If IsNothing(strTagName) = False Then
            Call GetPropertyValuesFromStringArray(strTagName, strPropertyName)
		End If
        ' Same first-"~" split as in GetPrimaryReportDetailsForInsightReportItem; intPosition is
        ' kept for the "Others" case below.
        If strChildName IsNot Nothing AndAlso Not String.IsNullOrEmpty(strChildName) Then
            intPosition = InStr(strChildName, "~", CompareMethod.Binary)
            If intPosition = 0 Then
                strProcessing = strChildName
            Else
                strProcessing = Mid(strChildName, 1, intPosition - 1)
            End If
        End If
		
        Select Case strProcessing

            Case "ComputerAccountInsightReportItem1"

                ' Item 1 counts rows in tblADEnum by class and host only, with no domain filter.
                ' It uses strObjectClass and does not need a tag.
                strQuery = "SELECT COUNT(*) AS CountofItems " & "FROM [tblADEnum]"

                strWhere = " WHERE " & _
                "[ClassName] = " & DirectoryHelpers.Quotes(strObjectClass) & _
                " AND " & _
                "[HostName] = " & DirectoryHelpers.Quotes(strHostName)

            Case "ComputerAccountInsightReportItem2"
                ' The date-range items take the whole query from the helper, passing the database
                ' path, the date column to test and the column that identifies an object. strQuery
                ' stays empty, so the assembly step below leaves this result unchanged.
                strFilterQuery = DirectoryHelpers.GetSQLObjectCountQueryForDateRangeInsightReport(GetDbName(), strPropertyName(0), strChildName, strDomainName, strHostName, "[Created]", "[Fully qualified domain name of object]")

            Case "ComputerAccountInsightReportItem3"
                strFilterQuery = DirectoryHelpers.GetSQLObjectCountQueryForDateRangeInsightReport(GetDbName(), strPropertyName(0), strChildName, strDomainName, strHostName, "[Modified]", "[Fully qualified domain name of object]")

            Case "ComputerAccountInsightReportItem4"
                ' The table name is inserted as given by the tag, without brackets or quoting.
                ' Items 4–7 need a table with [Role], [Account is disabled] and [Trust computer
                ' for delegation], as in tblComputerGeneral.
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                ' "WHERE" has no leading space because the assembly step adds one between the
                ' parts.
                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Account is disabled] = 'True'"

            Case "ComputerAccountInsightReportItem5"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Role] = 'Domain Controller'"

            Case "ComputerAccountInsightReportItem6"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Role] = 'Workstation or Server'"

            Case "ComputerAccountInsightReportItem7"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Trust computer for delegation] = 'Yes'"

            Case "ComputerAccountInsightReportItem8"
                ' Items 8–12 match the OS name exactly. Items 14–16 use LIKE with %, so any text
                ' after the given prefix also matches.
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] = 'Windows Server 2003'"

            Case "ComputerAccountInsightReportItem9"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] = 'Windows XP Professional'"

            Case "ComputerAccountInsightReportItem10"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] = 'Windows 2000 Server'"

            Case "ComputerAccountInsightReportItem11"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] = 'Windows 2000 Professional'"

            Case "ComputerAccountInsightReportItem12"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] = 'Windows NT'"

            Case "ComputerAccountInsightReportItem14"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] LIKE 'Windows Vista%'"

            Case "ComputerAccountInsightReportItem15"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] LIKE 'Windows Server% 2008%'"

            ' The pattern 'Windows Server% 2008%' allows any characters between "Server" and "
            ' 2008" and after "2008".
            Case "ComputerAccountInsightReportItem16"
                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] LIKE 'Windows 7%'"

            Case "ComputerAccountInsightReportItem13"
                ' Deleted objects are tested on [Deleted] and identified by [Object GUID], since
                ' tblComputerDeletedObjects has no fully-qualified-name column.
                strFilterQuery = DirectoryHelpers.GetSQLObjectCountQueryForDateRangeInsightReport(GetDbName(), strPropertyName(0), strChildName, strDomainName, strHostName, "[Deleted]", "[Object GUID]")

            Case "Others"
                Dim strOperatingSystemName As String

                strOperatingSystemName = Nothing
                ' Example: for "Others~Windows XP", intPosition is 7, so Mid from 8 gives "Windows
                ' XP".
                strOperatingSystemName = Mid(strChildName, intPosition + 1)

                strQuery = "SELECT COUNT(*) AS CountOfItems" & _
                " FROM " & strPropertyName(0)

                strWhere = "WHERE" & _
                " [DomainName] = " & DirectoryHelpers.Quotes(strDomainName) & _
                " AND [HostName] = " & DirectoryHelpers.Quotes(strHostName) & _
                " AND [Operating System] = '" & Replace(strOperatingSystemName, "'", "''") & "'"
        End Select

        ' Assembly happens only for the cases that set strQuery. The parts are joined with single
        ' spaces, so the empty ORDER BY and tag parts only add trailing spaces.
        If DirectoryHelpers.ISEmpty(strQuery) = False Then
            strFilterQuery = strQuery & Space(1) & strWhere & Space(1) & strOrderBy & Space(1) & strPropertyTag
        End If


        If IsNothing(strPropertyName) = False Then
            strPropertyName = Nothing
        End If

        ' Holds the assembled query, the helper's date-range query, or "" when no case matched.
        GetInsightReportQuery = strFilterQuery
	End Function
End Class
