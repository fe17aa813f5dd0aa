Imports ARKADCollectionCOM
Imports System.DirectoryServices
Imports System.Text
Imports System.Data
Imports System.Windows.Forms

Imports System.Data.OleDb
Imports System.Management.Automation
Imports System.Collections.ObjectModel
Imports ARKADCollectionCOM.Support.Common
Imports ARKADCollectionCOM.Support.DataUtilities


Namespace Schema
Public Class DynamicPropertyValueCollector
	Implements ARKADCollectionCOM.Support.Common.IConnectionProperies

#Region " Private Member Variables "

	Private strDCName As String
	Private strDomainName As String
	Private strUSerName As String
	Private strPassword As String
	Private strReportName As String
	Private strDatabasePath As String
	Private strModuleName As String = "ARKADDataCOM-DynamicPropertyValueCollector"
	Private strEnumerationDBPath As String
	Private strReportTableName As String
	Private strAttributeInfo As String
	Private strLDAPClassName As String
	Private strTemporaryDBPath As String
	Private strUniqueReportID As String
	Private m_AttributeInfo As Dictionary(Of String, Support.AttributeInfo) = Nothing

	Private WithEvents objStatusUpdater As Support.StatusUpdater = Nothing
	Private mCancelledByUser As Boolean
	Private mIsCompleted As Boolean
#End Region

#Region " Properties Definitions "

	Public Property DataBasePath() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.DataBasePath
		Get
			Return strDatabasePath
		End Get
		Set(ByVal value As String)
			strDatabasePath = value
		End Set
	End Property

	' The Hostname of the DC that will be bound to while collecting data
	Public Property DCName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.DCName
		Get
			Return strDCName
		End Get
		Set(ByVal value As String)
			strDCName = value
		End Set
	End Property

	Public Property DomainName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.DomainName
		Get
			Return strDomainName
		End Get
		Set(ByVal value As String)
			strDomainName = value
		End Set
	End Property

	Public Property PassWord() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.PassWord
		Get
			Return strPassword
		End Get
		Set(ByVal value As String)
			strPassword = value
		End Set
	End Property

	Public Property ReportName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.ReportName
		Get
			Return strReportName
		End Get
		Set(ByVal value As String)
			strReportName = value
		End Set
	End Property

	Public Property UserName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.UserName
		Get
			Return strUSerName
		End Get
		Set(ByVal value As String)
			strUSerName = value
		End Set
	End Property

	Public Property EnumDBPath() As String
		Get
			Return strEnumerationDBPath
		End Get
		Set(ByVal value As String)
			strEnumerationDBPath = value
		End Set
	End Property

	Public Property ReportTableName() As String
		Get
			Return strReportTableName
		End Get
		Set(ByVal value As String)
			strReportTableName = value
		End Set
	End Property

	Public Property TableAttributeInfo() As String
		Get
			Return strAttributeInfo
		End Get
		Set(ByVal value As String)
			strAttributeInfo = value
		End Set
	End Property

	Public Property ObjectClassLDAPName() As String
		Get
			Return strLDAPClassName
		End Get
		Set(ByVal value As String)
			strLDAPClassName = value
		End Set
	End Property

	Public Property TemporaryDBPath() As String
		Get
			Return strTemporaryDBPath
		End Get
		Set(ByVal value As String)
			strTemporaryDBPath = value
		End Set
	End Property

	Public Property UniqueID() As String
		Get
			Return strUniqueReportID
		End Get
		Set(ByVal Value As String)
			strUniqueReportID = Value
		End Set
	End Property
#End Region

#Region " Public Sub New Procedures "
	''' <summary>
	''' To initialize the Attribute Info Class
	''' </summary>
	''' <param name="AttributeInfo">hash table</param>
	''' <remarks>
	''' The class is used to store the ADsPath of the attribute and its internals value.
	''' ResultComparer methods(In AttributeResultParser) uses these results to prepare the final report.
	''' </remarks>
	Public Sub New(ByVal AttributeInfo As Dictionary(Of String, ARKADCollectionCOM.Support.AttributeInfo))
		' The keys are the attribute names requested from the directory, and each value's
		' CommonName names a dataset table and its column. The dictionary is kept by reference.
		m_AttributeInfo = AttributeInfo
	End Sub
