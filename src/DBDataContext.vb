' Gives LINQ to SQL access to the CubeAD database through three table properties: Errors,
' ScheduledEmails and Settings_Globals.
#Region "CubeAD Predicates"

#End Region

<Global.System.Data.Linq.Mapping.DatabaseAttribute(Name:="CubeAD")> _
Partial Public Class DBDataContext
    Inherits System.Data.Linq.DataContext

    ''' <summary>
    ''' One attribute-based mapping, shared by all instances and built from the entity classes'
    ''' Table and Column attributes.
    ''' </summary>
    Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New Global.System.Data.Linq.Mapping.AttributeMappingSource()

    #Region "DBDataContext Extensibility Method Definitions"
    Partial Private Sub OnCreated()
    End Sub
    #End Region

    ''' <summary>
    ''' Uses the connection string from application settings, not ConSettings.Ccnn; the service
    ''' passes Ccnn to the string constructor instead.
    ''' </summary>
    Public Sub New()
        MyBase.New(Global.EmailingService.My.Settings.CubeADConnectionString, mappingSource)
        ' Every constructor runs the OnCreated hook as its last step.
        OnCreated
    End Sub

    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub

    Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub


    ''' <summary>
    ''' Each access returns the context's table for that entity type; queries run only when
    ''' enumerated, and inserts wait for SubmitChanges.
    ''' </summary>
    Public ReadOnly Property Errors() As System.Data.Linq.Table(Of [Error])
        Get
            Return Me.GetTable(Of [Error])()
        End Get
    End Property

    Public ReadOnly Property ScheduledEmails() As System.Data.Linq.Table(Of ScheduledEmail)
        Get
            Return Me.GetTable(Of ScheduledEmail)()
        End Get
    End Property

    Public ReadOnly Property Settings_Globals() As System.Data.Linq.Table(Of Settings_Global)
        Get
            Return Me.GetTable(Of Settings_Global)()
        End Get
    End Property

End Class
