' Builds and fills the computer-account insight report items of ComputerAccount.
' FillDirectoryProvisionedInsightReportItems makes one InsightReportItem per entry from
' GetInsightReportItemNames and passes each to InitInsightReportItem, which sets its source
' database, collection result, source query and display query. GetInsightReportItemDetailQuery
' turns a report item name, which may carry a "~" suffix, into a SELECT over the table resolved by
' GetPropertyValuesFromStringArray, filtered by domain and host.
' FillParameterAndTypeFromReportItem declares From/To date parameters for the three date-filtered
' items, and FillUserDefinedInsightReportItems stores default values for such parameters per user.
' Option Strict Off lets the Object-typed arguments be indexed and their members called
' late-bound.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ActiveDirectory

Partial Public Class ComputerAccount

    ''' <summary>
    ''' Returns the detail SQL for one report item, or "" when the name is null, empty or matches no
    ''' case. Every matching case uses element 0 of the resolved table names, so at least one
    ''' parameter item must resolve to a table.
    ''' </summary>
    Private Function GetInsightReportItemDetailQuery(ByVal strReportItemName As String, ByVal strDomainName As String, _
    ByVal strHostName As String, ByRef parParameters As Object) As String

        ' The clause variables start empty, so a case that leaves one unset still joins cleanly at
        ' the end.
        Dim strsel As String ' select clause
        Dim strwhr As String ' where clause
        Dim strhav As String ' having clause
        Dim strord As String ' order by clause
        Dim strrst As String ' resultant sql

        Dim colTableNames() As String
        Dim intPipe As Integer
        Dim strReportName As String
        Dim strFields As String
        Dim strTimeStampColumnCondition As String

        strsel = ""
        strwhr = ""
        strhav = ""
        strord = ""
        strrst = ""

        colTableNames = Nothing

        intPipe = 0
        strReportName = Nothing

        ' cool (made it so that parameters array need not be passed for some report items)
        If (Not IsNothing(parParameters)) Then
            ' store complete table name(s) in colTableNames
            Call GetPropertyValuesFromStringArray(parParameters, colTableNames)
        End If

        ' Only the text before the first "~" selects the case. The full name, suffix included, is
        ' still used for the date-range lookup and by the "Others" case.
        If (Not strReportItemName Is Nothing) Then
            If (Not String.IsNullOrEmpty(strReportItemName)) Then
                ' InStr is 1-based and returns 0 when there is no "~". For "Others~Windows 8",
                ' intPipe is 7 and Mid(…, 1, 6) gives "Others".
                intPipe = InStr(strReportItemName, "~")
                If (intPipe = 0) Then
                    strReportName = strReportItemName
                Else
                    strReportName = Mid(strReportItemName, 1, intPipe - 1)
                End If
            End If
        End If

        ' If strReportName stays Nothing, no Case matches, strsel stays empty and the function
        ' returns "".
        Select Case strReportName
            Case "ComputerAccountInsightReportItem2"
                ' The column list comes from the first parameter item through Fields. Items 8–12,
                ' 14–16 and "Others" use a fixed list of OS columns instead.
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                ' The range is looked up by the full item name, domain and column. It is appended
                ' only when it is non-empty, so with no stored range every row for the host is
                ' returned.
                strTimeStampColumnCondition = DirectoryHelpers.GetSQLDateRangeCondition(GetDbName(), strReportItemName, strDomainName, "[Created]")
                ' Domain and host go through DirectoryHelpers.Quotes, while the role and OS values
                ' in the later cases are literal strings in the SQL text.
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName)
                If (Not DirectoryHelpers.ISEmpty(strTimeStampColumnCondition)) Then
                    strwhr = strwhr + " AND (" + strTimeStampColumnCondition + ")"
                End If
                ' Newest creations come first. Items 3 and 13 do the same on [Modified] and
                ' [Deleted].
                strord = "ORDER BY [Created] DESC"

            Case "ComputerAccountInsightReportItem3"
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strTimeStampColumnCondition = DirectoryHelpers.GetSQLDateRangeCondition(GetDbName(), strReportItemName, strDomainName, "[Modified]")
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName)
                If (Not DirectoryHelpers.ISEmpty(strTimeStampColumnCondition)) Then
                    strwhr = strwhr + " AND (" + strTimeStampColumnCondition + ")"
                End If
                strord = "ORDER BY [Modified] DESC"

            Case "ComputerAccountInsightReportItem4"
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                ' Items 4–7 have no ORDER BY and no date range. They filter only on a fixed flag
                ' or role value.
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Account is disabled] = 'True'"

                ' ComputerAccountInsightReportItem5,6,7: Domain Controllers, Workstations or Servers, 
                '  Computers trusted for delegation
            Case "ComputerAccountInsightReportItem5"
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Role] = 'Domain Controller'"

            Case "ComputerAccountInsightReportItem6"
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Role] = 'Workstation or Server'"

            Case "ComputerAccountInsightReportItem7"
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Trust computer for delegation] = 'Yes'"

                ' ComputerAccountInsightReportItem8,9,10,11,12,13,14,15,16:
                ' Windows Server 2003, Windows XP Professional, Windows 2000 Server,
                ' Windows 2000 Professional, Windows NT, Windows Deleted Computer Account(s)
            Case "ComputerAccountInsightReportItem8"
                ' These OS cases match one exact [Operating System] value, or a LIKE prefix for
                ' items 14, 15 and 16, and sort by object name.
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] = 'Windows Server 2003'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem9"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] = 'Windows XP Professional'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem10"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] = 'Windows 2000 Server'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem11"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] = 'Windows 2000 Professional'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem12"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] = 'Windows NT'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem14"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] LIKE 'Windows Vista%'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem15"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] LIKE 'Windows Server% 2008%'"
                strord = "ORDER BY [Object Name]"
            Case "ComputerAccountInsightReportItem13"
                strFields = Fields(CStr(parParameters(0)), "")
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                ' Item 13 filters and sorts on [Deleted], matching the From/To parameters declared
                ' for it in FillParameterAndTypeFromReportItem.
                strTimeStampColumnCondition = DirectoryHelpers.GetSQLDateRangeCondition(GetDbName(), strReportItemName, strDomainName, "[Deleted]")
                ' The host filter for the deleted-accounts report comes from the field
                ' mstrReportHostName, not from the strHostName argument.
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(mstrReportHostName)
                If (Not DirectoryHelpers.ISEmpty(strTimeStampColumnCondition)) Then
                    strwhr = strwhr + " AND (" + strTimeStampColumnCondition + ")"
                End If
                strord = "ORDER BY [Deleted] DESC"
            Case "ComputerAccountInsightReportItem16"
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] LIKE 'Windows 7%'"
                strord = "ORDER BY [Object Name]"
            ' "Others" carries the OS name after the "~". For "Others~Windows 8", Mid from
            ' position 8 gives "Windows 8".
            Case "Others"
                Dim strOSVersion As String = Nothing
                strOSVersion = Mid(strReportItemName, intPipe + 1)
                strFields = "[Operating System], [Object Name], [Fully qualified domain name of object], [Version], [Service Pack]"
                strsel = "SELECT " + strFields + " FROM " + colTableNames(0)
                ' Single quotes in the OS name are doubled so the value stays inside its SQL
                ' string literal.
                strwhr = "WHERE [DomainName] = " + DirectoryHelpers.Quotes(strDomainName) + " AND [HostName] = " + DirectoryHelpers.Quotes(strHostName) + " AND [Operating System] = '" + Replace(strOSVersion, "'", "''") + "'"
                strord = "ORDER BY [Object Name]"
        End Select

        If (Not DirectoryHelpers.ISEmpty(strsel)) Then
            ' The clauses are joined with single spaces. strhav is never set, and empty clauses
            ' only add spaces, which SQL ignores.
            strrst = strsel + Space(1) + strwhr + Space(1) + strhav + Space(1) + strord
        End If

        GetInsightReportItemDetailQuery = strrst

    End Function

    ' convert a collection of reportitemparameter objects to a one 
    '   dimensional array of strings
    Private Sub GetPrimaryReportIDsForInsightReportItem(ByRef colms As Object, ByRef arr As Object)

        ' Each item of colms is looked up through the class's default indexed member, and the
        ' result is stored at the same index.
        Dim index As Short

        ' arr is reset first, so when colms is Nothing the caller gets Nothing back rather than
        ' stale data.
        If (Not IsNothing(arr)) Then arr = Nothing
        If (Not IsNothing(colms)) Then

            ' maximum number of elements in the array is
            ' the number of elements in the collection
            '(redim array only if the collection has items)
            ReDim arr(UBound(colms))

            ' The array has UBound(colms)+1 slots, one per item, so arr(i) always matches
            ' colms(i).
            For index = 0 To UBound(colms)
                Dim strParamValueAndType As String
                strParamValueAndType = colms(index)
                ' fetch the parameter value from the string
                arr(index) = Me(colms(index))
            Next

        End If

    End Sub

    ' convert a collection of reportitemparameter objects to a one 
    '   dimensional array of strings
    Private Sub AssignPrimaryReportFullNameToInsightReportItem(ByRef colms As Object, ByRef arr As Object)

        Dim index As Short

        If (Not IsNothing(arr)) Then arr = Nothing
        If (Not IsNothing(colms)) Then

            ' maximum number of elements in the array is
            ' the number of elements in the collection
            '(redim array only if the collection has items)
            ReDim arr(UBound(colms))

            ' Each item string is mapped through GetReportNames into the slot with the same index.
            For index = 0 To UBound(colms)
                Dim strParamValueAndType As String
                strParamValueAndType = colms(index)
                ' fetch the parameter value from the string
                arr(index) = GetReportNames(strParamValueAndType)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Produces one status per parameter item, in the same order, by calling
    ''' DirectoryHelpers.GetReportStatus with that item and the report item, domain and user. The
    ''' ByRef string arguments are only read here.
    ''' </summary>
    Private Sub GetInsightReportItemCollectionStatus(ByRef colms As Object, ByRef strReportItemName As String,
    ByRef strDomainName As String, ByRef strUsername As String,
    ByRef arr As Object)

        Dim index As Short
        Dim strParamValueAndType As String

        ' If colms is Nothing, arr is left as Nothing.
        If (Not IsNothing(arr)) Then arr = Nothing
        If (Not IsNothing(colms)) Then

            ' maximum number of elements in the array is
            ' the number of elements in the collection
            '(redim array only if the collection has items)
            ReDim arr(UBound(colms))

            For index = 0 To UBound(colms)
                strParamValueAndType = colms(index)
                arr(index) = DirectoryHelpers.GetReportStatus(strParamValueAndType, strReportItemName, strDomainName, strUsername)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Collects one table name per resolvable parameter item. GetInsightReportItemDetailQuery uses
    ''' element 0 as the table for its query.
    ''' </summary>
    Private Sub GetPropertyValuesFromStringArray(ByRef colms As Object, ByRef arr() As String)

        ' Items whose GetTableName result is Nothing are skipped. Only the first name of each
        ' resolved item is kept.
        Dim str_item As String
        Dim indx As Short
        Dim indx2 As Short
        Dim arrTableNames() As String

        If (Not IsNothing(arr)) Then arr = Nothing
        If (Not IsNothing(colms)) Then

            ' indx2 counts resolved items from -1, so the array grows only on a hit. With items A,
            ' B, C where B does not resolve, arr holds A's and C's tables at 0 and 1. If none
            ' resolve, arr stays Nothing.
            indx2 = -1

            For indx = 0 To UBound(colms)
                str_item = colms(indx)
                arrTableNames = GetTableName(str_item)
                If (Not IsNothing(arrTableNames)) Then
                    indx2 = indx2 + 1
                    ' ReDim Preserve keeps the names already collected while adding one slot.
                    ReDim Preserve arr(indx2)
                    arr(indx2) = arrTableNames(0)
                    arrTableNames = Nothing
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Replaces colms with a new array holding one fresh InsightReportItem per name from
    ''' GetInsightReportItemNames, for this instance's host, domain and credentials.
    ''' strReportItemNames is passed through as the table name used for each item's display query.
    ''' </summary>
    Private Sub FillDirectoryProvisionedInsightReportItems(ByRef colms As Object, ByVal strReportItemNames As String)

        Const REPORT_ITEMNAME_LABELNAME_SEPARATOR As String = ";"

        Dim str_item As String
        Dim str_label As String
        Dim strs() As String
        Dim indx As Short
        Dim pipe_position As Short

        ' VB6.CopyArray gives a separate copy of the returned array before it is indexed.
        strs = VB6.CopyArray(GetInsightReportItemNames(Me.HostName, Me.DomainName, Me.ConnectAsUser, Me.ConnectAsPassword))
        ReDim colms(UBound(strs))

        For indx = 0 To UBound(strs)
            ' 03/13/07: start with independant objects
            colms(indx) = New InsightReportItem

            ' Splits each entry at the first ";". For
            ' "Disabled;ComputerAccountInsightReportItem4", the position is 9, giving "Disabled"
            ' as the display text and the item ID after it.
            pipe_position = InStr(strs(indx), REPORT_ITEMNAME_LABELNAME_SEPARATOR)
            str_item = Mid(strs(indx), 1, pipe_position - 1)
            str_label = Mid(strs(indx), pipe_position + 1)

            ' The display text goes in as strReportName and the item ID as strReportItemID.
            Call InitInsightReportItem(str_item, str_label, strReportItemNames, _
              colms(indx))
        Next

    End Sub

    ''' <summary>
    ''' Initialises one insight report item: its source database and parameters, its primary
    ''' reports with their collection status, the SQL that counts its value and the SQL that reads
    ''' the collected value back from strTableName. GetInsightReportItemNames gives "display
    ''' text;item ID", so the display text comes first.
    ''' </summary>
    Private Sub InitInsightReportItem(ByVal strReportName As String, ByVal strReportItemID As String, ByVal strTableName As String, ByRef objInsightReportItem As Object)
        ' The steps run in order. PrimaryReportID is read from the item only after the first two
        ' calls, then passed to the source-query builder.
        Dim objPrimaryReportID As Object
        Try
            GetSourceDatabaseNameForInsightReportItem(strReportName, strReportItemID, _HostName, objInsightReportItem)
            ' The collection result is looked up by item ID, domain, host and this account's
            ' database name.
            GetInsightReportItemCollectionResult(strReportItemID, _DomainName, _HostName, GetDbName(), objInsightReportItem)
            objPrimaryReportID = objInsightReportItem.PrimaryReportID
            objInsightReportItem.SourceSQLQuery = GetInsightReportQuery(strReportItemID, _DomainName, _HostName, CLASS_NAME, objPrimaryReportID)
            objInsightReportItem.ReportDisplaySQLQuery = ComputeInsightReportItemDescription(strReportItemID, _DomainName, _HostName, strTableName)
        Catch Ex As Exception
            ' Any exception is logged and swallowed, so the steps after the failing one are
            ' skipped and the item keeps whatever was already set.
            DirectoryHelpers.WriteToLog(0, Ex.Message, "ComputerAccount", "InitInsightReportItem")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True and fills two parallel arrays only for the items filtered by a date range in
    ''' GetInsightReportItemDetailQuery. For any other name it returns False and leaves both arrays
    ''' untouched.
    ''' </summary>
    Private Function FillParameterAndTypeFromReportItem(ByVal strReportItemName As String, _
        ByRef parameterLabels As Object, ByRef parameterTypes As Object) As Boolean

        Const TRUE_VALUE As Boolean = True
        Const FALSE_VALUE As Boolean = False

        Dim bolReportSupportsParameters As Boolean

        bolReportSupportsParameters = TRUE_VALUE

        Select Case strReportItemName
            Case "ComputerAccountInsightReportItem2", "ComputerAccountInsightReportItem3", "ComputerAccountInsightReportItem13"
                ' Index 0 is "From" and index 1 is "To". Names and types must stay in the same
                ' order because callers read them by index.
                ReDim parameterLabels(1)

                parameterLabels(0) = "From"
                parameterLabels(1) = "To"

                ReDim parameterTypes(1)

                parameterTypes(0) = ActiveDirectoryConstants.ParameterType.ParameterTypeDate
                parameterTypes(1) = ActiveDirectoryConstants.ParameterType.ParameterTypeDate
            Case Else
                bolReportSupportsParameters = FALSE_VALUE
        End Select

        FillParameterAndTypeFromReportItem = bolReportSupportsParameters

    End Function

    ''' <summary>
    ''' For each parameterized item, it stores a calculated default value for every parameter
    ''' against the user, domain and report ID.
    ''' </summary>
    Private Sub FillUserDefinedInsightReportItems(ByVal strDomainName As String, ByRef parms As Object, ByVal strUsername As String)

        Dim dtmDate As Date
        Dim parrIndex As Short
        Dim pcolIndex As Short
        Dim strReportID As String
        Dim strParameterName As Object
        Dim parameterType As Object
        Dim strCalculatedParameterValue As Object

        ' The value is set only for "From" or "To". Any other parameter name is still stored, with
        ' the value from the previous name, or Nothing if there was none.
        strCalculatedParameterValue = Nothing

        ' Start looking for items of "Date/Time Calculated" type to be pre-calculated
        If (Not IsNothing(parms)) Then
            For parrIndex = 0 To UBound(parms)
                If (parms(parrIndex).IsParameterized) Then
                    strParameterName = parms(parrIndex).ParameterName
                    parameterType = parms(parrIndex).ParameterType
                    ' Names and types are read as parallel arrays, so parameterType needs at least
                    ' as many entries as strParameterName.
                    If (Not IsNothing(strParameterName) And Not IsNothing(parameterType)) Then
                        ' Obtain report ID
                        strReportID = parms(parrIndex).ReportID
                        For pcolIndex = 0 To UBound(strParameterName)
                            Select Case strParameterName(pcolIndex)
                                Case "From" ' calculate date now (-7 days)
                                    ' "From" is 7 units of the default offset type before now, and
                                    ' "To" is now. Both are stored as ANSI date strings.
                                    DirectoryHelpers.GetCalculatedDate(ActiveDirectoryConstants.DEFAULT_TIME_STAMP_DATE_OFFSET_TYPE, -7, Now, dtmDate)
                                    strCalculatedParameterValue = DirectoryHelpers.ConvertDateToANSIDateString(dtmDate)
                                Case "To" ' calculate date now
                                    dtmDate = Now
                                    strCalculatedParameterValue = DirectoryHelpers.ConvertDateToANSIDateString(dtmDate)
                            End Select

                            ' Store calculated date value
                            Call DirectoryHelpers.StoreInsightReportItemParamValueInDB(strUsername, strDomainName, strReportID, strParameterName(pcolIndex), parameterType(pcolIndex), strCalculatedParameterValue)
                        Next
                    End If
                End If
            Next
        End If


    End Sub

End Class
