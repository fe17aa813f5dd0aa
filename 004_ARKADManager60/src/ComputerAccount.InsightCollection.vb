#Region "Imports"
Imports System.IO
Imports System.Windows.Forms

Imports ActiveDirectory.DirectoryHelpers
#End Region

Partial Public Class ComputerAccount

#Region "Constants"
    ''' <summary>
    ''' Constant value holding name of the CategoryName ("Computer")
    ''' </summary>
    Private Const CategoryName As String = "Computer"
#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Base folder joined with "ARKADEnum.ark" to give ComputerAccountInsightReportItem1 its source
    ''' database, so it must hold that folder before GetSourceDatabaseNameForInsightReportItem
    ''' handles that item.
    ''' </summary>
    Private mstrCommonDirectory As String

#End Region
    ''' <summary>
    ''' Builds the SQL text that reads the property name and value rows of one insight report item
    ''' for one domain and host from r_ReportTableName. The name is first cut at any "~" to choose
    ''' the case, but the uncut name is what goes into the Report ID condition. An unrecognised name
    ''' leaves the statement empty and the function returns an empty string.
    ''' </summary>
    Private Function ComputeInsightReportItemDescription(ByVal r_InsightReportItemName As String, ByVal r_DomainName As String, ByVal r_ComputerAccountName As String, ByVal r_ReportTableName As String) As String
        Dim strWhereClause As String
        Dim strConditionExpression As String
        Dim strInsightReportItemDescription As String
        Dim strSQLStatement As String
        Dim intExclamationIndex As Integer

        strInsightReportItemDescription = ""
        strConditionExpression = ""
        strSQLStatement = ""
        intExclamationIndex = 0

        Dim InsightReportItemName As String = Nothing

        If Not String.IsNullOrEmpty(r_InsightReportItemName) Then
            ' InStr is 1-based and returns 0 when there is no "~". For
            ' "ComputerAccountInsightReportItem3~A" it returns 34, so Mid keeps the first 33
            ' characters, "ComputerAccountInsightReportItem3".
            intExclamationIndex = InStr(r_InsightReportItemName, "~")
            If (intExclamationIndex = 0) Then
                InsightReportItemName = r_InsightReportItemName
            Else
                InsightReportItemName = Mid(r_InsightReportItemName, 1, intExclamationIndex - 1)
            End If
        End If

        ' A null or empty name leaves InsightReportItemName as Nothing, which matches no case, so
        ' the result is empty.
        Select Case InsightReportItemName
            Case "ComputerAccountInsightReportItem1", "ComputerAccountInsightReportItem2", "ComputerAccountInsightReportItem3", "ComputerAccountInsightReportItem4", _
            "ComputerAccountInsightReportItem5", "ComputerAccountInsightReportItem6", "ComputerAccountInsightReportItem7", "ComputerAccountInsightReportItem8", "ComputerAccountInsightReportItem9", "ComputerAccountInsightReportItem10", _
            "ComputerAccountInsightReportItem11", "ComputerAccountInsightReportItem12", "ComputerAccountInsightReportItem13", "ComputerAccountInsightReportItem14", "ComputerAccountInsightReportItem15", "ComputerAccountInsightReportItem16"

                ' Items 1 to 16 and "Others" read the same two columns; only the table name passed
                ' in varies.
                strSQLStatement = "Select [Property Name], [Property ValueText] from " & r_ReportTableName

            Case "Others"

                strSQLStatement = "Select [Property Name], [Property ValueText] from " & r_ReportTableName

            Case Else

        End Select

        'create the where clause
        If Not IsEmpty(strSQLStatement) Then
            ' The Report ID compares against the full name with its "~" suffix, so rows must be
            ' stored under that full name.
            strWhereClause = "where [DomainName] = " & Quotes(r_DomainName) & " and [HostName] = " & Quotes(r_ComputerAccountName) & " and [Report ID] = " & Quotes(r_InsightReportItemName)

            'add the sql statement and where clause
            strInsightReportItemDescription = strSQLStatement & Space(1) & strWhereClause & Space(1) & strConditionExpression

        End If

        ' The trailing space after the where clause comes from the condition expression, which is
        ' never filled here and stays empty.
        ComputeInsightReportItemDescription = strInsightReportItemDescription
    End Function

    ''' <summary>
    ''' Fills the late-bound report item object with its Report ID, report name, source database,
    ''' report type and parameter settings, chosen by the item name with any "~" suffix removed. If
    ''' the object is Nothing, nothing is set. An unrecognised name still gets written, with an
    ''' empty database name, report type 0 and IsParameterized False.
    ''' </summary>
    Private Sub GetSourceDatabaseNameForInsightReportItem(ByVal r_ReportName As String, ByVal r_InsightReportItemName As String, ByVal r_ComputerAccountName As String, ByRef r_InsightReportItem As Object)
        Dim strDBName As String = ""

        Dim ht_AccountPropertyValues As Object = Nothing
        Dim ht_ObjectPropertyValues As Object = Nothing

        Dim intExclamationIndex As Integer
        intExclamationIndex = 0

        Dim InsightReportItemName As String = Nothing
        Dim ReportType As Short
        Dim SetGridSortOrder As Boolean
        Dim IsParameterized As Boolean
        Dim ReportItemParameterType As Short = 0

        If Not r_InsightReportItem Is Nothing Then
            If Not String.IsNullOrEmpty(r_InsightReportItemName) Then
                intExclamationIndex = InStr(r_InsightReportItemName, "~")
                If (intExclamationIndex = 0) Then
                    InsightReportItemName = r_InsightReportItemName
                Else
                    InsightReportItemName = Mid(r_InsightReportItemName, 1, intExclamationIndex - 1)
                End If
            End If

            Select Case InsightReportItemName
                Case "ComputerAccountInsightReportItem1"
                    ' Item 1 alone reads from the separate "ARKADEnum.ark" file and is report type
                    ' 1; every other known item uses the database from GetDbName and report type
                    ' 2.
                    strDBName = Path.Combine(mstrCommonDirectory, "ARKADEnum.ark")
                    ReportType = 1
                    IsParameterized = False

                ' Items 2, 3 and 13 are the only parameterized ones, with parameter type 1; the
                ' others keep parameter type 0.
                Case "ComputerAccountInsightReportItem2", "ComputerAccountInsightReportItem3", "ComputerAccountInsightReportItem13"
                    strDBName = [GetDbName]()
                    ReportType = 2
                    SetGridSortOrder = False
                    IsParameterized = True
                    ReportItemParameterType = 1

                Case "ComputerAccountInsightReportItem4", "ComputerAccountInsightReportItem5", "ComputerAccountInsightReportItem6", "ComputerAccountInsightReportItem7", "ComputerAccountInsightReportItem8", "ComputerAccountInsightReportItem9", "ComputerAccountInsightReportItem10", "ComputerAccountInsightReportItem11", "ComputerAccountInsightReportItem12", "ComputerAccountInsightReportItem14", "ComputerAccountInsightReportItem15", "ComputerAccountInsightReportItem16"
                    strDBName = [GetDbName]()
                    ReportType = 2
                    IsParameterized = False

                ' "Others" sets neither IsParameterized nor the parameter type, so they keep their
                ' defaults, False and 0.
                Case "Others"
                    strDBName = [GetDbName]()
                    ReportType = 2

                Case Else
            End Select

            ' Receives the full name, suffix included; the two values it returns become
            ' ParameterName and ParameterType below.
            FillParameterAndTypeFromReportItem(r_InsightReportItemName, ht_AccountPropertyValues, ht_ObjectPropertyValues)

            With r_InsightReportItem
                .ReportID = r_InsightReportItemName
                .ReportName = r_ReportName
                .SourceDBName = strDBName
                ' Cleared so that a primary report list from an earlier use of the same object is
                ' not carried over.
                .PrimaryReportID = Nothing
                .ReportType = ReportType
                .SetGridSortOrder = SetGridSortOrder
                .IsParameterized = IsParameterized
                .ReportItemParameterType = ReportItemParameterType
                .ParameterName = ht_AccountPropertyValues
                .ParameterType = ht_ObjectPropertyValues
            End With
        Else
            'user has not passed the insight report item object to obtain the data source database name
        End If

    End Sub

    ''' <summary>
    ''' Treats r_insightSummaryReportType as a set of bit flags and calls one filler per flag that
    ''' is set, all adding to the same primary report item. For example, a value of 3 runs the
    ''' directory provisioned filler (1) and then the user defined one (2).
    ''' </summary>
    Private Sub FillInsightReportItems(ByRef r_primaryReportItem As Object, ByVal r_insightSummaryReportType As Short, ByVal r_domainName As String, ByVal r_computerAccountName As String)
        Dim strTableName() As String
        Dim strDBName As String

        ' Only the first table name returned for the "Insight Summary" entry is used, by the
        ' directory provisioned and snapshot fillers.
        strTableName = Me.GetTableName(Me("Insight Summary"))

        strDBName = [GetDbName]()

        If (r_insightSummaryReportType And 1) = 1 Then
            'get the insight report items which are directory provisioned
            FillDirectoryProvisionedInsightReportItems(r_primaryReportItem, strTableName(0))
        End If

        ' User defined items are filled only when tblInsightParameters has no row for this domain;
        ' if HasData finds a row, flag 2 is ignored.
        If (r_insightSummaryReportType And 2) = 2 AndAlso Not HasData("SELECT [Report ID] from [tblInsightParameters] WHERE [DomainName] = " & Quotes(r_domainName), strDBName) Then
            'get the insight report items which are user defined
            FillUserDefinedInsightReportItems(r_domainName, r_primaryReportItem, strDBName)
        End If

        If (r_insightSummaryReportType And 4) = 4 Then
            'get the insight report items which are externally defined
            FillExternallyDefinedInsightReportItems(r_primaryReportItem, strDBName, r_domainName)
        End If

        If (r_insightSummaryReportType And 8) = 8 Then
            FillImplictInsightReportItems(r_primaryReportItem, r_domainName, r_computerAccountName)
        End If

        If (r_insightSummaryReportType And 16) = 16 Then
            FillObjectBasedBuiltinInsightReportItems(r_primaryReportItem, r_domainName, r_computerAccountName, CategoryName)
        End If

        If (r_insightSummaryReportType And 32) = 32 Then
            FillSnapShotInsightReportItems(r_primaryReportItem, r_domainName, r_computerAccountName, strTableName(0))
        End If

        If (r_insightSummaryReportType And 64) = 64 Then
            FillOtherInsightReportItems(r_primaryReportItem, r_domainName, r_computerAccountName)
        End If

        ' Erase releases the table name array once every filler has used it.
        If Not IsNothing(strTableName) Then
            Erase strTableName
        End If

    End Sub

    ' Computer accounts have no externally defined, implicit, object based built-in, snapshot or
    ' other insight report items; no caller asks for those kinds (flags 4 to 64).
    Private Sub FillExternallyDefinedInsightReportItems(ByRef r_primaryReportItem As Object, ByVal r_dbName As String, ByVal r_domainName As String)
    End Sub

    Private Sub FillImplictInsightReportItems(ByRef r_primaryReportItem As Object, ByVal r_domainName As String, ByVal r_computerAccountName As String)
    End Sub

    Private Sub FillObjectBasedBuiltinInsightReportItems(ByRef r_primaryReportItem As Object, ByVal r_domainName As String, ByVal r_computerAccountName As String, ByVal r_categoryName As String)
    End Sub

    Private Sub FillSnapShotInsightReportItems(ByRef r_primaryReportItem As Object, ByVal r_domainName As String, ByVal r_computerAccountName As String, ByVal r_tableName As String)
    End Sub

    Private Sub FillOtherInsightReportItems(ByRef r_primaryReportItem As Object, ByVal r_domainName As String, ByVal r_computerAccountName As String)
    End Sub
    ''' <summary>
    ''' Walks every primary report of every insight report item, looks up its collection status and
    ''' starts collection where needed, asking the user at most once per call. Returns True only
    ''' when at least one Collect call returned True. A report ID already seen in this call is not
    ''' collected again, but its status is still recorded.
    ''' </summary>
    Private Function CollectPrimaryReportForInsightReportItems(ByRef r_PrimaryReportCollectionStatus As Object, ByRef r_DomainName As String, ByRef r_ComputerAccountName As String, ByRef r_reportItems As Integer, ByRef r_blnIsInsightReportItemParameterized As Boolean, ByVal r_blnDoNotCheckDataExistence As Boolean) As Boolean
        'collects data for the primary reports which have not been already collected and associated with the insight report items
        Dim intTotalReportsCheckedCounter As Short
        ' Holds the answer to the single prompt. Once it is No, every later report needing
        ' collection leaves its inner loop at once, because the prompt flag stays set.
        Dim intCollectionButton As DialogResult
        On Error GoTo L1
        Dim blnInvokeCollection As Boolean
        Dim blnDataCollected As Boolean
        Dim blnPromptDataCollectionRequired As Boolean
        Dim intIndex As Short
        Dim intInnerIndex As Short
        Dim strCollectorName As String
        Dim strCollectorID As String = ""
        Dim strReportStatus As String = ""
        Dim strDBName As String
        Dim alreadyCollectedReportIDs As Object = Nothing
        Dim primaryReportIDs As Object

        strCollectorName = ""

        If Not IsNothing(r_PrimaryReportCollectionStatus) Then
            strDBName = [GetDbName]()
            ' Keeps the file name after the last backslash, e.g. "C:\Data\Computers.mdb" gives
            ' "Computers.mdb". With no backslash InStrRev returns 0 and the whole path is kept.
            strCollectorName = Mid(strDBName, InStrRev(strDBName, "\", -1, CompareMethod.Binary) + 1)

            intTotalReportsCheckedCounter = 0
            blnPromptDataCollectionRequired = False

            ' Late-bound: each element must expose PrimaryReportID and
            ' SetPrimaryReportCollectionStatus.
            For intIndex = 0 To UBound(r_PrimaryReportCollectionStatus)
                'find the primary reports of the report item
                primaryReportIDs = r_PrimaryReportCollectionStatus(intIndex).PrimaryReportID
                If Not IsNothing(primaryReportIDs) Then

                    For intInnerIndex = 0 To UBound(primaryReportIDs)
                        blnDataCollected = False

                        strCollectorID = CStr(primaryReportIDs(intInnerIndex))
                        strReportStatus = GetReportStatus(strCollectorID, strDBName, r_DomainName, r_ComputerAccountName)

                        ' alreadyCollectedReportIDs starts as Nothing and is built up by
                        ' AddReportIDToArray, so the first ID always takes the Else branch.
                        If Not IsNothing(alreadyCollectedReportIDs) Then
                            If IsReportIDPresentInArray(strCollectorID, alreadyCollectedReportIDs) Then
                                blnInvokeCollection = False
                            Else
                                AddReportIDToArray(strCollectorID, alreadyCollectedReportIDs)
                                blnInvokeCollection = True
                            End If
                        Else
                            AddReportIDToArray(strCollectorID, alreadyCollectedReportIDs)
                            blnInvokeCollection = True
                        End If

                        If blnInvokeCollection Then

                            If strReportStatus = "Not collected" Then
                                ' When r_reportItems is 0, no prompt is shown and collection goes
                                ' ahead for every status branch.
                                If r_reportItems <> 0 Then
                                    If Not blnPromptDataCollectionRequired Then
                                        ' Here ReportType is the class member, not a local. Object
                                        ' based built-in reports skip the message box:
                                        ' parameterized ones are collected, others are not.
                                        If ReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectBasedBuiltinReport Then
                                            If Not r_blnIsInsightReportItemParameterized Then
                                                intCollectionButton = DialogResult.No
                                            Else
                                                blnPromptDataCollectionRequired = True
                                                intCollectionButton = DialogResult.Yes
                                            End If
                                        Else
                                            blnPromptDataCollectionRequired = True
                                            intCollectionButton = MessageBox.Show("Data for some of the Insight report(s) has not been collected yet. Data Collection will now start. This may take several minutes to complete depending on number of objects in the directory. " & vbCrLf & vbCrLf & "Do you wish to proceed?", "ARKAD", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                                        End If

                                    End If
                                Else
                                    intCollectionButton = DialogResult.Yes
                                End If

                                If intCollectionButton = DialogResult.Yes Then
                                    ' "Not collected" passes False as the sixth argument,
                                    ' "Canceled" passes True, and "Done" passes whether the item
                                    ' is parameterized.
                                    blnDataCollected = Collect(strReportStatus, strCollectorID, 1, strCollectorName, r_reportItems, False, r_blnDoNotCheckDataExistence, Nothing, False)
                                Else
                                    ' Exit For leaves only the inner loop; the outer loop goes on
                                    ' with the next report item.
                                    Exit For
                                End If
                            ElseIf strReportStatus = "Canceled" Then
                                If r_reportItems <> 0 Then
                                    If Not blnPromptDataCollectionRequired Then
                                        blnPromptDataCollectionRequired = True
                                        intCollectionButton = MessageBox.Show("Data for some of the Insight report(s) has not been collected yet. Data Collection will now start. This may take several minutes to complete depending on number of objects in the directory. " & vbCrLf & vbCrLf & "Do you wish to proceed?", "ARKAD", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                                    End If
                                Else
                                    intCollectionButton = DialogResult.Yes
                                End If
                                If intCollectionButton = DialogResult.Yes Then
                                    blnDataCollected = Collect(strReportStatus, strCollectorID, 1, strCollectorName, r_reportItems, True, r_blnDoNotCheckDataExistence, Nothing, False)
                                Else
                                    Exit For
                                End If
                            ElseIf strReportStatus = "Done" Then
                                If r_reportItems <> 0 Then
                                    If Not blnPromptDataCollectionRequired Then
                                        If r_blnIsInsightReportItemParameterized Then
                                            blnPromptDataCollectionRequired = True
                                            If ReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectBasedBuiltinReport Then
                                                intCollectionButton = DialogResult.Yes
                                            Else
                                                intCollectionButton = MessageBox.Show("Data for some of the Insight report(s) has not been collected yet. Data Collection will now start. This may take several minutes to complete depending on number of objects in the directory. " & vbCrLf & vbCrLf & "Do you wish to proceed?", "ARKAD", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                                            End If
                                        Else
                                            intCollectionButton = DialogResult.No
                                        End If
                                    End If
                                Else
                                    intCollectionButton = DialogResult.Yes
                                End If

                                If intCollectionButton = DialogResult.Yes Then
                                    blnDataCollected = Collect(strReportStatus, strCollectorID, 1, strCollectorName, r_reportItems, r_blnIsInsightReportItemParameterized, r_blnDoNotCheckDataExistence, Nothing, False)
                                Else
                                    Exit For
                                End If
                            End If
                        End If

                        ' Reached for every report that did not leave the loop early, including
                        ' duplicates that were not collected again.
                        r_PrimaryReportCollectionStatus(intIndex).SetPrimaryReportCollectionStatus(intInnerIndex, strReportStatus)

                        If blnDataCollected Then
                            intTotalReportsCheckedCounter = intTotalReportsCheckedCounter + 1
                        End If

                        ' A "Canceled" status stops both loops, so later report items are not
                        ' checked at all.
                        If strReportStatus = "Canceled" Then
                            Exit For
                        End If
                    Next
                End If
                If strReportStatus = "Canceled" Then
                    Exit For
                End If

            Next
        End If
' An error is logged and control comes back here, so the result still reflects the collections
' that succeeded before it.
L0:
        If intTotalReportsCheckedCounter > 0 Then
            CollectPrimaryReportForInsightReportItems = True
        Else
            CollectPrimaryReportForInsightReportItems = False
        End If
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, CategoryName, "CollectPrimaryReportForInsightReportItems")
        Resume L0
    End Function

    ''' <summary>
    ''' Fills the primary report IDs, full names and collection statuses of the result item, in that
    ''' order, because each step needs the IDs from the step before. If
    ''' GetPrimaryReportDetailsForInsightReportItem returns False, none of the three properties is
    ''' changed.
    ''' </summary>
    Private Sub GetInsightReportItemCollectionResult(ByRef r_insightReportItemName As String, ByRef r_domainName As String, ByRef r_computerName As String, ByRef r_dbName As String, ByRef r_resultantReportItem As Object)
        Dim ht_PrimaryReportFullName, ht_PrimaryReportID As Object
        Dim ht_PrimaryReportItems As Object = Nothing
        ht_PrimaryReportID = Nothing
        ht_PrimaryReportFullName = Nothing
        Dim ht_PrimaryReportCollectionStatus As Object = Nothing

        If GetPrimaryReportDetailsForInsightReportItem(r_insightReportItemName, ht_PrimaryReportItems) Then
            GetPrimaryReportIDsForInsightReportItem(ht_PrimaryReportItems, ht_PrimaryReportID)
            r_resultantReportItem.PrimaryReportID = ht_PrimaryReportID

            AssignPrimaryReportFullNameToInsightReportItem(ht_PrimaryReportID, ht_PrimaryReportFullName)
            r_resultantReportItem.PrimaryReportFullName = ht_PrimaryReportFullName

            ' Status is looked up per primary report ID in r_dbName for the given domain and
            ' computer.
            GetInsightReportItemCollectionStatus(ht_PrimaryReportID, r_dbName, r_domainName, r_computerName, ht_PrimaryReportCollectionStatus)
            r_resultantReportItem.PrimaryReportCollectionStatus = ht_PrimaryReportCollectionStatus
        End If

    End Sub

End Class
