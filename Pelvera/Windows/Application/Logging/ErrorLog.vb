Imports System.IO

Namespace Pelvera.Windows.Application.Logging

    Public Enum LogFileType
        Text = 0
    End Enum

    Public Interface IErrorLogWriter
        Property ProductName As String
        Property ProductLongName As String
        Property ProductVersion As String
        ''' <summary>The folder of the log; setting it opens the log file there.</summary>
        Property ErrorLogPath As String
        Sub WriteToLog(ByVal moduleName As String, ByVal functionName As String, ByVal message As String)
        Sub WriteToLog(ByVal moduleName As String, ByVal functionName As String, ByVal exception As Exception)
    End Interface

    ''' <summary>The log file could not be created or opened.</summary>
    Public Class FileOpenFailedException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>The product details that make up the log header were not given.</summary>
    Public Class HeaderCheckingFailedException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>Creates the application's error log writer and keeps the active one.</summary>
    Public NotInheritable Class ErrorLog

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Callers can only read this. It is set through its backing field by CreateErrorLogWriter
        ''' and cleared by CloseErrorLogWriter.
        ''' </summary>
        Public Shared ReadOnly Property ActiveErrorLogWriter As IErrorLogWriter

        ''' <summary>
        ''' Each call makes a new writer and replaces the active one. A writer made earlier stays
        ''' open until it is passed to CloseErrorLogWriter.
        ''' </summary>
        Public Shared Function CreateErrorLogWriter(ByVal fileType As LogFileType) As IErrorLogWriter
            ' The new writer has no file yet. It writes nothing until its three product properties
            ' and then ErrorLogPath are set.
            _ActiveErrorLogWriter = New TextErrorLogWriter()
            Return _ActiveErrorLogWriter
        End Function

        Public Shared Sub CloseErrorLogWriter(ByVal writer As IErrorLogWriter)
            ' A writer that is not a TextErrorLogWriter makes this cast throw
            ' InvalidCastException. Nothing is accepted and closes nothing.
            If writer IsNot Nothing Then CType(writer, TextErrorLogWriter).Close()
            ' The active writer is cleared only when it is the one being closed.
            If writer Is _ActiveErrorLogWriter Then _ActiveErrorLogWriter = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' A text log, &lt;ErrorLogPath&gt;\&lt;ProductName&gt;ErrorLog.txt, that starts with a header
    ''' (product, version, system) and then holds one line a message:
    ''' "&lt;time&gt;   &lt;module&gt;-&lt;function&gt;&lt;TAB&gt;&lt;message&gt;".
    ''' </summary>
    Friend Class TextErrorLogWriter
        Implements IErrorLogWriter

        Private Const SEPARATOR As String = "-----------------------------------------------------------------------------------------------------------"
        ''' <summary>
        ''' This is assigned only after the file has been opened. After a failed open, the getter
        ''' still returns the previous folder.
        ''' </summary>
        Private m_Path As String
        Private m_Writer As StreamWriter

        Public Property ProductName As String Implements IErrorLogWriter.ProductName
        Public Property ProductLongName As String Implements IErrorLogWriter.ProductLongName
        Public Property ProductVersion As String Implements IErrorLogWriter.ProductVersion

        Public Property ErrorLogPath As String Implements IErrorLogWriter.ErrorLogPath
            Get
                Return m_Path
            End Get
            Set(ByVal value As String)
                ' The check runs before Close, so a failed check leaves the current log open.
                If String.IsNullOrEmpty(ProductName) OrElse String.IsNullOrEmpty(ProductLongName) OrElse String.IsNullOrEmpty(ProductVersion) Then
                    Throw New HeaderCheckingFailedException("The product name, long name and version must be set before the log path.")
                End If
                ' Closing first lets a second assignment switch files and release the old one. If
                ' the open below then fails, m_Writer stays Nothing and every later message is
                ' dropped until a path is set again.
                Close()
                Dim strFileName As String = Path.Combine(value, ProductName & "ErrorLog.txt")
                Try
                    Directory.CreateDirectory(value)
                    ' This is tested before the StreamWriter creates the file. The header is
                    ' therefore written only into a new file, and reopening an existing log
                    ' appends without repeating it.
                    Dim blnNewFile As Boolean = Not File.Exists(strFileName)
                    ' With AutoFlush on, each line reaches the file as soon as it is written.
                    m_Writer = New StreamWriter(strFileName, True) With {.AutoFlush = True}
                    If blnNewFile Then
                        m_Writer.WriteLine(Space(24) & ProductLongName & " " & ProductVersion)
                        m_Writer.WriteLine(SEPARATOR)
                        m_Writer.WriteLine("System Information:")
                        m_Writer.WriteLine("Server Name: " & Environment.MachineName)
                        m_Writer.WriteLine("OS & Service Pack: " & Environment.OSVersion.ToString())
                        m_Writer.WriteLine(SEPARATOR)
                    End If
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                    ' Only IO, access and argument errors are wrapped, keeping the file name and
                    ' the original exception. Any other exception propagates unchanged.
                    Throw New FileOpenFailedException(strFileName & ": " & ex.Message, ex)
                End Try
                m_Path = value
            End Set
        End Property

        Public Sub WriteToLog(ByVal moduleName As String, ByVal functionName As String, ByVal message As String) Implements IErrorLogWriter.WriteToLog
            ' The message is silently dropped when no file is open: before ErrorLogPath is set,
            ' after Close, or after a failed open. The time is formatted in the current culture.
            If m_Writer IsNot Nothing Then m_Writer.WriteLine(Now.ToString() & Space(3) & moduleName & "-" & functionName & vbTab & message)
        End Sub

        Public Sub WriteToLog(ByVal moduleName As String, ByVal functionName As String, ByVal exception As Exception) Implements IErrorLogWriter.WriteToLog
            ' Exception.ToString includes the type, message, stack trace and inner exceptions, so
            ' one entry can run over several lines of the log.
            WriteToLog(moduleName, functionName, exception.ToString())
        End Sub

        ''' <summary>
        ''' Safe to call more than once. Closing the StreamWriter flushes it and releases the file.
        ''' </summary>
        Friend Sub Close()
            If m_Writer IsNot Nothing Then m_Writer.Close()
            m_Writer = Nothing
        End Sub
    End Class
End Namespace
