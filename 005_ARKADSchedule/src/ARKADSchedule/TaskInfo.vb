' Holds the settings of one scheduled report task as a plain data object: the account it runs
' under, whether and where reports are printed or exported, how they are emailed, and page setup
' for printing. Each property only reads or writes its own private field with no checks, so any
' validation is up to the callers. Defaults come from two places: field initializers for the
' credentials and email fields, and the constructor for the rest.
Namespace ARKADSchedule
Public Class TaskInfo

    ''' <summary>
    ''' As a structure this is copied on assignment, so copying PagesSetupInfo into a local variable
    ''' and editing that copy leaves the task unchanged.
    ''' </summary>
    Public Structure PageSettingsInfo

        ''' <summary>
        ''' In a new task this is False, as structure fields start at their zero value; Margins,
        ''' PaperSize and PrinterName start as Nothing.
        ''' </summary>
        Friend InitialSetup As Boolean
        Friend Margins As System.Drawing.Printing.Margins
        Friend PaperSize As System.Drawing.Printing.PaperSize
        ''' <summary>
        ''' Kept apart from TaskInfo.PrinterName; nothing in this class keeps the two in step.
        ''' </summary>
        Friend PrinterName As String
    End Structure

#Region " Task related info "
    Dim m_TaskName As String
    Dim m_DomainName As String
    Dim m_DomainControllerName As String
    ''' <summary>
    ''' Credentials get empty strings from their initializers, which run before the constructor
    ''' body, so New leaves them empty.
    ''' </summary>
    Dim m_UserName As String = String.Empty
    Dim m_Password As String = String.Empty
    Dim m_ExportReport As Boolean
    Dim m_PrintReports As Boolean
    Dim m_ExportPath As String
    Dim m_PrinterName As String
    Dim m_ExportFormat As String
    Dim m_ExportToTimeStampFolder As Boolean

    Public Property TaskName() As String
        Get
            Return m_TaskName
        End Get
        Set(ByVal Value As String)
            m_TaskName = Value
        End Set
    End Property
    Public Property DomainName() As String
        Get
            Return m_DomainName
        End Get
        Set(ByVal Value As String)
            m_DomainName = Value
        End Set
    End Property
    Public Property DomainControllerName() As String
        Get
            Return m_DomainControllerName
        End Get
        Set(ByVal Value As String)
            m_DomainControllerName = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property
    ''' <summary>
    ''' Backed by m_ExportReport. This flag and PrintReports are independent, and setting either
    ''' does not require ExportPath or PrinterName to be filled.
    ''' </summary>
    Public Property ExportReports() As Boolean
        Get
            Return m_ExportReport
        End Get
        Set(ByVal Value As Boolean)
            m_ExportReport = Value
        End Set
    End Property

    Public Property PrintReports() As Boolean
        Get
            Return m_PrintReports
        End Get
        Set(ByVal Value As Boolean)
            m_PrintReports = Value
        End Set
    End Property

    Public Property ExportPath() As String
        Get
            Return m_ExportPath
        End Get
        Set(ByVal Value As String)
            m_ExportPath = Value
        End Set
    End Property

    Public Property PrinterName() As String
        Get
            Return m_PrinterName
        End Get
        Set(ByVal Value As String)
            m_PrinterName = Value
        End Set
    End Property

    ''' <summary>
    ''' The field has no initializer and the constructor never sets it, so on a new task this
    ''' returns Nothing rather than an empty string, unlike the other text settings.
    ''' </summary>
    Public Property ExportFormat() As String
        Get
            Return m_ExportFormat
        End Get
        Set(ByVal Value As String)
            m_ExportFormat = Value
        End Set
    End Property


    Public Property ExportToTimeStampFolder() As Boolean
        Get
            Return m_ExportToTimeStampFolder
        End Get
        Set(ByVal Value As Boolean)
            m_ExportToTimeStampFolder = Value
        End Set
    End Property

    ''' <summary>
    ''' Gives the name, domain, path and printer strings empty values so their getters do not return
    ''' Nothing, turns both output flags off, and makes ExportToTimeStampFolder the only flag that
    ''' starts True.
    ''' </summary>
    Public Sub New()
        m_TaskName = String.Empty
        m_DomainName = String.Empty
        m_DomainControllerName = String.Empty
        m_ExportReport = False
        m_PrintReports = False
        m_ExportPath = String.Empty
        m_PrinterName = String.Empty
        m_ExportToTimeStampFolder = True
    End Sub

    ''' <summary>
    ''' Exposed as a public field rather than a property, so a structure member can be assigned in
    ''' place, for example task.PagesSetupInfo.InitialSetup = True changes the task's own value.
    ''' </summary>
    Public PagesSetupInfo As TaskInfo.PageSettingsInfo

#End Region

#Region " EMail related info "
    ''' <summary>
    ''' EmailReport and EMailCanCompress start False; every text field below starts as an empty
    ''' string, and none is checked for format here.
    ''' </summary>
    Dim m_EmailReport As Boolean
    Dim m_EMailAttachFormat As String = ""
    Dim m_EMailCanCompress As Boolean
    Dim m_EMailToAddress As String = ""
    Dim m_EMailSubjectText As String = ""
    Dim m_EMailBodyText As String = ""
    Dim m_EmailFromAddress As String = ""
    Dim m_SMTPServerName As String = ""

    Public Property EmailReport() As Boolean
        Get
            Return m_EmailReport
        End Get
        Set(ByVal Value As Boolean)
            m_EmailReport = Value
        End Set
    End Property
    Public Property EMailToAddress() As String
        Get
            Return m_EMailToAddress
        End Get
        Set(ByVal Value As String)
            m_EMailToAddress = Value
        End Set
    End Property
    Public Property EMailSubjectText() As String
        Get
            Return m_EMailSubjectText
        End Get
        Set(ByVal Value As String)
            m_EMailSubjectText = Value
        End Set
    End Property
    Public Property EMailBodyText() As String
        Get
            Return m_EMailBodyText
        End Get
        Set(ByVal Value As String)
            m_EMailBodyText = Value
        End Set
    End Property
    Public Property EMailAttachFormat() As String
        Get
            Return m_EMailAttachFormat
        End Get
        Set(ByVal Value As String)
            m_EMailAttachFormat = Value
        End Set
    End Property
    Public Property EMailCanCompress() As Boolean
        Get
            Return m_EMailCanCompress
        End Get
        Set(ByVal Value As Boolean)
            m_EMailCanCompress = Value
        End Set
    End Property

    Public Property EMailFromAddress() As String
        Get
            Return m_EmailFromAddress
        End Get
        Set(ByVal value As String)
            m_EmailFromAddress = value
        End Set
    End Property

    Public Property SMTPServerName() As String
        Get
            Return m_SMTPServerName
        End Get
        Set(ByVal value As String)
            m_SMTPServerName = value
        End Set
    End Property

#End Region

End Class
End Namespace
