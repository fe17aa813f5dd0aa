Imports System.IO

Namespace ScheduleReporter
Partial Friend Class ScheduleReportForm

    ''' <summary>
    ''' Exports the FSMO role holders reports of an object: the report class of the object name
    ''' collects and exports them, as ExportAllADObjects does.
    ''' </summary>
    Private Sub ExportAllFSMORolesHolder(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ExportAllADObjects(strADObjectName, udtReportType, strExportPath, sTaskInfo)
    End Sub

    ''' <summary>Exports the permissions reports of an object, as ExportAllADObjects does.</summary>
    Private Sub ExportADObjectPermissions(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ExportAllADObjects(strADObjectName, udtReportType, strExportPath, sTaskInfo)
    End Sub

    ''' <summary>Exports the security permissions reports of an object, as ExportAllADObjects does.</summary>
    Private Sub ExportADObjectPermissionsSecurity(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ExportAllADObjects(strADObjectName, udtReportType, strExportPath, sTaskInfo)
    End Sub

    ''' <summary>
    ''' Exports the built-in reports of an object. For each report row the report class gives its
    ''' built-in report item (GetBRItemObjectForSelectedBRReport): the item's primary report is
    ''' collected into the item's database, the task's values of the item's parameters
    ''' (tblBuiltinReportSettings) are put there, and the item's display query is exported under
    ''' the row's title. A class without built-in report items is logged and skipped.
    ''' </summary>
    Private Sub ExportBuiltinReports(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        Dim objADObjectInfo As ARKADManager60.ComputerAccount
        Dim objBRItem As Object = Nothing
        Dim strReportID As String
        Dim strErrorMessage As String = ""
        Dim dtReports As New DataTable
        Try
            Using da As New OleDb.OleDbDataAdapter("Select [Report ID], [Report Title] from tblScheduledReports where [Task Name] = ? and [Object Name] = ? and [Report Type] = ? order by [Report ID]", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CurrentPath("ARKADSettings.src", True))
                da.SelectCommand.Parameters.AddWithValue("?", sTaskInfo.TaskName)
                da.SelectCommand.Parameters.AddWithValue("?", strADObjectName)
                da.SelectCommand.Parameters.AddWithValue("?", CInt(udtReportType))
                da.Fill(dtReports)
            End Using
            For Each row As DataRow In dtReports.Rows
                strReportID = CStr(row("Report ID"))
                objADObjectInfo = TryCast(CreateAppropriteClassObject(strADObjectName), ARKADManager60.ComputerAccount)
                If objADObjectInfo Is Nothing Then
                    WriteToLog(0, strADObjectName & " has no built-in reports; " & strReportID & " skipped.", "SCHEDULE", "ExportBuiltinReports", "")
                    Continue For
                End If
                SetDescription("Collecting data for " & CStr(row("Report Title")) & " report...")
                objADObjectInfo.AppPath = strExportPath & "\"
                objADObjectInfo.AppInstallFolderPath = CurrentPath("", True)
                objADObjectInfo.HostName = sTaskInfo.DomainControllerName
                objADObjectInfo.TargetHostName = sTaskInfo.DomainControllerName
                objADObjectInfo.DomainName = sTaskInfo.DomainName
                If sTaskInfo.Password <> vbNullString Then
                    objADObjectInfo.ConnectAsUser = sTaskInfo.UserName
                    objADObjectInfo.ConnectAsPassword = sTaskInfo.Password
                End If
                ' The item reads its parameters from its database, so that is made first.
                objADObjectInfo.CheckDB(objADObjectInfo.GetDbName())
                objADObjectInfo.GetBRItemObjectForSelectedBRReport(strReportID, objBRItem)
                objADObjectInfo.Collect(strErrorMessage, CStr(objBRItem.PrimaryReportID), udtReportType, Path.GetFileName(objBRItem.SourceDBName), 0, False, True)
                If objBRItem.IsParameterized Then
                    ' The item's parameter rows start empty; InsertInto_InsightParameterTable sets
                    ' the task's values in them, the rows the task gives no value are dropped, and
                    ' the item is made again with those values.
                    For i As Integer = 0 To UBound(objBRItem.ParameterName)
                        StoreInsightReportItemParamValueInDB(objBRItem.SourceDBName, sTaskInfo.DomainName, strReportID, objBRItem.ParameterName(i), objBRItem.ParameterType(i), Nothing)
                    Next
                    InsertInto_InsightParameterTable(sTaskInfo.TaskName, strADObjectName, strReportID, CurrentPath("ARKADSettings.src", True), objBRItem.SourceDBName)
                    DeleteTableRows("[tblInsightParameters]", objBRItem.SourceDBName, "[Parameter Value] Is Null")
                    objADObjectInfo.GetBRItemObjectForSelectedBRReport(strReportID, objBRItem)
                End If
                pbrStatus.Value = pbrStatus.Value + 1
                SetDescription("Exporting " & CStr(row("Report Title")) & " report...")
                ExportReportDetails(objTaskInfo, strExportPath, objBRItem.SourceDBName, objBRItem.ReportDisplaySQLQuery, CStr(row("Report Title")), sTaskInfo.DomainName & "(" & sTaskInfo.DomainControllerName & ")")
                pbrStatus.Value = pbrStatus.Value + 1
            Next
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ExportBuiltinReports", "")
        End Try
        SetDescription(vbNullString)
    End Sub

    ''' <summary>
    ''' The evaluation row limit of the licence: "Unlimited" gives -1, any other value is a
    ''' whole number (Nothing: 0).
    ''' </summary>
    Private Function TotalNumberOfUnits() As Long
        If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then Return -1
        Return CLng(gstrTotalNumberOfUnits)
    End Function

    ''' <summary>Export a data table to ExportPath\ReportName.CSV</summary>
    Private Sub ExportToCSVFileNew(ByVal dt As DataTable, ByVal ExportPath As String, ByVal ReportName As String, ByVal IsEval As Boolean, ByVal strErrLogFilePath As String)
        ExportDataTableNew(New Pelvera.ReportServices.CustomCSVExport, "CSV", dt, ExportPath, ReportName, IsEval, strErrLogFilePath)
    End Sub

    ''' <summary>Export a data table to ExportPath\ReportName.HTML</summary>
    Private Sub ExportToHTMLFileNew(ByVal dt As DataTable, ByVal ExportPath As String, ByVal ReportName As String, ByVal IsEval As Boolean, ByVal strErrLogFilePath As String)
        ExportDataTableNew(New Pelvera.ReportServices.CustomHTMLExport, "HTML", dt, ExportPath, ReportName, IsEval, strErrLogFilePath)
    End Sub

    ''' <summary>
    ''' Writes dt with objReport to ExportPath\ReportName.&lt;strFormat&gt;, with the headers and the
    ''' unit limits of ExportToExcelFileNew.
    ''' </summary>
    Private Sub ExportDataTableNew(ByVal objReport As Pelvera.ReportServices.CustomExport, ByVal strFormat As String, ByVal dt As DataTable, ByVal ExportPath As String, ByVal ReportName As String, ByVal IsEval As Boolean, ByVal strErrLogFilePath As String)
        Try
            Dim sTotalNoUnit As Long = TotalNumberOfUnits()
            Pelvera.ReportServices.mGlob.ErrLogFilePath = strErrLogFilePath
            Pelvera.ReportServices.mGlob.EvalCounter = 0
            objReport.Productname = "ARK for Active Directory"
            objReport.productVersion = "9.0"
            objReport.InputFileName = ExportPath & "\" & ReportName & "." & strFormat
            objReport.Reportname = ReportName
            objReport.AddReportHeader("Report Name", ReportName)
            objReport.AddReportHeader("Source", "Azure AD Reports")
            objReport.IsEval = IsEval
            If sTotalNoUnit = 0 Then
                objReport.IsEval = False
                Pelvera.ReportServices.mGlob.EVAL_RECORD_COUNT = -1
            End If
            If IsEval OrElse sTotalNoUnit <> 0 Then
                Pelvera.ReportServices.mGlob.EVAL_RECORD_COUNT = sTotalNoUnit
            End If
            objReport.StartReportProcessing()
            objReport.AppendDataFromDataTable(dt)
            objReport.EndReportProcessing("")
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ExportTo" & strFormat & "File", "")
        End Try
    End Sub

    ''' <summary>Mails the report that strExportQuery gives on one report database.</summary>
    Private Sub SendEmailReportDetails(ByVal ReportName As String, ByVal strFromAddress As String, ByVal strToAddress As String, ByVal strSubject As String, ByVal strBody As String, ByVal strAttachFormat As String, ByVal strSMTPServer As String, ByRef strZipFilePath As String, ByVal blnCanCompress As Boolean, ByVal ReportSource As String, ByVal strExportQuery As String, ByVal MDBFileName As String, ByRef strReportStatus As String, ByVal iGridRowCount As Integer)
        SendEmailReportDetailsEx(ReportName, strFromAddress, strToAddress, strSubject, strBody, strAttachFormat, strSMTPServer, strZipFilePath, blnCanCompress, ReportSource, strExportQuery, New List(Of String) From {MDBFileName}, strReportStatus, iGridRowCount)
    End Sub

    ''' <summary>
    ''' Mails the report that strExportQuery gives on each listed report database: the report is
    ''' exported in strAttachFormat (CSV, HTML or XLSX) to a folder of its own under the temporary
    ''' folder, zipped when blnCanCompress (strZipFilePath receives the zip's path), sent by
    ''' SendEmail (strReportStatus receives its error text), and the folder is then deleted.
    ''' </summary>
    Private Sub SendEmailReportDetailsEx(ByVal ReportName As String, ByVal strFromAddress As String, ByVal strToAddress As String, ByVal strSubject As String, ByVal strBody As String, ByVal strAttachFormat As String, ByVal strSMTPServer As String, ByRef strZipFilePath As String, ByVal blnCanCompress As Boolean, ByVal ReportSource As String, ByVal strExportQuery As String, ByVal LstMDBFiles As List(Of String), ByRef strReportStatus As String, ByVal iGridRowCount As Integer)
        Dim objCustomerDetail As Object = Nothing
        Dim objExporter As Pelvera.ReportServices.ScheduleExporter
        Dim objReportDetails As New Dictionary(Of String, String) From {{"Report Name", ReportName}, {"Source", ReportSource}}
        Dim strAttachFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim strAttachFile As String = Path.Combine(strAttachFolder, ReportName & "." & strAttachFormat)
        Try
            Directory.CreateDirectory(strAttachFolder)
            If blnCanCompress Then strZipFilePath = Path.Combine(strAttachFolder, ReportName & ".zip")
            objExporter = New Pelvera.ReportServices.ScheduleExporter("ARK for Active Directory", "ARKAD", "9.0", strAttachFolder, CurrentPath("ARKADErrorLog.Log", True), gblnIsEvalVersion, ReportName, System.DateTime.Now.ToString(System.Globalization.CultureInfo.InvariantCulture), strAttachFormat, objCustomerDetail, objReportDetails, TotalNumberOfUnits(), 0, gstrLicenseType)
            If objCustomerDetail Is Nothing Then
                WriteToLog(0, "Send E-mail failed: unknown attachment format " & strAttachFormat, "SCHEDULE", "SendEmailReportDetails", "")
                Exit Try
            End If
            For Each strMDBFile As String In LstMDBFiles
                objExporter.ScheduleReportExportMDB(objCustomerDetail, strMDBFile, strExportQuery, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "")
            Next
            objExporter.EndCustomExportprocess(objCustomerDetail, "")
            SendEmail(strFromAddress, strToAddress, strSubject, strBody, strAttachFormat, strSMTPServer, strAttachFile, blnCanCompress, strZipFilePath, strReportStatus, strFromAddress)
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SendEmailReportDetails", "")
        Finally
            If Directory.Exists(strAttachFolder) Then Directory.Delete(strAttachFolder, True)
        End Try
    End Sub

End Class
End Namespace
