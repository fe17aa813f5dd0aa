Namespace ActiveDirectory
Partial Module DirectoryHelpers
Public Function ConvertANSIDateStringToDate(ByVal strANSIDate As String) As Date

    ' Blank or whitespace-only input returns this 1/1/1601 default. Shorter or non-numeric text
    ' makes CDbl throw, and nothing here catches it.
    ConvertANSIDateStringToDate = #1/1/1601#

    If Len(Trim(strANSIDate)) > 0 Then
        ' Order matters: the start is always 1 January, so adding years, then months, then days
        ' never hits month-end clamping. For example "20240315" gives 1601 + 423 = 2024, then 1 +
        ' 2 = March, then 1 + 14 = the 15th.
        ConvertANSIDateStringToDate = DateAdd(Microsoft.VisualBasic.DateInterval.Year, CDbl(Mid(strANSIDate, 1, 4)) - 1601, ConvertANSIDateStringToDate)
        ConvertANSIDateStringToDate = DateAdd(Microsoft.VisualBasic.DateInterval.Month, CDbl(Mid(strANSIDate, 5, 2)) - 1, ConvertANSIDateStringToDate)
        ConvertANSIDateStringToDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, CDbl(Mid(strANSIDate, 7, 2)) - 1, ConvertANSIDateStringToDate)
    End If

End Function

Public Function ConvertDateToANSIDateString(ByVal dtDateValue As Date) As String

    Dim YR As Short
    Dim Mth As Short
    Dim dy As Short

    YR = CShort(Year(dtDateValue))
    Mth = CShort(Month(dtDateValue))
    dy = CShort(DateAndTime.Day(dtDateValue))

    ' Month and day are zero-padded so they sit at positions 5-6 and 7-8, where
    ' ConvertANSIDateStringToDate reads them. For example 5 March 2024 gives "20240305". The year
    ' is not padded, so years below 1000 give fewer than 8 characters.
    ConvertDateToANSIDateString = Format(YR, "####") & Format(Mth, "0#") & Format(dy, "0#")

End Function

