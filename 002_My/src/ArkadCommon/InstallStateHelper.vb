' Resolves a named value, chiefly the program data folder, from the installer's saved state file
' next to the executable, and holds file name constants shared with other code.
' RetrieveDataFromInstallState opens that file, SOAP-deserializes it into a Hashtable and searches
' the nested saved states stored under "_reserved_nestedSavedStates" for the requested key. Every
' failure path returns a fixed default folder under common application data rather than throwing:
' a missing file, a missing key, or any exception.
Option Explicit On
Option Strict On

Namespace ArkadCommon
''' <summary>
''' Module containing constant values that may be used by multiple classes across the application
''' </summary>
Friend Module InstallStateHelper
    '---GLOBAL CONSTANTS    
    Public Const DB_NAME_SETTINGS_DATABASE As String = "ARKADSettings.src"
    Public Const DB_NAME_CUSTOM_REPORTS_DATABASE As String = "ARKADCustom.src"
    Public Const DB_NAME_SAVED_FILTERS_DATABASE As String = "SavedFilters.src"
    Public Const DB_NAME_PERMISSIONS_REPORTS_DATABASE As String = "ARKADPermissionsRpt.src"

    '---CONSTANTS FOR UNINSTALL WIZARD
    Public Const UNINSTALL_ERROR_LOG_FILE_NAME As String = "ARKADErrorLog.txt"


    ''' <summary>
    ''' Retrieves information from the installer's saved state file
    ''' </summary>
    ''' <param name="propertyName">Property value to retrieve</param>
    ''' <returns>Property value if the state information is present else the default program data folder</returns>
    Public Function RetrieveDataFromInstallState(ByVal propertyName As String) As String
        Dim strException As String
        Dim strProgramDataDir As String = String.Empty
        Try
            strException = String.Empty
            ' The default is set first so any path that finds nothing returns it, e.g.
            ' "C:\ProgramData\Pelvera\ARKAD\9.x" where CommonApplicationData is C:\ProgramData.
            strProgramDataDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKAD\9.x")

            ' The state file is looked for only in the folder the running executable started from,
            ' so a copy run from elsewhere gets the default folder.
            Dim strInstallStatelFileName As String = System.IO.Path.Combine(Application.StartupPath, "ARKADInstaller.InstallState")
            If System.IO.File.Exists(strInstallStatelFileName) = True Then
                Dim fileStrm As System.IO.Stream = Nothing
                Dim bFound As Boolean = False
                Dim soapFormatter As System.Runtime.Serialization.Formatters.Soap.SoapFormatter = Nothing
                Dim tempTable As Hashtable = Nothing
                Try
                    ' FileShare.None makes the open fail while another process holds the file;
                    ' that exception lands in the inner Catch and the default is returned.
                    fileStrm = New System.IO.FileStream(strInstallStatelFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)

                    soapFormatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter()
                    ' CType throws InvalidCastException when the deserialized root is not a
                    ' Hashtable; this is caught below and the default folder is returned.
                    tempTable = CType(soapFormatter.Deserialize(fileStrm), Hashtable)

                    If (tempTable IsNot Nothing) And tempTable.ContainsKey("_reserved_nestedSavedStates") Then
                        ' The nested states must be an array of IDictionary; any other stored type
                        ' throws here and falls back to the default.
                        Dim IDictionaries As IDictionary() = CType(tempTable.Item("_reserved_nestedSavedStates"), IDictionary())

                        If IDictionaries IsNot Nothing Then
                            Dim currentDictionary As IDictionary
                            ' Dictionaries are searched in array order and the first one holding
                            ' the key wins, so a later duplicate key is never read.
                            For Each currentDictionary In IDictionaries
                                If currentDictionary.Contains(propertyName) = True Then
                                    ' A stored Nothing value makes ToString throw before the
                                    ' assignment, so the Catch returns the default instead.
                                    strProgramDataDir = currentDictionary.Item(propertyName).ToString
                                    bFound = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    ' When no dictionary holds the key, strProgramDataDir still holds the default
                    ' assigned before the file was opened.
                    If bFound = False Then
                        strException = String.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", strInstallStatelFileName, propertyName)
                    End If
                Catch exp As Exception
                    strException = exp.Message
                    strProgramDataDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKAD\9.x")
                Finally
                    ' Closing in Finally releases the exclusively opened file on both the success
                    ' and the failure paths.
                    If Not fileStrm Is Nothing Then
                        fileStrm.Close()
                        fileStrm = Nothing
                    End If
                    soapFormatter = Nothing
                    tempTable = Nothing
                End Try
            Else
                strException = String.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", strInstallStatelFileName)
                strProgramDataDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKAD\9.x")
            End If
        Catch otherExp As Exception
            strException = otherExp.Message
            strProgramDataDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKAD\9.x")
        End Try
        Return strProgramDataDir
    End Function
End Module
End Namespace
