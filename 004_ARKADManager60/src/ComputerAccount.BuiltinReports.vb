Option Strict Off
Option Explicit On

Imports ARKADCollectionCOM.Support.Common
Imports ActiveDirectory
Imports ARKADManager60.Support.Common.DomainType
Imports ParameterTypes = ActiveDirectory.ActiveDirectoryConstants.ParameterType


Partial Public Class ComputerAccount

#Region " Class Declarations "
    Private mstrDatabaseFileName As String = String.Empty
    Private gl As ReportTypeEnum = ReportTypeEnum.ReportTypeUnknown
#End Region 'Class Declarations


#Region " Private Functions "

    Private Sub FormatBRItemParameterList(ByRef BRItemObjectArray As Object, ByVal strReportID As String, ByVal strParameterName As String)

        Dim i As Short
        Dim strRow1ReportID As String
        Dim strRow1ParameterName As String

        If IsNothing(BRItemObjectArray) = False Then
            ' With a Short counter the loop can cover at most 32,768 elements, indexes 0 to 32767.
            ' The same limit applies to the loops below.
            For i = 0 To UBound(BRItemObjectArray)
                strRow1ReportID = CStr(BRItemObjectArray(i).ReportID)
                strRow1ParameterName = CStr(BRItemObjectArray(i).SourceDBName)
                ' The element's SourceDBName is passed in the row parameter name position,
                ' together with the element itself, to the five-argument overload.
                FormatBRItemParameterList(strRow1ReportID, strReportID, strParameterName, strRow1ParameterName, BRItemObjectArray(i))
            Next i

        End If

    End Sub

    Private Sub EncloseWrappedCharacters(ByRef BRItemObjectArray As Object, ByVal strReportID As String, ByVal strPrimaryReportID As Object, ByVal strWrapChar As String)

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'This function ensures that if the value of any of the report item
        'listed below contains any of the wrapper characters for MS SQL Server,
        'they are properly escaped by inserting them twice. This makes them
        'eligible to be used literally in the SQL query
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        Dim i As Short
        Dim strLocalReportID As String
        ' This is kept as Object and passed on unconverted, so whatever type the element holds
        ' reaches FormatSQLQuery unchanged.
        Dim strLocalPrimaryReportID As Object
        Dim strSQLQry As String

        If IsNothing(BRItemObjectArray) = False Then
            For i = 0 To UBound(BRItemObjectArray)
                strLocalReportID = CStr(BRItemObjectArray(i).ReportID)
                strLocalPrimaryReportID = BRItemObjectArray(i).PrimaryReportID

                ' Both the caller's primary report ID and each element's own PrimaryReportID go to
                ' FormatSQLQuery. The resulting query overwrites SourceSQLQuery.
                strSQLQry = FormatSQLQuery(strLocalReportID, strReportID, strPrimaryReportID, strWrapChar, strLocalPrimaryReportID)
                BRItemObjectArray(i).SourceSQLQuery = strSQLQry
            Next i
        End If

    End Sub

    Private Sub EncloseWrappedCharactersForDisplayQuery(ByRef BRItemObjectArray As Object, ByVal strReportID As String, ByVal strPrimaryReportID As String, ByVal strWrapChar As String)

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'This function ensures that if the value of any of the report items
        'listed below contains any of the wrapper characters for MS SQL Server,
        'they are properly escaped by inserting them twice. This makes them
        'eligible to be used literally in the SQL query
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        Dim i As Short
        Dim strLocalReportID As String
        Dim strSQLQry As String

        If IsNothing(BRItemObjectArray) = False Then
            For i = 0 To UBound(BRItemObjectArray)
                strLocalReportID = CStr(BRItemObjectArray(i).ReportID)

                ' Only the caller's primary report ID is used here, and no per-element primary ID
                ' is read.
                strSQLQry = FormatDisplaySQLQuery(strLocalReportID, strReportID, strPrimaryReportID, strWrapChar)
                BRItemObjectArray(i).ReportDisplaySQLQuery = strSQLQry
            Next i
        End If

    End Sub

    Private Sub EncloseWrappedCharactersForDetailDisplayQuery(ByRef BRItemObjectArray As Object, ByVal strReportID As String, ByVal strWrapChar As String)

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'This function ensures that if the value of any of the report items
        'listed below contains any of the wrapper characters for MS SQL Server,
        'they are properly escaped by inserting them twice. This makes them
        'eligible to be used literally in the SQL query
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        Dim i As Short
        Dim strLocalReportID As String
        Dim strSQLQry As String
        Dim strLocalPrimaryReportID As Object

        If IsNothing(BRItemObjectArray) = False Then
            For i = 0 To UBound(BRItemObjectArray)
                strLocalReportID = CStr(BRItemObjectArray(i).ReportID)
                strLocalPrimaryReportID = BRItemObjectArray(i).PrimaryReportID

                ' Only the element's own PrimaryReportID is used here, and no caller-supplied
                ' primary ID is taken.
                strSQLQry = FormatDetailDisplaySQLQuery(strLocalReportID, strReportID, strWrapChar, strLocalPrimaryReportID)
                BRItemObjectArray(i).DetailReportDisplaySQLQuery = strSQLQry
            Next i
        End If

    End Sub

    Private Sub SetRelativeTimeParameterInfo(ByRef BRItemObjectArray As Object, ByVal strReportID As String, ByVal strParameterName As String)

        Dim i As Short
        Dim strRow1ReportID As String
        Dim strRow1ReportParamenterType As Short
        Dim sParameterStatus As Short
        Dim strReportItemParameterValue As Object = Nothing
        Dim strParameterValueMsgString As String
        Dim dtTempDate As Date

        If IsNothing(BRItemObjectArray) = False Then
            For i = 0 To UBound(BRItemObjectArray)

                ' Only parameterized elements are touched. Other elements keep whatever
                ' ParameterInfo they already had.
                If BRItemObjectArray(i).IsParameterized Then
                    strRow1ReportID = CStr(BRItemObjectArray(i).ReportID)
                    strRow1ReportParamenterType = CShort(BRItemObjectArray(i).ReportItemParameterType)

                    Select Case strRow1ReportParamenterType
                        Case 1
                            ' Get the "From" parameter value from DB
                            GetInsightReportItemParamValueFromDB(strReportID, strRow1ReportID, strParameterName, "From", sParameterStatus, strReportItemParameterValue)

                            ' If no "From" value comes back, ParameterInfo is not set at all, even
                            ' when a "To" value exists.
                            If IsNothing(strReportItemParameterValue) = False Then
                                ' Build the parameter value message string from the internal value string from database.
                                dtTempDate = ConvertANSIDateStringToDate(CStr(strReportItemParameterValue))
                                ' CStr of a Date formats it with the current culture, so the
                                ' displayed text varies by machine locale.
                                strParameterValueMsgString = "From" & Space(1) & CStr(dtTempDate)

                                ' Get the "To" parameter value from DB
                                GetInsightReportItemParamValueFromDB(strReportID, strRow1ReportID, strParameterName, "To", sParameterStatus, strReportItemParameterValue)

                                ' Without a "To" value the text is only "(From <date>)". With one
                                ' it becomes "(From <date> To <date>)".
                                If IsNothing(strReportItemParameterValue) = False Then
                                    ' Build the parameter value message string from the internal value string from database.
                                    dtTempDate = ConvertANSIDateStringToDate(CStr(strReportItemParameterValue))
                                    strParameterValueMsgString = strParameterValueMsgString & Space(1) & "To" & Space(1) & CStr(dtTempDate)
                                End If

                                ' Put this message string in brackets and make it the value of ParameterInfo property of the BRItemObject array element
                                If ISEmpty(strParameterValueMsgString) = False Then
                                    BRItemObjectArray(i).ParameterInfo = "(" & strParameterValueMsgString & ")"
                                End If
                            End If
                        Case Else
                        ' For now the only other relative parameter is Relative month range
                        ' which we do not allow for edit. objects created from a built-in report
                        ' are always of Relative date time range or not having a parameter at all
                    End Select

                End If

            Next i
        End If

    End Sub

    Private Function GetBaseReportLocationFromAppPath(ByRef strLocationType As String) As String
        Dim strRetVal As String
        Dim strAppPath As String

        strAppPath = AppPath
        ' A backslash is added only when AppPath lacks one. Both "C:\App" and "C:\App\" with
        ' "Reports" give "C:\App\Reports".
        strRetVal = strAppPath & IIf(Right(strAppPath, 1) <> "\", "\", "") & strLocationType
        GetBaseReportLocationFromAppPath = strRetVal
    End Function

    Private Sub ReportSelectedForRun(ByRef strReportID As String)

        ' Each call overwrites the previously stored ID. The field stays empty until the first
        ' call.
        mstrDatabaseFileName = strReportID

    End Sub

#End Region 'Private Functions


#Region " Public Methods "

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    'This Public property returns an array of strings. 
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Public ReadOnly Property GetBuiltinReportNames() As String()
        Get
            ' In VB, (8) is the upper bound, so the array holds 9 entries, indexes 0 to 8. Each
            ' entry is "display name;report ID" split at the semicolon. IDs 9 to 14 have names and
            ' descriptions below but are not listed here.
            Dim strBuiltinReportNames(8) As String

            strBuiltinReportNames(0) = "Recently created Computer Accounts" & ";" & "BRComputerAccountReportItem1"
            strBuiltinReportNames(1) = "Recently modified Computer Accounts" & ";" & "BRComputerAccountReportItem2"
            strBuiltinReportNames(2) = "Recently deleted Computer Accounts" & ";" & "BRComputerAccountReportItem3"
            strBuiltinReportNames(3) = "Disabled Computer Accounts" & ";" & "BRComputerAccountReportItem4"
            strBuiltinReportNames(4) = "Domain Controllers" & ";" & "BRComputerAccountReportItem5"
            strBuiltinReportNames(5) = "Workstations and servers" & ";" & "BRComputerAccountReportItem6"
            ' The list order is not ID order. Item15 sits at index 6, before Item7 and Item8.
            strBuiltinReportNames(6) = "List of Computers in an OU" & ";" & "BRComputerAccountReportItem15"
            strBuiltinReportNames(7) = "Computers trusted for delegation" & ";" & "BRComputerAccountReportItem7"
            strBuiltinReportNames(8) = "List of Computer Accounts and their Operating Systems" & ";" & "BRComputerAccountReportItem8"

            GetBuiltinReportNames = strBuiltinReportNames
        End Get
    End Property

    ' Return the report description for a specific report ID

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    'This is a Public read only property. It returns a string.
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Public ReadOnly Property GetReportDescription(ByVal strReportID As String) As String
        Get

            Dim strReportDescription As String = String.Empty

            ' Any ID not matched here returns an empty string.
            Select Case strReportID
                Case "BRComputerAccountReportItem1"
                    strReportDescription = "Displays the list of computers that were created in a specified time period."
                Case "BRComputerAccountReportItem2"
                    strReportDescription = "Displays the list of computers that were modified in a specified time period."

                Case "BRComputerAccountReportItem3"
                    strReportDescription = "Displays the list of computers that were deleted in a specified time period."

                Case "BRComputerAccountReportItem4"
                    strReportDescription = "Displays the list of disabled computer accounts."

                Case "BRComputerAccountReportItem5"
                    strReportDescription = "Displays the list of domain controllers."

                Case "BRComputerAccountReportItem6"
                    strReportDescription = "Displays the list of both workstations and servers."

                Case "BRComputerAccountReportItem7"
                    strReportDescription = "Displays the list of computer accounts trusted for delegation."

                Case "BRComputerAccountReportItem8"
                    strReportDescription = "Displays the list of computer accounts and their Operating Systems."

                Case "BRComputerAccountReportItem9"
                    strReportDescription = "Displays the list of computer accounts running Windows Vista."

                Case "BRComputerAccountReportItem10"
                    strReportDescription = "Displays the list of computer accounts running Windows Server 2003."

                Case "BRComputerAccountReportItem11"
                    strReportDescription = "Displays the list of computer accounts running Windows XP Professional."

                Case "BRComputerAccountReportItem12"
                    strReportDescription = "Displays the list of computer accounts running Windows 2000 Server."

                Case "BRComputerAccountReportItem13"
                    strReportDescription = "Displays the list of computer accounts running Windows 2000 Professional."
                Case "BRComputerAccountReportItem14"
                    strReportDescription = "Displays the list of computer accounts running Windows NT."
                Case "BRComputerAccountReportItem15"
                    strReportDescription = "Displays the list of computer accounts in an OU"

            End Select

            GetReportDescription = strReportDescription
        End Get
    End Property

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    'This function returns the BRItemObject object
    'by reference in the second parameter
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Public Sub GetBRItemObjectForSelectedBRReport(ByVal strReportID As String, ByRef objBRItemObject As Object)

        ' InitializeBuiltinReportObject must run first because it replaces objBRItemObject with a
        ' new BuiltinReportItem, and every later step works on that object. Any exception is only
        ' logged, so the caller can get back a partly built or unchanged object with no error
        ' raised.
        Try

            ' Get the entire Insightreportitem object

            InitializeBuiltinReportObject(strReportID, objBRItemObject)

            ' Set the Parameter List in the BRItemObject array
            SetBuiltinReportItemParameterInfo(objBRItemObject)

            ' For list of computers in an OU, set the selected container names collection to empty
            SetDefaultBRItemParameterValue(objBRItemObject)

            ' Set the source sql query for all the BRItem objects inside the BRItemObject array
            SetBuiltinReportItemSourceSQLQuery(objBRItemObject)

            ' Set the report display sql query for the BRItemObject array
            SetBRItemReportDisplaySQLQuery(objBRItemObject)


        Catch Ex As Exception
            DirectoryHelpers.WriteToLog(0, Ex.Message, "ComputerAccount", "GetBRItemObjectForSelectedBRReport")
        End Try

    End Sub

#End Region 'Public Methods
#Region " Initialize Report Item Functions "

    Private Sub InitializeBuiltinReportObject(ByVal strReportID As String, ByRef objBRItemObject As Object)
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'This function initializes a built-in report as per the objects in the report R&D Model.
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        Try

            Dim strReportName As String


            strReportName = GetBuiltinReportNameFromItsID(strReportID)

            ' A new BuiltinReportItem is created even when the name lookup returned empty. Because
            ' the parameter is ByRef, the caller's variable now points to this new object.
            objBRItemObject = New BuiltinReportItem

            Call InitializeBRItemObject(strReportName, strReportID, objBRItemObject)

        Catch Ex As Exception
            DirectoryHelpers.WriteToLog(0, Ex.Message, "ComputerAccount", "InitializeBuiltinReportObject")
        End Try

    End Sub

    Private Function GetBuiltinReportNameFromItsID(ByVal strReportID As String) As String

        Dim strReportName As String


        Select Case strReportID
            Case "BRComputerAccountReportItem1"
                strReportName = "Recently created Computer Accounts"
            Case "BRComputerAccountReportItem2"
                strReportName = "Recently modified Computer Accounts"
            Case "BRComputerAccountReportItem3"
                strReportName = "Recently deleted Computer Accounts"
            Case "BRComputerAccountReportItem4"
                strReportName = "Disabled Computer Accounts"
            Case "BRComputerAccountReportItem5"
                strReportName = "Domain Controllers"
            Case "BRComputerAccountReportItem6"
                strReportName = "Workstations and servers"
            Case "BRComputerAccountReportItem7"
                strReportName = "Computers trusted for delegation"
            Case "BRComputerAccountReportItem8"
                strReportName = "Computer Accounts and their Operating Systems"
            Case "BRComputerAccountReportItem9"
                strReportName = "Computers running Windows Vista"
            Case "BRComputerAccountReportItem10"
                strReportName = "Computers running Windows Server 2003"
            Case "BRComputerAccountReportItem11"
                strReportName = "Computers running Windows XP Professional"
            Case "BRComputerAccountReportItem12"
                strReportName = "Computers running Windows 2000 Server"
            Case "BRComputerAccountReportItem13"
                strReportName = "Computers running Windows 2000 Professional"
            Case "BRComputerAccountReportItem14"
                strReportName = "Computers running Windows NT"
            Case "BRComputerAccountReportItem15"
                strReportName = "List of Computers in an OU"
            ' Unknown IDs give an empty name, and the item is still created with it.
            Case Else
                strReportName = String.Empty

        End Select


        GetBuiltinReportNameFromItsID = strReportName

    End Function

    Private Sub InitializeBRItemObject(ByVal strReportName As String, ByVal strReportID As String, ByRef objReportItemObject As Object)

        ' This function sets the IsParameterized property to  True or False and ReportItemParameterType property
        ' and ReportType property depending on the report ID.

        Try
            Dim blnIsParameterized As Boolean
            Dim blnIsContainerSelectionBRItem As Boolean
            Dim sReportItemParameterType As Integer
            Dim sReportType As Integer
            Dim objParameterName As Object
            Dim objParameterType As Object

            objParameterName = Nothing
            objParameterType = Nothing

            If Not (objReportItemObject Is Nothing) Then

                ' There is no Case Else, so an unknown ID leaves IsParameterized False, ReportType
                ' 0 and ReportItemParameterType 0 on the item.
                Select Case strReportID

                    Case "BRComputerAccountReportItem1", "BRComputerAccountReportItem2", "BRComputerAccountReportItem3"
                        ' These are Absolute date range parameterized reports. 
                        blnIsParameterized = True
                        blnIsContainerSelectionBRItem = False
                        ' Parameter type 1 marks the From/To date range reports, and
                        ' SetRelativeTimeParameterInfo builds ParameterInfo only for this value.
                        sReportItemParameterType = 1
                        sReportType = 2

                    Case "BRComputerAccountReportItem15"
                        'This is a container selection parameterized report
                        blnIsParameterized = True
                        blnIsContainerSelectionBRItem = True
                        ' Parameter type 3 marks container selection. It pairs with the "Container
                        ' Name" and "Includesubcontainers" names set in
                        ' GetBuiltinReportItemParameterInfo.
                        sReportItemParameterType = 3
                        sReportType = 2

                    Case "BRComputerAccountReportItem4", "BRComputerAccountReportItem5", "BRComputerAccountReportItem6", "BRComputerAccountReportItem7", "BRComputerAccountReportItem8", "BRComputerAccountReportItem9", "BRComputerAccountReportItem10", "BRComputerAccountReportItem11", "BRComputerAccountReportItem12", "BRComputerAccountReportItem13", "BRComputerAccountReportItem14"
                        ' These are non parameterized reports.Set the property IsParameterized to false.
                        blnIsParameterized = False
                        blnIsContainerSelectionBRItem = False
                        ' ReportItemParameterType stays 0 for the non-parameterized reports.
                        sReportType = 2

                End Select


                ' This runs after the Select so that every known ID gets its parameter names and
                ' types. For IDs without parameters both come back as Nothing.
                Call GetBuiltinReportItemParameterInfo(strReportID, objParameterName, objParameterType)

                'Set the properties of the Report Item object
                With objReportItemObject
                    .ReportID = strReportID
                    .ReportName = strReportName
                    ' PrimaryReportID starts empty. The Enclose routines later read each element's
                    ' PrimaryReportID back as an Object.
                    .PrimaryReportID = String.Empty
                    .ReportType = sReportType
                    .IsParameterized = blnIsParameterized
                    .ReportItemParameterType = sReportItemParameterType
                    .IsContainerSelectionBRItem = blnIsContainerSelectionBRItem

                    .ParameterName = objParameterName
                    .ParameterType = objParameterType

                End With

            End If

        Catch Ex As Exception
            DirectoryHelpers.WriteToLog(0, Ex.Message, "ComputerAccount", "InitInsightReportItem")
        End Try

    End Sub

    Private Sub GetBuiltinReportItemParameterInfo(ByVal strReportID As String, ByRef objParameterName As Object, ByRef objParameterType As Object)

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'This function gets the object parameter list and the corresponding object value list
        'depending on the report id
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        Try

            ' For an empty ID the ByRef arguments are left exactly as the caller passed them.
            ' InitializeBRItemObject passes Nothing for both.
            If Not ISEmpty(strReportID) Then

                Select Case strReportID
                    Case "BRComputerAccountReportItem1", "BRComputerAccountReportItem2", "BRComputerAccountReportItem3"

                        ' These three reports have an absolute date range parameter "From" and "To"

                        objParameterName = New Object(1) {}

                        objParameterName(0) = "From"
                        objParameterName(1) = "To"

                        objParameterType = New Object(1) {}
                        objParameterType(0) = ParameterTypes.ParameterTypeDate
                        objParameterType(1) = ParameterTypes.ParameterTypeDate
                    Case "BRComputerAccountReportItem15"
                        objParameterName = New Object(1) {}

                        objParameterName(0) = "Container Name"
                        objParameterName(1) = "Includesubcontainers"

                        objParameterType = New Object(1) {}
                        objParameterType(0) = ParameterTypes.ParameterTypeContainerSelection
                        objParameterType(1) = ParameterTypes.ParameterTypeContainerSelection

                    Case Else
                        objParameterName = Nothing
                        objParameterType = Nothing

                End Select
            End If

        Catch Ex As Exception
            DirectoryHelpers.WriteToLog(0, Ex.Message, "ComputerAccount", "GetBuiltinReportItemParameterInfo")
        End Try

    End Sub

#End Region 'Initialize Report Item Functions
#Region " Set Report Item Functions "

    ''' <summary>
    ''' The item's parameter values are kept in this domain's rows of the report database, which
    ''' becomes its SourceDBName: a container item gets "(Container Name ...)", a date range item
    ''' "(From ... To ...)".
    ''' </summary>
    Private Sub SetBuiltinReportItemParameterInfo(ByRef objBRItemObject As Object)
        objBRItemObject.SourceDBName = GetDbName()
        FormatBRItemParameterList(New Object() {objBRItemObject}, _DomainName, PARAMETER_NAME_CONTAINER)
        SetRelativeTimeParameterInfo(New Object() {objBRItemObject}, objBRItemObject.SourceDBName, _DomainName)
    End Sub

    Private Sub FormatBRItemParameterList(ByVal strRow1ReportID As String, ByVal strDomainName As String, ByVal strParameterName As String, ByVal strDBName As String, ByRef objBRItemObject As Object)
        Dim iParameterType As Short
        Dim varParameterValue As Object = Nothing
        GetInsightReportItemParamValueFromDB(strDBName, strRow1ReportID, strDomainName, strParameterName, iParameterType, varParameterValue)
        If Not IsNothing(varParameterValue) Then objBRItemObject.ParameterInfo = "(" & strParameterName & Space(1) & CStr(varParameterValue) & ")"
    End Sub

    ''' <summary>
    ''' A container selection item starts with no containers selected.
    ''' </summary>
    Private Sub SetDefaultBRItemParameterValue(ByRef objBRItemObject As Object)
        If objBRItemObject.IsContainerSelectionBRItem Then objBRItemObject.SelectedContainerNames = New List(Of String)
    End Sub

    ''' <summary>
    ''' The item's rows come from the table of its primary report.
    ''' </summary>
    Private Sub SetBuiltinReportItemSourceSQLQuery(ByRef objBRItemObject As Object)
        Select Case objBRItemObject.ReportID
            Case "BRComputerAccountReportItem1", "BRComputerAccountReportItem2"
                objBRItemObject.PrimaryReportID = CONST_OBJECT_REPORT_NAME
            Case "BRComputerAccountReportItem3"
                objBRItemObject.PrimaryReportID = CONST_DELETED_REPORT_NAME
            Case "BRComputerAccountReportItem4", "BRComputerAccountReportItem5", "BRComputerAccountReportItem6", "BRComputerAccountReportItem7", "BRComputerAccountReportItem15"
                objBRItemObject.PrimaryReportID = CONST_GENERAL_REPORT_NAME
            Case "BRComputerAccountReportItem8", "BRComputerAccountReportItem9", "BRComputerAccountReportItem10", "BRComputerAccountReportItem11", "BRComputerAccountReportItem12", "BRComputerAccountReportItem13", "BRComputerAccountReportItem14"
                objBRItemObject.PrimaryReportID = CONST_OS_REPORT_NAME
        End Select
        EncloseWrappedCharacters(New Object() {objBRItemObject}, objBRItemObject.ReportID, objBRItemObject.PrimaryReportID, "'")
    End Sub

    Private Sub SetBRItemReportDisplaySQLQuery(ByRef objBRItemObject As Object)
        EncloseWrappedCharactersForDisplayQuery(New Object() {objBRItemObject}, objBRItemObject.ReportID, objBRItemObject.PrimaryReportID, "'")
        EncloseWrappedCharactersForDetailDisplayQuery(New Object() {objBRItemObject}, objBRItemObject.ReportID, "'")
    End Sub

    ''' <summary>
    ''' The primary report's query narrowed to the rows the item lists. Dates come from the item's
    ''' From and To values and the container from its Container Name value, put in the SQL with
    ''' strWrapChar doubled.
    ''' </summary>
    Private Function FormatSQLQuery(ByVal strLocalReportID As String, ByVal strReportID As String, ByVal strPrimaryReportID As Object, ByVal strWrapChar As String, ByVal strLocalPrimaryReportID As Object) As String
        Dim strCondition As String = String.Empty
        Dim iParameterType As Short
        Dim varContainer As Object = Nothing
        Dim varIncludeSubcontainers As Object = Nothing

        Select Case strLocalReportID
            Case "BRComputerAccountReportItem1"
                strCondition = GetSQLDateRangeCondition(GetDbName(), strLocalReportID, _DomainName, "[Created]")
            Case "BRComputerAccountReportItem2"
                strCondition = GetSQLDateRangeCondition(GetDbName(), strLocalReportID, _DomainName, "[Modified]")
            Case "BRComputerAccountReportItem3"
                strCondition = GetSQLDateRangeCondition(GetDbName(), strLocalReportID, _DomainName, "[Deleted]")
            Case "BRComputerAccountReportItem4"
                strCondition = "[Account is disabled] = 'True'"
            Case "BRComputerAccountReportItem5"
                strCondition = "[Role] = 'Domain Controller'"
            Case "BRComputerAccountReportItem6"
                strCondition = "[Role] = 'Workstation or Server'"
            Case "BRComputerAccountReportItem7"
                strCondition = "[Trust computer for delegation] = 'Yes'"
            Case "BRComputerAccountReportItem9"
                strCondition = "[Operating System] LIKE 'Windows Vista%'"
            Case "BRComputerAccountReportItem10"
                strCondition = "[Operating System] = 'Windows Server 2003'"
            Case "BRComputerAccountReportItem11"
                strCondition = "[Operating System] = 'Windows XP Professional'"
            Case "BRComputerAccountReportItem12"
                strCondition = "[Operating System] = 'Windows 2000 Server'"
            Case "BRComputerAccountReportItem13"
                strCondition = "[Operating System] = 'Windows 2000 Professional'"
            Case "BRComputerAccountReportItem14"
                strCondition = "[Operating System] = 'Windows NT'"
            Case "BRComputerAccountReportItem15"
                GetInsightReportItemParamValueFromDB(GetDbName(), strLocalReportID, _DomainName, PARAMETER_NAME_CONTAINER, iParameterType, varContainer)
                If Not IsNothing(varContainer) Then
                    GetInsightReportItemParamValueFromDB(GetDbName(), strLocalReportID, _DomainName, PARAMETER_NAME_INCLUDE_SUBCONTAINERS, iParameterType, varIncludeSubcontainers)
                    varContainer = Replace(CStr(varContainer), strWrapChar, strWrapChar & strWrapChar)
                    ' Without subcontainers only the container's own children match.
                    strCondition = "[Fully qualified domain name of object] LIKE '" & varContainer & "/%'"
                    If Not CBool(varIncludeSubcontainers) Then strCondition = strCondition & " AND [Fully qualified domain name of object] NOT LIKE '" & varContainer & "/%/%'"
                End If
        End Select

        FormatSQLQuery = Query(CStr(strPrimaryReportID))
        If Not ISEmpty(strCondition) Then FormatSQLQuery = FormatSQLQuery & " AND (" & strCondition & ")"
    End Function

    Private Function FormatDisplaySQLQuery(ByVal strLocalReportID As String, ByVal strReportID As String, ByVal strPrimaryReportID As String, ByVal strWrapChar As String) As String
        FormatDisplaySQLQuery = FormatSQLQuery(strLocalReportID, strReportID, strPrimaryReportID, strWrapChar, strPrimaryReportID) & " ORDER BY [Object Name]"
    End Function

    ''' <summary>
    ''' The detail view shows the whole primary report.
    ''' </summary>
    Private Function FormatDetailDisplaySQLQuery(ByVal strLocalReportID As String, ByVal strReportID As String, ByVal strWrapChar As String, ByVal strLocalPrimaryReportID As Object) As String
        FormatDetailDisplaySQLQuery = Query(CStr(strLocalPrimaryReportID))
    End Function

#End Region 'Set Report Item Functions

End Class
