' Holds the settings of one scheduled report task as read/write properties, each a plain get/set
' over a private field with no validation or conversion. Strings start as Nothing, the
' custom-report flag as False and the two dates as the default Date value until a caller sets
' them. The class has no logic of its own, so any relationship between fields, such as FromDate
' coming before ToDate, is left to the code that fills and reads it.
Namespace ARKADSchedule
    Public Class AzureTaskInfo
        ''' <summary>
        ''' The constructor does nothing, so a new instance carries only the field initializers: no
        ''' tenant, user, report or task name is set.
        ''' </summary>
        Public Sub New()

        End Sub


        ''' <summary>
        ''' Backing field for TenantName, declared here rather than beside its property further
        ''' down.
        ''' </summary>
        Private mstrTenantName As String = Nothing
        Public Property UserPermission As String
            Get
                Return mstrUserPermission
            End Get
            Set(ByVal value As String)
                mstrUserPermission = value
            End Set
        End Property
        Private mstrUserPermission As String = Nothing
        ''' <summary>
        ''' DaySelection is kept as free text and is not parsed here, so any string, including
        ''' Nothing, is accepted.
        ''' </summary>
        Public Property DaySelection As String
            Get
                Return mstrDaySelection
            End Get
            Set(ByVal value As String)
                mstrDaySelection = value
            End Set
        End Property
        Private mstrDaySelection As String = Nothing
        Public Property FromDate As Date
            Get
                Return mdtFromDate
            End Get
            Set(ByVal value As Date)
                mdtFromDate = value
            End Set
        End Property
        ''' <summary>
        ''' Neither date has an initializer, so an unset range holds the default Date value and
        ''' cannot be told apart from one set to that value on purpose.
        ''' </summary>
        Private mdtFromDate As Date
        Public Property ToDate As Date
            Get
                Return mdtToDate
            End Get
            Set(ByVal value As Date)
                mdtToDate = value
            End Set
        End Property
        Private mdtToDate As Date
        Public Property TenantName As String
            Get
                Return mstrTenantName
            End Get
            Set(ByVal value As String)
                mstrTenantName = value
            End Set
        End Property
        ''' <summary>
        ''' A task counts as not custom unless this flag is set to True.
        ''' </summary>
        Private mblnIsCutomReport As Boolean = False
        Public Property IsCutomReport As Boolean
            Get
                Return mblnIsCutomReport
            End Get
            Set(ByVal value As Boolean)
                mblnIsCutomReport = value
            End Set
        End Property
        ''' <summary>
        ''' The parent and the selected report each have a name, a display text and a table name,
        ''' stored separately with no check that the three agree.
        ''' </summary>
        Private mstrParentName As String = Nothing
        Public Property ParentName As String
            Get
                Return mstrParentName
            End Get
            Set(ByVal value As String)
                mstrParentName = value
            End Set
        End Property
        Private mstrParentText As String = Nothing
        Public Property ParentText As String
            Get
                Return mstrParentText
            End Get
            Set(ByVal value As String)
                mstrParentText = value
            End Set
        End Property
        Private mstrSelectedReportName As String = Nothing

        Public Property SelectedReportName As String
            Get
                Return mstrSelectedReportName
            End Get
            Set(ByVal value As String)
                mstrSelectedReportName = value
            End Set
        End Property
        Private mstrSelectedReportText As String = Nothing
        Public Property SelectedReportText As String
            Get
                Return mstrSelectedReportText
            End Get
            Set(ByVal value As String)
                mstrSelectedReportText = value
            End Set
        End Property
        Private mstrParentTableName As String = Nothing
        Public Property ParentTableName As String
            Get
                Return mstrParentTableName
            End Get
            Set(ByVal value As String)
                mstrParentTableName = value
            End Set
        End Property
        Private mstrSelectedReportTableName As String = Nothing
        Public Property SelectedReportTableName As String
            Get
                Return mstrSelectedReportTableName
            End Get
            Set(ByVal value As String)
                mstrSelectedReportTableName = value
            End Set
        End Property
        Private mstrUserName As String = Nothing
        Public Property UserName As String
            Get
                Return mstrUserName
            End Get
            Set(ByVal value As String)
                mstrUserName = value
            End Set
        End Property
        Private mstrSelectedNodeText As String = Nothing
        Public Property SelectedNodeText As String
            Get
                Return mstrSelectedNodeText
            End Get
            Set(ByVal value As String)
                mstrSelectedNodeText = value
            End Set
        End Property
        ''' <summary>
        ''' TaskName is stored as given and is not tied here to the task name that startup reads
        ''' from the command line.
        ''' </summary>
        Private mstrTaskName As String = Nothing
        Public Property TaskName As String
            Get
                Return mstrTaskName
            End Get
            Set(ByVal value As String)
                mstrTaskName = value
            End Set
        End Property
    End Class
End Namespace
