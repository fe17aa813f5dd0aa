Namespace ARKADCollectionCOM.Support
    ''' <summary>
    ''' Builds two-column key/value DataTables from dictionaries, returning Nothing when the
    ''' conversion fails.
    ''' </summary>
    Public Module mIDictionaryExtensions

#Region "Methods - Public - ToDatatable"

        ''**********************************************************************
        ''' <summary>
        ''' Converts a generic IDictionary(Of T, T) to a DataTable.
        ''' </summary>
        ''' <param name="sender">The <see cref="IDictionary"></see>
        ''' to convert to a <see cref="DataTable"></see>.
        ''' </param>
        ''' <param name="ColumnNames">A string array designating the column
        ''' names of the <see cref="datatable"></see>.</param>
        ''' <returns>
        ''' A <see cref="DataTable"></see> containing the Keys and Values of the 
        ''' <see cref="IDictionary"></see>.
        ''' </returns>
        ''**********************************************************************
        <DebuggerStepThrough()> _
        Public Function ToDatatable(ByVal sender As IDictionary, _
            Optional ByVal ColumnNames As String() = Nothing) As DataTable

            ' A Nothing table name falls back to the default table name.
            Return ConvertToDataTable(sender, Nothing, ColumnNames)

        End Function  'ToDatatable

        ''**********************************************************************
        ''' <summary>
        ''' Converts a generic IDictionary(Of T, T) to a DataTable.
        ''' </summary>
        ''' <param name="sender">The <see cref="IDictionary"></see>
        ''' to convert to a <see cref="DataTable"></see>.
        ''' </param>
        ''' <param name="TableName">A string designating the name of the
        ''' <see cref="datatable"></see></param>
        ''' <param name="ColumnNames">A string array designating the column
        ''' names of the <see cref="datatable"></see>.</param>
        ''' <returns>
        ''' A <see cref="DataTable"></see> containing the Keys and Values of the 
        ''' <see cref="IDictionary"></see>.
        ''' </returns>
        ''**********************************************************************
        <DebuggerStepThrough()> _
        Public Function ToDatatable(ByVal sender As IDictionary, _
            ByVal TableName As String, _
            Optional ByVal ColumnNames As String() = Nothing) As DataTable

            Return ConvertToDataTable(sender, TableName, ColumnNames)

        End Function  'ToDatatable

#End Region

#Region "Methods - Private - ConvertToDataTable"

        ''**********************************************************************
        ''' <summary>
        ''' Converts a generic IDictionary(Of T, T) to a DataTable.
        ''' </summary>
        ''' <param name="dictionary">The <see cref="IDictionary"></see> 
        ''' to convert to a <see cref="DataTable"></see>.</param>
        ''' <param name="tableName">The name of the 
        ''' <see cref="DataTable"></see></param>
        ''' <param name="columnNames">The name of the 
        ''' <see cref="DataTable"></see>'s columns.</param>
        ''' <returns>
        ''' A <see cref="DataTable"></see> containing the Keys and Values of the 
        ''' <see cref="IDictionary"></see>.
        ''' </returns>
        ''**********************************************************************
        Private Function ConvertToDataTable(ByVal dictionary As IDictionary, _
            ByVal tableName As String, _
            ByVal columnNames As String()) As DataTable

            Dim table As New DataTable

            ' Both Nothing and an empty name compare equal to "" in Visual Basic, so either gives
            ' the table the name "MyDict".
            table.TableName = CStr(IIf(tableName = "", "MyDict", tableName))

            Try

                Dim dictType As Type = dictionary.GetType()

                ' A caller-supplied array replaces the defaults. With fewer than two names, the
                ' column setup throws, which yields Nothing.
                Dim names As String() = New String(1) {}

                If columnNames IsNot Nothing Then
                    names = columnNames
                Else
                    names(0) = "Key"
                    names(1) = "Value"
                End If

                'Hashtable
                If dictType Is GetType(Hashtable) Then
                    ' Hashtable keys and values are untyped, so both columns are declared as
                    ' String.
                    With table.Columns
                        .AddRange(New DataColumn() { _
                            New DataColumn(names(0), System.Type.GetType("System.String")), _
                            New DataColumn(names(1), System.Type.GetType("System.String"))})
                    End With

                    Dim entry As DictionaryEntry
                    Dim enumerator As IDictionaryEnumerator = dictionary.GetEnumerator()

                    While enumerator.MoveNext()
                        entry = CType(enumerator.Current, DictionaryEntry)
                        table.Rows.Add(New Object() {entry.Key, entry.Value})
                    End While
                    'NOT hashtable
                Else

                    ' A non-generic dictionary other than Hashtable has no generic arguments, so
                    ' indexing here throws and the caller gets Nothing.
                    Dim genericArgs As Type() = dictionary.GetType().GetGenericArguments()
                    Dim keyType As Type = genericArgs(0)
                    Dim valueType As Type = genericArgs(1)

                    ' Any value type implementing IList counts as a list, and its first generic
                    ' argument becomes the value column type. An array value has no generic
                    ' arguments, so this index throws and the result is Nothing.
                    Dim isList As Boolean = valueType.GetInterface(GetType(IList).Name) IsNot Nothing
                    If isList Then valueType = valueType.UnderlyingSystemType.GetGenericArguments()(0)

                    With table.Columns
                        .AddRange(New DataColumn() { _
                            New DataColumn(names(0), keyType), _
                            New DataColumn(names(1), valueType)})
                    End With

                    If isList Then
                        Dim enumerator As IDictionaryEnumerator = dictionary.GetEnumerator()
                        Dim listEntry As DictionaryEntry
                        Dim item As Object
                        While enumerator.MoveNext()
                            listEntry = CType(enumerator.Current, DictionaryEntry)
                            ' Each list item becomes its own row under the same key. A key whose
                            ' list is empty adds no row, and a Nothing list throws.
                            For Each item In CType(listEntry.Value, IEnumerable)
                                table.Rows.Add(New Object() {listEntry.Key, item})
                            Next
                        End While
                    Else
                        Dim enumerator As IDictionaryEnumerator = dictionary.GetEnumerator()
                        Dim entry As DictionaryEntry
                        While enumerator.MoveNext()
                            entry = CType(enumerator.Current, DictionaryEntry)
                            table.Rows.Add(New Object() {entry.Key, entry.Value})
                        End While
                    End If


                End If

            Catch ex As Exception
                ' Any failure, including a Nothing dictionary, discards the partly filled table,
                ' so callers get Nothing instead of an exception.
                If table IsNot Nothing Then table.Dispose()
                table = Nothing
            End Try

            Return table

        End Function  'ConvertToDataTable

#End Region

    End Module
End Namespace