#End Region

#Region " Public Methods "

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Displays Status bar and Calls the function that generates the report to the file.
	''     This function is to be used inside of a thread.
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''' <summary>
	''' Show statusbar and Call PrepareReport function. This Function is supposed to run in a new thread
	''' </summary>
	''' <param name="IsScheduleMode">True to run in synchronous (scheduler) mode</param>
	''' <remarks>
	''' run in a new thread
	''' </remarks>
	Sub CollectData(ByVal IsScheduleMode As Boolean) Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.CollectData
		Dim StatusUpdaterInfo As New Support.StatusUpdaterInfo
		StatusUpdaterInfo.DataCollectorObject = Me
		' The dialog calls back by this name, so renaming PrepareReport breaks collection.
		' IsScheduleMode is passed on as the dialog's synchronous mode.
		StatusUpdaterInfo.CallBackProcedureName = "PrepareReport"
		StatusUpdaterInfo.StatusUpdaterType = Support.Common.StatusUpdaterTypeEnum.MarqueeBar
		StatusUpdaterInfo.IsCancelButtonNeeded = True
		StatusUpdaterInfo.ISSynchronousMode = IsScheduleMode

		objStatusUpdater = New Support.StatusUpdater
		objStatusUpdater.StatusUpdaterInfo = StatusUpdaterInfo
		objStatusUpdater.ShowDialog()
	End Sub

	Public Sub PrepareReport()
		Dim cn As Object = Nothing
		Dim rssource As Object = Nothing

		'## Collecting all enumerated objects of the class from the database.
		Try
			Dim attributeList As List(Of String) = New List(Of String)(Me.m_AttributeInfo.Keys)

			Dim propertiesToLoad() As String = CType(ARKADCollectionCOM.Support.Common.GetDesiredCollection(attributeList, ARKADCollectionCOM.Support.Common.CollectionTypeEnum.AllProperties), String())

			' For the domain class, the enumeration table is replaced with one record for the
			' domain itself. That record is written with this DC as HostName and domainDNS as
			' ClassName, so the filter below finds it.
			If String.Compare(strLDAPClassName, "domainDNS", True) = 0 Then
				If Not PerformDatabaseAdjustmentForDomainClass() Then
					WriteToLog(0, "Temporary database for domain is not filled with data", strModuleName, "PrepareReport")
					Exit Sub
				End If
			End If

			Dim tblds As New DataSet()

			SetUpDataSetAsPerUserDefinedAttributeList(tblds)

			Dim strSql As String = ("[ClassName]=" & Quotes(strLDAPClassName) & Space(1) & "And [HostName]=" & Quotes(strDCName))
			' The count only decides whether the loop runs. The same filter becomes the WHERE
			' clause of the query below.
			Dim intCount As Integer = GetRecordCount("tblADEnum", strEnumerationDBPath, strSql)

			If intCount > 0 Then
				objStatusUpdater.ReportProgress("Enumerating directory structure. Please wait...", "", 0)

				If OpenConnection(cn, strEnumerationDBPath) Then
					Dim strGetReportObjects As String = ("Select * from tblADEnum Where " & strSql)

					If OpenRecordSet(rssource, strGetReportObjects, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseServer) Then
						Dim objAttributeParser As New Support.AttributeResultParser(Me.m_AttributeInfo)

						Do While Not rssource.Eof
							' The flag is checked once per object, so the object in progress
							' finishes before the loop stops. Rows collected so far still go to
							' the report.
							If Me.mCancelledByUser Then
								Exit Do
							End If

							Dim eachParentADsPath As String = rssource("ADsPath").Value
							Dim eachParentFQDN As String = rssource("Name").Value

							objStatusUpdater.ReportProgress("Collecting 'Dynamic Attributes' report for " & Quotes(UCase(strDomainName)), "Processing " & eachParentFQDN, 0)

							Dim dirObj As DirectoryEntry
							If OpenDirectoryEntryObject(eachParentADsPath, strUSerName, strPassword, AuthenticationTypes.Secure, dirObj) Then
								Try
								Dim attributesAndValuesFromProperty As Dictionary(Of String, Object) = Nothing
								' The last argument is True only for foreignSecurityPrincipal
								' objects.
								Dim fqdString As String = DirectoryServiceUtilities.GetFQDN(eachParentADsPath, strUSerName, strPassword, (String.Compare(strLDAPClassName, "foreignSecurityPrincipal", True) = 0))

								' A failed RefreshCache is only logged. The object still goes
								' through GetPropertyResultsForDirectoryEntry below.
								Try
									dirObj.RefreshCache(propertiesToLoad)
								Catch ex As System.Runtime.InteropServices.COMException
									WriteToLog(Err.Number, "Runtime.InteropServices.COMException on object name - " & eachParentFQDN & Space(1) & ex.Message, Me.strModuleName, "PrepareReport")
								Catch ex As Exception
									WriteToLog(Err.Number, "On object name - " & eachParentFQDN & Space(1) & ex.Message, Me.strModuleName, "PrepareReport")
								End Try

								'## Getting the contents of the property collection
								If DirectoryServiceUtilities.GetPropertyResultsForDirectoryEntry(dirObj, propertiesToLoad, attributesAndValuesFromProperty, True) Then
									'## Populating the dataset from the attribute result contents
									If attributesAndValuesFromProperty IsNot Nothing Then
										Dim rsltDictionary As Dictionary(Of String, Object) = objAttributeParser.Parse(attributesAndValuesFromProperty, True)
										FillDataSetWithAttributeDetails(tblds, rsltDictionary, eachParentFQDN, fqdString)
									End If
								End If
								Finally
									dirObj.Dispose()
								End Try
							End If
							rssource.MoveNext()
						Loop
					End If
				End If
			End If

			Cursor.Current = Cursors.WaitCursor
			' Consolidation runs even after a cancel or when no object matched, using whatever
			' rows exist. D marks completion and C a cancel. When consolidation returns False, no
			' status is recorded here.
			If ConsolidateToSingleTable(tblds) Then
				If Not Me.mCancelledByUser Then
					SetReportCollectionStatus(strDomainName, strDCName, strUniqueReportID, strReportName, strDatabasePath, "D")
				Else
					SetReportCollectionStatus(strDomainName, strDCName, strUniqueReportID, strReportName, strDatabasePath, "C")
				End If
				tblds.Dispose()
			End If
			Cursor.Current = Cursors.Default

		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "PrepareReport")
			' Only exceptions reaching this handler record status E.
			SetReportCollectionStatus(strDomainName, strDCName, strUniqueReportID, strReportName, strDatabasePath, "E")
		Finally
			CloseConnection(cn)
			CloseRecordset(rssource, True)
			If objStatusUpdater IsNot Nothing Then
				objStatusUpdater.CloseDialog()
			End If
			Cursor.Current = Cursors.Default
		End Try
	End Sub
#End Region

#Region "Private Methods"

	''' <summary>
	''' To Perform Database Table Modification for Report on Domain
	''' </summary>
	''' <returns>Boolean for True-Success, False-Failed</returns>
	''' <remarks>
	''' Refills the enumeration table with a single record for the domain object
	''' </remarks>
	Private Function PerformDatabaseAdjustmentForDomainClass() As Boolean
		Dim blnSuccess As Boolean
		Dim cn = Nothing
		Dim rsObject = Nothing

		Try

			Dim strFileAbsousedPath As String
			Dim objRootDSE As Object

			Dim dsRoot As DirectoryEntry

			If ADSchemaAttributeManager.GetDefaultNamingContext(strDCName, strUSerName, strPassword, strFileAbsousedPath, objRootDSE) Then
				Dim ParentDomainFQDN As String

				' If the naming-context entry cannot be opened, ParentDomainFQDN stays Nothing
				' and the record is written without a name.
				If OpenDirectoryEntryObject(strFileAbsousedPath, strUSerName, strPassword, AuthenticationTypes.Secure, dsRoot) Then
					Using dsRoot
						DirectoryServiceUtilities.GetPropertyResultsForDirectoryEntry(dsRoot, New String() {"name"}, ParentDomainFQDN, False)
					End Using
				End If

				' The enumeration table is cleared only after the naming context was found, so an
				' earlier failure leaves it unchanged.
				Zap("tblADEnum", strEnumerationDBPath, "")

				If OpenConnection(cn, strEnumerationDBPath) Then
					If OpenRecordSet(rsObject, "Select * from tblADEnum where 1=2", cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseServer) Then
						rsObject.AddNew()
						rsObject("HostName") = strDCName
						rsObject("Name") = ParentDomainFQDN
						rsObject("ADsPath") = strFileAbsousedPath
						rsObject("ClassName") = "domainDNS"
						rsObject.Update()
						' Success means one domain record was written. On False, PrepareReport
						' exits without building a report or recording a status.
						blnSuccess = True
					End If
				End If
			End If
		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "PerformDatabaseAdjustmentForDomainClass")
		Finally
			CloseRecordset(rsObject, True)
			CloseConnection(cn)
		End Try
		Return blnSuccess
	End Function

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     This function queries the dataset of all vales of dynmaic attributes  and populates the
	''     contents into the reporttable.
	'' 	   @param ds dataset containing the dynamic attributes
	''     If only one table (Dynamic attribute) exists in dataset , query it to final single Table 
	''     Else, all tables are populated with common attribute, can be used to join tables to make the
	''     single table
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Function ConsolidateToSingleTable(ByVal ds As DataSet) As Boolean
		Dim blnSuccess As Boolean
		Dim cn = Nothing
		Dim rsObject = Nothing

		' Get the previously created tables' names,{Table_Name,Attr_Name(without tbl)}
		Dim collectionofTableNames As New Dictionary(Of String, String)

		' Common attribute in each dataset-table to join on
		Dim strCommonAttribute As String = "Fully qualified domain name of object"

		Try
			' Disable cancel while storing to database
			objStatusUpdater.EnableCancelButton(False)
			' Append each dataset table to their respective table in database
			objStatusUpdater.ReportProgress("Performing Database Operations ...", "Storing dynamic attributes to database...", 0)
			'## Name of table in database containing all the dynamic attributes along with commoantibute commonAttribute
			StoreToDatabaseFromDataset(ds, collectionofTableNames, strCommonAttribute)

			objStatusUpdater.ReportProgress("Preparing to consolidate ...", "Gathering dynamic attributes...", 0)

			Dim strLastTable As String

			' Join all the tables and extract their values to a final table
			If collectionofTableNames.Count > 1 Then
				Dim tbNameInDB As String
				Dim intI As Integer
				Dim tempStartTime As DateTime = DateTime.Now

				'## last table to be consolidated as a common table
				'## First table

				For Each kvp As KeyValuePair(Of String, String) In collectionofTableNames
					' Joins run as a chain. With four attribute tables A, B, C and D, pass 1 joins
					' A and B into TemptblDynamic1 and pass 2 is skipped. Pass 3 joins
					' TemptblDynamic1 and C into TemptblDynamic3. Pass 4 joins TemptblDynamic3 and
					' D into TemptblDynamic4, which becomes the last table.
					intI += 1
					If intI = 2 Then	' Second table is skipped because it is already joined in the first pass
						Continue For
					End If
					tbNameInDB = "TemptblDynamic" & intI.ToString()

					' Dim without an initializer inside a loop keeps its value between passes in
					' VB, so from the third pass on this still holds the temporary table built by
					' the previous pass. Adding "= Nothing" here would break the chain of joins.
					Dim strFirstTable As String
					Dim secondTable As String
					Dim secondTableValue As String

					If intI = 1 Then
						' Keys(0) and Keys(1) enumerate the same dictionary as the For Each, so
						' they name the tables the loop counts as first and second.
						strFirstTable = collectionofTableNames.Keys(0)
						'## Below statements assign secondTable to first dynamic attribute
						secondTable = collectionofTableNames.Keys(1)
						secondTableValue = collectionofTableNames.Values(1)
					Else
						secondTable = kvp.Key
						secondTableValue = kvp.Value
					End If

					' CASE: First time, both tables are base tables from database, FURTHER not
					' strFirstTable contains previously built Temporary table for joins
					Dim strJoinStatement As String = GetJoinStateMents(strFirstTable, secondTable, secondTableValue, strCommonAttribute, strTemporaryDBPath, tbNameInDB, strDCName, strDomainName)

					Dim strTemptblDynamic = ("SELECT " & strJoinStatement)

					ExecuteSQLCommand(CurrentPath(strTemporaryDBPath), strTemptblDynamic, True)

					' Create Index on fqdn of object
					Dim strIndexOfTemp = ("Create Index " & GetBoundedWord("IDX_" & tbNameInDB, Nothing) & Space(1) & "on " & GetBoundedWord(tbNameInDB, Nothing) & Space(1) & "(" & GetBoundedWord(strCommonAttribute, Nothing) & ")")
					ExecuteSQLCommand(CurrentPath(strTemporaryDBPath), strIndexOfTemp, True)

					' Update the progress dialog
					Dim itempProgress As String = Percentage(collectionofTableNames.Count, intI).ToString() & Space(1) & "% completed"
					objStatusUpdater.ReportProgress("Consolidating dynamic attributes ...", itempProgress, 0)

					' All the further joins to be between temporary table and next inputTable
					strFirstTable = tbNameInDB

				Next
				strLastTable = tbNameInDB '## name of last table 
			ElseIf collectionofTableNames.Count = 1 Then
				' With one attribute table no join is needed, and its base table is copied to the
				' report as it is.
				strLastTable = collectionofTableNames.Keys(0) ' then First datatable is final 
			End If

			' Prepare final report table
			Dim strSelectQuery As String = ("SELECT" & _
							 Space(1) & GetBoundedWord(strLastTable, Nothing) & ".*" & _
							"INTO" & Space(1) & _
							GetBoundedWord(strReportTableName, Nothing) & _
							Space(1) & "IN" & Space(1) & Quotes(strDatabasePath) & _
							Space(1) & "FROM" & Space(1) & _
							GetBoundedWord(strLastTable, Nothing))

			objStatusUpdater.ReportProgress("Preparing final report...", "Please Wait...", 0)

			' Copy all tables from query result into final report table
			ExecuteSQLCommand(CurrentPath(strTemporaryDBPath), strSelectQuery, True)

			blnSuccess = True

		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "ConsolidateToSingleTable")
			blnSuccess = False
		Finally
			CloseConnection(cn)
			CloseRecordset(rsObject, True)
			' ## Delete the temporary data base
			If IO.File.Exists(strTemporaryDBPath) Then
				Kill(strTemporaryDBPath)
			End If
		End Try
		Return blnSuccess
	End Function

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Function takes dataset of all dynamic attributes as input, stores all tables with columns and 
	''     values to temporary Database
	'' 	   @param data DataSet, foreach table has dynamic attribute
	'' 	   @param attributes Dictionary, to return all table names and their attribute column name
	'' 	   @param commonAttribute String, Common attribute to be present in each table
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Sub StoreToDatabaseFromDataset(ByVal data As DataSet, ByRef attributes As Dictionary(Of String, String), ByVal commonAttribute As String)
		Dim cn = Nothing, rs = Nothing

		Try
			If OpenConnection(cn, strTemporaryDBPath) Then
				' This replaces the caller's dictionary. If the connection does not open, the
				' caller keeps its own empty dictionary and no table is consolidated.
				attributes = New Dictionary(Of String, String)
				Dim tableColumns As String
				Dim strAddQuery As String
				' Populate each table from dataset to access database 
				For Each dt As DataTable In data.Tables
					Dim tableName_Out As String
					tableName_Out = dt.TableName
					tableColumns = DetachDataTablePrefix(tableName_Out)
					attributes.Add(tableName_Out, tableColumns)
					' Where 1=2 returns no rows, so the recordset only supplies the schema for
					' AddNew. The table must already exist in the temporary database.
					strAddQuery = ("Select * from " & "[" & tableName_Out & "]" & " Where 1=2")

					If OpenRecordSet(rs, strAddQuery, cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseServer) Then
						' Get Each row to be appended after adding new
						For Each row As DataRow In dt.Rows
							Try
								rs.AddNew()
								rs("HostName") = row("HostName")
								rs("DomainName") = row("DomainName")
								rs("Object Name") = row("Object Name")
								rs("Fully qualified domain name of object") = row("Fully qualified domain name of object")
								rs(tableColumns) = row(tableColumns)
								rs.Update()
							Catch ex As Runtime.InteropServices.COMException
								WriteToLog(Err.Number, "InteropServices.COMException in Db additon of attribute -" & tableColumns & ex.Message, strModuleName, "StoreToDatabaseFromDataset")
							End Try
						Next
						CloseRecordset(rs, True)
					End If
					' Create Index on fqdn of object
					Dim strIndex As String = "CREATE INDEX " & GetBoundedWord("IDX_" & tableName_Out, Nothing) & Space(1) & "on " & GetBoundedWord(tableName_Out, Nothing) & Space(1) & "(" & GetBoundedWord(commonAttribute, Nothing) & ")"
					cn.execute(strIndex, , 128)
				Next
				' close recordset here for safety reasons for better operation control
				If (rs IsNot Nothing) Then
					CloseRecordset(rs, True)
				End If
			End If
		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "StoreToDatabaseFromDataset")
			Throw
		Finally
			CloseConnection(cn)
			CloseRecordset(rs, True)
		End Try
	End Sub

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Returns Join statement to join first and second table with a commonAttribute
	''     Table1.* & Table2.Attribute & Table1.CommonProperty = Table2.CommonProperty
	'' 	   @param firstTable String , First Table in Query
	'' 	   @param secondTable String , Second Table in Query
	'' 	   @param secondTableAttribute String , Column Name of second table
	'' 	   @param commonAttribute String , Common attribute to join both tables
	'' 	   @param dbPath String , Path for temporary database
	'' 	   @param finalTable String , Table to be placed in database
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Function GetJoinStateMents(ByVal firstTable As String, ByVal secondTable As String, ByVal secondTableAttribute As String, ByVal commonAttribute As String, ByVal dbPath As String, ByVal finalTable As String, ByVal strHostName As String, ByVal strDomainName As String) As String
		Try
			Dim columns1 As New StringBuilder
			Dim columns As New StringBuilder

			columns.Append(GetBoundedWord(firstTable, Nothing)) : columns.Append(",")
			columns1.Append(GetBoundedWord(firstTable, Nothing)) : columns1.Append(".*") : columns1.Append(",")
			columns1.Append(GetBoundedWord(secondTable, Nothing)) : columns1.Append(".") : columns1.Append(GetBoundedWord(secondTableAttribute, Nothing))
			columns.Append(GetBoundedWord(secondTable, Nothing))

			' The caller prepends SELECT. For tables tblA and tblB with attribute B, the text
			' reads "[tblA].*,[tblB].[B] INTO [final] IN dbPath FROM [tblA],[tblB] WHERE
			' [tblA].[fqdn column]=[tblB].[fqdn column]".
			Dim strFromStatementAndColumns = (columns1.ToString & Space(1) & _
							 "INTO [" & finalTable & "]" & _
							 Space(1) & "IN" & Space(1) & Quotes(dbPath) & _
							 Space(1) & "FROM" & Space(1) & columns.ToString)

			Dim joinCondition As String = String.Empty

			' The WHERE condition makes this an inner join on the FQDN column, so an object
			' missing from either table is dropped. Multi-valued attributes multiply rows: 2
			' values in one table and 3 in the other give 6 rows for that object.
			joinCondition = (GetBoundedWord(firstTable, Nothing) & "." & _
					   GetBoundedWord(commonAttribute, Nothing) & "=" & _
					   GetBoundedWord(secondTable, Nothing) & "." & _
					   GetBoundedWord(commonAttribute, Nothing))

			strFromStatementAndColumns = (strFromStatementAndColumns & Space(1) & "WHERE" & Space(1) & joinCondition)

			Return strFromStatementAndColumns
		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "GetJoinStateMents")
		End Try
	End Function

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Takes input of a lookup table in store value and adds to where clause
	''     Indicates that particular row in lookup table is associated with table and returns the result set
	''     Returns false if no data in lookup table
	'' 	   @param lookupTable Dictionary , key= tablename, value= table column values
	'' 	   @param tableName String , Table to be appended for commmon attribute
	'' 	   @param whereClause String , where clause to be appended (call by reference)
	'' 	   @param commonAttribute String , common attribute for both tables 
	'' 	   @param commonAttributeValue String , value of common attribute 
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Function GetDynamicAttributeWhereStatement(ByVal lookupTable As Dictionary(Of String, String), ByVal tableName As String, ByRef whereClause As String, ByVal commonAttribute As String, ByVal commonAttributeValue As String) As Boolean
		Try
			Dim strWhereQuery As New StringBuilder

			' At least two tables are needed. With keys T1, T2 and T3 and column c, the clause
			' reads "[T1].[c]=[T2].[c] AND [T1].[c]=[T3].[c]". With fewer, the function returns
			' False and whereClause is left as it was.
			If (lookupTable IsNot Nothing) AndAlso lookupTable.Count > 1 Then

				Dim strFirstColumn As String
				Dim count As Integer
				For Each kvp As KeyValuePair(Of String, String) In lookupTable
					count += 1

					If count = 1 Then
						Dim strTableName As String = GetBoundedWord(kvp.Key, Nothing)
						Dim commonAttributeB As String = GetBoundedWord(tableName, Nothing)
						strFirstColumn = (strTableName & "." & commonAttributeB)
					Else

						With strWhereQuery
							.Append(strFirstColumn)
							.Append("=")
							.Append(GetBoundedWord(kvp.Key, Nothing)) : .Append(".") : .Append(GetBoundedWord(tableName, Nothing))
							If (count <> lookupTable.Count) Then
								.Append(Space(1)) : .Append("AND") : .Append(Space(1))
							End If
						End With

					End If

				Next
				whereClause = strWhereQuery.ToString
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "GetDynamicAttributeWhereStatement")
			Return False
		End Try
	End Function

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Inputs the parsed attribute values into the dataset for input in database
	'' 	   @param ds DataSet 
	'' 	   @param dynamicValues Dictionary
	'' 	   @param objectName String
	'' 	   @param qualifiedDomainName string
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Sub FillDataSetWithAttributeDetails(ByRef ds As DataSet, ByVal dynamicValues As Dictionary(Of String, Object), ByVal objectName As String, ByVal qualifiedDomainName As String)
		Try
			For Each kvp As KeyValuePair(Of String, Object) In dynamicValues
				Dim dt As DataTable
				Dim dr As DataRow

				' The table lookup uses the parser's key, so the keys returned by Parse must equal
				' the CommonName values used when the dataset was set up. Otherwise dt is Nothing,
				' the exception is logged and the remaining attributes of this object are skipped.
				dt = ds.Tables(GetTableName(kvp.Key))
				If kvp.Value IsNot Nothing Then
					If kvp.Value.GetType Is GetType(Object()) Then
						' Each element of a multi-valued attribute becomes its own row carrying
						' the same four identifying columns. An empty array adds no row, so the
						' later inner joins drop that object from the report.
						For i As Integer = 0 To kvp.Value.Length - 1
							dr = dt.NewRow
							dr("HostName") = strDCName
							dr("DomainName") = strDomainName
							dr("Object Name") = objectName
							dr("Fully qualified domain name of object") = qualifiedDomainName
							dr(kvp.Key) = kvp.Value(i)
							dt.Rows.Add(dr)
						Next
					Else
						dr = dt.NewRow
						dr("HostName") = strDCName
						dr("DomainName") = strDomainName
						dr("Object Name") = objectName
						dr("Fully qualified domain name of object") = qualifiedDomainName
						dr(kvp.Key) = kvp.Value
						dt.Rows.Add(dr)
					End If
				Else
					' A missing value still gets a row with a null attribute column, so the object
					' survives the joins.
					dr = dt.NewRow
					dr("HostName") = strDCName
					dr("DomainName") = strDomainName
					dr("Object Name") = objectName
					dr("Fully qualified domain name of object") = qualifiedDomainName
					dr(kvp.Key) = Nothing
					dt.Rows.Add(dr)
				End If

			Next

		Catch ex As Exception
			WriteToLog(Err.Number, ex.Message, strModuleName, "FillDataSetWithAttributeDetails")
		End Try
	End Sub
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Setup the dataset that will hold the parsed attribute values.
	''     Each table holds a different ADS value and stores the Quadruple.
	'' 	   @param ds DataSet
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Sub SetUpDataSetAsPerUserDefinedAttributeList(ByRef ds As DataSet)
		For Each kvp As KeyValuePair(Of String, Support.AttributeInfo) In m_AttributeInfo
			' The table name is "tbl" plus the common name, e.g. "tblcn" with column "cn".
			' DetachDataTablePrefix strips exactly these three characters to get the column name
			' back.
			Dim dt As New DataTable(GetTableName(kvp.Value.CommonName))
			Dim dc As DataColumnCollection
			dc = dt.Columns
			' Columns added by name only are of type String. These four names must match the
			' columns written in StoreToDatabaseFromDataset and the join column in
			' ConsolidateToSingleTable.
			dc.Add("HostName")
			dc.Add("DomainName")
			dc.Add("Object Name")
			dc.Add("Fully qualified domain name of object")
			dc.Add(kvp.Value.CommonName)
			ds.Tables.Add(dt)
		Next
	End Sub

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Generic function to retun a table name for an ADS value
	'' 	   @param tblName String
	'' 	   Returns String
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Function GetTableName(ByVal tblName As String) As String
		Return "tbl" & tblName
	End Function

	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	''     Generic function to retun the column name from a table name
	'' 	   @param tblName_In String
	'' 	   Returns String
	''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   ''   
	Private Function DetachDataTablePrefix(ByVal tblName_In As String) As String
		Dim strNewName As String
		' Assumes the three-character "tbl" prefix from GetTableName; a name shorter than three
		' characters throws.
		strNewName = tblName_In.Remove(0, 3)
		Return strNewName
	End Function
#End Region

#Region " Sub Routines Defined from here "

	' ""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""
	' Subroutine Declaration Summary :
	'     Sets the cancel flag when the user clicks Cancel on the progress dialog
	' @param None
	' @return None
	' ""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""	""
	Private Sub objStatusUpdater_OnCancelClicked() Handles objStatusUpdater.OnCancelClicked
		' This only sets the flag; PrepareReport polls it between objects.
		Me.mCancelledByUser = True
	End Sub
#End Region

End Class
End Namespace