''' <summary>
''' Adds a row without removing earlier rows for the same report, domain and parameter name. If the
''' connection or recordset cannot be opened, nothing is written and no error is raised.
''' </summary>
Public Sub StoreInsightReportItemParamValueInDB(ByVal strDatabaseName As String, ByVal strDomainName As String, ByVal strInsightReportItemID As String, ByRef strParameterName As Object, ByRef iParameterType As Object, ByRef varParameterValue As Object)

    Dim cnnReportDB As Object
    Dim rstReport As Object

    cnnReportDB = Nothing
    rstReport = Nothing

    If OpenConnection(cnnReportDB, strDatabaseName) Then

        ' WHERE 1=2 returns no rows. The recordset is opened only to get the table's columns for
        ' AddNew.
        If OpenRecordSet(rstReport, "SELECT * FROM [tblInsightParameters] WHERE 1=2", cnnReportDB, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then

            ' create new record to hold report item

            'Add new record to recordset
            rstReport.AddNew()

            rstReport("Report ID") = strInsightReportItemID
            rstReport("DomainName") = strDomainName

            rstReport("Parameter Name") = strParameterName
            rstReport("Parameter Type") = iParameterType '(one of the enums for date intervals)
            rstReport("Parameter Value") = varParameterValue

            rstReport.Update()

            CloseRecordset(rstReport, True)

        End If

        CloseConnection(cnnReportDB)

    End If

End Sub

Public Sub StoreBuiltinReportItemParamValueInDB(ByVal strDBName As String, ByVal strReportID As String, ByVal strADObjectClassName As String, ByVal strParamName As Object, ByVal iParameterType As Object, ByVal objParamVal As Object)

    Dim cnnReportDB As Object = Nothing
    Dim rstReport As Object = Nothing

    Try

        'First delete the record(s) of parameter that is to be inserted as a precaution duplicity
        DeleteTableRows("[tblBuiltinReportSettings]", strDBName, "[Report ID] = " & Quotes(strReportID) & " AND [Parameter Name] = " & Quotes(strParamName))

        If OpenConnection(cnnReportDB, strDBName) Then

            If OpenRecordSet(rstReport, "SELECT * FROM [tblBuiltinReportSettings] WHERE 1=2", cnnReportDB, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then

                ' create new record to hold parameter value
                'Add new record to recordset
                rstReport.AddNew()

                rstReport("Report ID") = strReportID
                rstReport("Object Name") = strADObjectClassName
                rstReport("Parameter Name") = strParamName
                rstReport("Parameter Type") = iParameterType
                rstReport("Parameter Value") = objParamVal

                rstReport.Update()

                CloseRecordset(rstReport, True)

            End If

            CloseConnection(cnnReportDB)

        End If

    Catch ex As Exception
        ' Exceptions are logged and swallowed, so the caller gets no sign that the write failed.
        WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "StoreBuiltinReportItemParamValueInDB")
    Finally
        'clean up
        CloseRecordset(rstReport, True)
        CloseConnection(cnnReportDB)
        rstReport = Nothing
        cnnReportDB = Nothing
    End Try

End Sub

Public Sub StoreBRItemDefaultFieldsInDB(ByVal strDBName As String, ByVal strReportID As String, ByVal strADObjectClassName As String, ByVal strDefaultFields As String)

    Dim cnnReportDB As Object = Nothing
    Dim rstReportFields As Object = Nothing

    Try

        'First delete the record(s) of default fields for the specified report item
        DeleteTableRows("[tblBuiltinReportFields]", strDBName, "[Report ID] = " & Quotes(strReportID) & " AND [Object Name] = " & Quotes(strADObjectClassName))

        If OpenConnection(cnnReportDB, strDBName) Then

            If OpenRecordSet(rstReportFields, "SELECT * FROM [tblBuiltinReportFields] WHERE 1=2", cnnReportDB, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then

                ' create new record to hold parameter value
                ' default field(s) for the passed report item
                'Add new record to recordset
                rstReportFields.AddNew()

                rstReportFields("Report ID") = strReportID
                rstReportFields("Object Name") = strADObjectClassName
                rstReportFields("Fields Value") = strDefaultFields

                rstReportFields.Update()

                CloseRecordset(rstReportFields, True)

            End If

            CloseConnection(cnnReportDB)

        End If

    Catch ex As Exception
        WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "StoreBRItemDefaultFieldsInDB")
    Finally
        'clean up
        CloseRecordset(rstReportFields, True)
        CloseConnection(cnnReportDB)
        rstReportFields = Nothing
        cnnReportDB = Nothing
    End Try

End Sub

Public Sub GetInsightReportItemParamValueFromDB(ByVal strDatabaseName As String, ByVal strInsightReportItemID As String, ByVal strDomainName As String, ByVal strParameterName As String, ByRef iParameterType As Short, ByRef varParameterValue As Object)

    Dim cnnReportDb As Object
    Dim rstReport As Object

    cnnReportDb = Nothing
    rstReport = Nothing

    ' Reset so callers can test IsNothing for "no row found". iParameterType is left unchanged
    ' when no row matches. Only the first matching row is read.
    varParameterValue = Nothing

    If OpenConnection(cnnReportDb, strDatabaseName) Then

        If OpenRecordSet(rstReport, "SELECT [Parameter Type], [Parameter Value] FROM [tblInsightParameters] WHERE [Report ID] = " & Quotes(strInsightReportItemID) & " AND [DomainName] = " & Quotes(strDomainName) & " AND [Parameter Name] = " & Quotes(strParameterName), cnnReportDb, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then

            If Not (rstReport.EOF) Then
                iParameterType = rstReport("Parameter Type").value
                varParameterValue = rstReport("Parameter Value").value
            End If

            CloseRecordset(rstReport, True)

        End If

        CloseConnection(cnnReportDb)

    End If

End Sub

Public Sub GetBRItemParamValueFromDB(ByVal strDatabaseName As String, ByVal strBuiltinReportItemID As String, ByVal strParameterName As String, ByRef iParameterType As Short, ByRef varParameterValue As Object)

    Dim cnnReportDb As Object
    Dim rstReport As Object

    cnnReportDb = Nothing
    rstReport = Nothing

    ' Same contract as the Insight getter: the value is Nothing when no row matches, and the type
    ' is unchanged.
    varParameterValue = Nothing

    If OpenConnection(cnnReportDb, strDatabaseName) Then

        If OpenRecordSet(rstReport, "SELECT [Parameter Type], [Parameter Value] FROM [tblBuiltinReportSettings] WHERE [Report ID] = " & Quotes(strBuiltinReportItemID) & " AND [Parameter Name] = " & Quotes(strParameterName), cnnReportDb, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
            If Not (rstReport.EOF) Then
                iParameterType = rstReport("Parameter Type").value
                varParameterValue = rstReport("Parameter Value").value
            End If

            CloseRecordset(rstReport, True)

        End If

        CloseConnection(cnnReportDb)

    End If

End Sub


Public Function HasData(ByVal strQuery As String, ByVal strDbFullName As String) As Boolean
    Dim blnHasData As Boolean
    Dim cnnReportDB As Object = Nothing
    Dim rstReport As Object = Nothing
    If OpenConnection(cnnReportDB, strDbFullName) Then
        If OpenRecordSet(rstReport, strQuery, cnnReportDB, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
            ' True only when the query returns at least one row. A connection or open failure also
            ' gives False.
            blnHasData = Not rstReport.EOF
            CloseRecordset(rstReport, True)
        End If
        CloseConnection(cnnReportDB)
    End If
    If cnnReportDB IsNot Nothing Then CloseConnection(cnnReportDB)
    If rstReport IsNot Nothing Then CloseRecordset(rstReport, True)
    Return blnHasData
End Function

''' Purpose : Just calculate and return the date interval...
Public Function GetCalculatedDate(ByVal IntervalType As ActiveDirectoryConstants.DateInterval, ByVal dblInterValue As Double, _
                    ByVal dtDateValue As Date, ByRef dtCalculatedDate As Date) As Boolean
    On Error GoTo Handle_Error

    Dim strIntervalLetter As String = ""
    Dim blnParamsOK As Boolean = False
    ' An unsupported interval returns False and leaves the date at 1/1/1601. Errors such as a
    ' result outside the Date range are logged and also return False.
    dtCalculatedDate = #1/1/1601# : Dim valid As Boolean = True

    'map the interval type to the DateAdd interval letter
    Select Case IntervalType
        Case ActiveDirectoryConstants.DateInterval.DateIntervalDay
            strIntervalLetter = "d"
        Case ActiveDirectoryConstants.DateInterval.DateIntervalMonth
            strIntervalLetter = "m"
        Case ActiveDirectoryConstants.DateInterval.DateIntervalQuarter
            strIntervalLetter = "q"
        Case Else
            valid = False
    End Select

    If valid Then
        ' DateAdd clamps to the last day of the month. For example, month -3 from 31 May 2024
        ' gives 29 February 2024. "q" adds 3 months per unit.
        dtCalculatedDate = DateAdd(strIntervalLetter, CDbl(dblInterValue), CDate(dtDateValue))
        blnParamsOK = True
    End If

Handle_Exit:
    GetCalculatedDate = blnParamsOK
    Exit Function

Handle_Error:
    WriteToLog(Err.Number, Err.Description, "ADManager-mGlob", "GetCalculatedDate")
    blnParamsOK = False
    Resume Handle_Exit

End Function

Public Function GetSQLObjectCountQueryForDateRangeInsightReport(ByVal strReportDatabaseName As String, ByVal strReportTableName As String, ByVal strInsightReportItemID As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal strDateFieldName As String, Optional ByVal strSelectClauseField As String = "[Fully qualified domain name of object]") As String

    Dim strSQL As String
    Dim strSubQuery As String
    Dim strWHERE_Clause As String
    Dim strRptSrcFieldName As String

    strSQL = ""
    strSubQuery = ""
    strWHERE_Clause = ""
    strRptSrcFieldName = ""

    'construct date range WHERE clause to be modified and applied on the
    'populated data WHERE caluses in the RSoP data flow walk
    strWHERE_Clause = GetSQLDateRangeCondition(strReportDatabaseName, strInsightReportItemID, strDomainName, strDateFieldName)

    If Not ISEmpty(strWHERE_Clause) Then

        strSQL = "SELECT COUNT(*) AS CountOfItems FROM "

        ' A blank or whitespace-only field falls back to the default column.
        If Not ISEmpty(Trim(strSelectClauseField)) Then
            'Use a client-supplied select clause field
            strRptSrcFieldName = strSelectClauseField
        Else
            'Use a hard-coded field name
            strRptSrcFieldName = "[Fully qualified domain name of object]"
        End If

        strSubQuery = "(SELECT " & strRptSrcFieldName & " FROM " & strReportTableName & " Where [DomainName] = " & Quotes(strDomainName) & " AND [HostName] = " & Quotes(strHostName)

        If Not (ISEmpty(strWHERE_Clause)) Then
            'Populate the date range WHERE_Clause
            strSubQuery = strSubQuery & " AND (" & strWHERE_Clause & "))"
        Else
            'Close brackets
            strSubQuery = strSubQuery & ")"
        End If

    End If

    ' With no date range, both parts stay empty and the result is "". Otherwise it is: SELECT
    ' COUNT(*) AS CountOfItems FROM (SELECT field FROM table Where [DomainName] = ... AND
    ' [HostName] = ... AND (range)).
    GetSQLObjectCountQueryForDateRangeInsightReport = strSQL & strSubQuery

End Function

''' Purpose : Just construct and return the date range predicate
''' directly appending the date range to the passed WHERE clause
Public Function GetSQLDateRangeCondition(ByRef strReportDatabaseName As String, ByRef strInsightReportItemID As String, ByRef strDomainName As String, ByRef strDateFieldName As String) As String

    Dim strDateCondition As String
    Dim varDateValue As Object = Nothing

    Dim iParamType As Short

    strDateCondition = String.Empty

    'Retrieve the compare date ("From" and "To") values
    GetInsightReportItemParamValueFromDB(strReportDatabaseName, strInsightReportItemID, strDomainName, "From", iParamType, varDateValue)

    ' "To" is only read when "From" exists. A lone "To" gives an empty condition, and the count
    ' query then comes back empty.
    If Not IsNothing(varDateValue) Then

        'Since we have something for [from] date apply it to date specific field
        strDateCondition = GetSQLDateFieldCondition(strDateFieldName, ">=", varDateValue)

        ' This reuses varDateValue. The getter resets it to Nothing first, so a missing "To" row
        ' never reuses the "From" value.
        GetInsightReportItemParamValueFromDB(strReportDatabaseName, strInsightReportItemID, strDomainName, "To", iParamType, varDateValue)
        'Check whether we have any value input by the user for "To" date value
        If Not IsNothing(varDateValue) Then

            'Make an "&" add-on to append to the current date range partition
            strDateCondition = strDateCondition & " AND " & GetSQLDateFieldCondition(strDateFieldName, "<=", varDateValue)

        End If
    End If

    GetSQLDateRangeCondition = strDateCondition

End Function

''' Purpose : To add report ID of the passed report item to the
'''           array that will be used as a parameter in building
'''           Data UI of the operation parent report
Public Function AddReportIDToArray(ByVal strPrimaryReportID As String, ByRef varListofReportIDsCollectedSoFar As Object) As Boolean

    On Error GoTo Handle_Error

    Dim blnSuccess As Boolean = False
    Dim iUBound As Short

    ' Nothing starts a new one-element array. A value that is not an array returns False and is
    ' left untouched. Duplicates are not checked here, so call IsReportIDPresentInArray first.
    If Not (IsNothing(varListofReportIDsCollectedSoFar)) Then
        If IsArray(varListofReportIDsCollectedSoFar) Then

            ' The bound is a Short, so growing past 32767 raises an overflow. The handler then
            ' returns False.
            iUBound = UBound(varListofReportIDsCollectedSoFar)
            iUBound = iUBound + 1
            ' ReDim Preserve copies the array on every call.
            ReDim Preserve varListofReportIDsCollectedSoFar(0 To iUBound)
            varListofReportIDsCollectedSoFar(iUBound) = strPrimaryReportID

            blnSuccess = True

        End If
    Else

        'Init the array with the passed report ID record
        ReDim varListofReportIDsCollectedSoFar(0)
        varListofReportIDsCollectedSoFar(0) = strPrimaryReportID

        blnSuccess = True

    End If

Handle_Exit:
    AddReportIDToArray = blnSuccess
    Exit Function

Handle_Error:
    WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "AddReportIDToArray")
    blnSuccess = False
    Resume Handle_Exit

End Function

''' Purpose : To check if the passed report ID is already present in the
'''           array that will be used as a parameter in building
'''           Data UI of the operation parent report
Public Function IsReportIDPresentInArray(ByVal strPrimaryReportID As String, ByRef varListofReportIDsCollectedSoFar As Object) As Boolean

    On Error GoTo Handle_Error

    Dim blnPresent As Boolean = False
    Dim iCounter As Short

    ' An array of Nothing or a non-array returns False without looping.
    If Not (IsNothing(varListofReportIDsCollectedSoFar)) And IsArray(varListofReportIDsCollectedSoFar) Then

        For iCounter = 0 To UBound(varListofReportIDsCollectedSoFar)

            If varListofReportIDsCollectedSoFar(iCounter) = strPrimaryReportID Then
                'Yes, report ID is already retrieved from database and part of result set
                'so we just need to bypass this row of record
                blnPresent = True
                Exit For
            End If

        Next

    End If

Handle_Exit:
    IsReportIDPresentInArray = blnPresent
    Exit Function

Handle_Error:
    WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "IsReportIDPresentInArray")
    blnPresent = False
    Resume Handle_Exit

End Function

''' Purpose : To add table alias name to each of the comma-separated field name contained in the
'''           string being passed, and return the transformed field names
Public Function GetFieldsWithTableAliasName(ByVal strSourceFieldsList As String, ByVal strTableAliasName As String) As String
    On Error GoTo ProcError
    Dim iCounter, iUb As Short
    Dim arrFlds() As String = Nothing
    Dim strQFields As String = ""

    If Not ISEmpty(strSourceFieldsList) And Not ISEmpty(strTableAliasName) Then
        arrFlds = Split(strSourceFieldsList, ",")
        If Not IsNothing(arrFlds) Then
            iUb = UBound(arrFlds)

            For iCounter = 0 To iUb
                ' Items are not trimmed, so any spaces after commas end up between the alias dot
                ' and the name. For example "[A],[B]" with "t" gives "t.[A],t.[B]". An empty list
                ' or empty alias gives "".
                strQFields = strQFields & strTableAliasName & "." & arrFlds(iCounter)
                If iCounter < iUb Then strQFields = strQFields & ","
            Next

        End If

    End If

ExitFn:
    If Not IsNothing(arrFlds) Then arrFlds = Nothing
    GetFieldsWithTableAliasName = strQFields
    Exit Function
ProcError:
    WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetFieldsWithTableAliasName")
    strQFields = String.Empty
    Resume ExitFn
End Function

''' Purpose : To insert the passed field, qualified with the table alias name if any, at the
'''           specified zero-based position of the comma-separated field list, and return the new list
Public Function InsertFieldAt(ByVal strFieldName As String, ByVal strTableAliasName As String, ByVal iZeroBasedIndex As Short, ByVal strSourceFieldsList As String) As String
    On Error GoTo ProcError
    Dim iCounter, iUb, iUB1Based As Short
    Dim arrFlds() As String = Nothing
    Dim strQFields As String = ""

    If Not ISEmpty(strSourceFieldsList) And Not ISEmpty(strFieldName) Then
        arrFlds = Split(strSourceFieldsList, ",")
        If Not IsNothing(arrFlds) Then
            iUb = UBound(arrFlds)
            iUB1Based = iUb + 1

            ' Valid positions run from 0 to the item count. Using the count appends the field at
            ' the end. Any other index returns "", not the original list.
            If iZeroBasedIndex >= 0 And iZeroBasedIndex <= iUB1Based Then

                If iZeroBasedIndex > 0 Then

                    For iCounter = 0 To CShort(iZeroBasedIndex - 1)
                        strQFields = strQFields & arrFlds(iCounter)
                        strQFields = strQFields & ","
                    Next
                End If

                'Add the desired field at the specified zero-based index
                If Not ISEmpty(strTableAliasName) Then
                    ' The field is wrapped in brackets here, so pass it unbracketed. Existing
                    ' items are copied as they are, with no alias added. For example
                    ' "[A],[B],[C]", "X", "t", 1 gives "[A],t.[X],[B],[C]".
                    strQFields = strQFields & strTableAliasName & ".[" & strFieldName & "]"
                Else
                    strQFields = strQFields & "[" & strFieldName & "]"
                End If

                'Then add the rest of the list
                If iZeroBasedIndex <= iUB1Based - 1 Then
                    strQFields = strQFields & ","

                    For iCounter = iZeroBasedIndex To CShort(iUB1Based - 1)
                        strQFields = strQFields & arrFlds(iCounter)

                        If iCounter < CShort(iUB1Based - 1) Then
                            strQFields = strQFields & ","
                        End If
                    Next

                End If


            End If

        End If

    End If

ExitFn:
    If Not IsNothing(arrFlds) Then arrFlds = Nothing
    InsertFieldAt = strQFields
    Exit Function
ProcError:
    WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "InsertFieldAt")
    strQFields = String.Empty
    Resume ExitFn
End Function

End Module
End Namespace
