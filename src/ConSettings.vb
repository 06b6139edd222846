' Holds the service's mail and scheduling settings in shared fields, loaded from the single row of
' the Settings_Globals table. GetConnectionValues must run before the fields hold real values;
' until then they keep their type defaults. It queries the database named by Ccnn and then
' replaces Ccnn with the connection string stored in that row, so later loads and later database
' access through Ccnn follow the stored string. The properties simply expose the fields, except
' ServiceTimerInterval, which enforces a floor of five.
Imports System.Transactions
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.Sql

Class ConSettings

    ''' <summary>
    ''' Starts empty; OnStart seeds it from application settings, and each GetConnectionValues call
    ''' then swaps in the value read from the database.
    ''' </summary>
    Public Shared Ccnn As String = ""

    ''' <summary>
    ''' Minutes between batches; zero means unset, and the ServiceTimerInterval getter turns it into
    ''' 5.
    ''' </summary>
    Shared _serviceTimerInterval As Integer
    Shared _mailServer As String

    Shared _mailPassword As String
    Shared _fromEmail As String
    Shared _ccEmail As String
    Shared _bccEmail As String

    Shared _useOffice365 As Boolean
    Shared _office365Port As Integer
    Shared _office365ssl As Boolean
    Shared _mailUsername As String

    Public Shared Sub GetConnectionValues()
        Dim db As New DBDataContext(Ccnn)
        ' Single throws when the table has no row or more than one, before any field is assigned,
        ' so every field keeps its old value; PostEmails catches that and skips the batch.
        Dim x = (From c In db.Settings_Globals Select c.ConnectionString, c.ServiceTimerInterval, c.MailServer, c.FromEmail, c.EmailPassword, c.CCEmail, c.BCCEmail, c.UseOffice365, c.Office365Port, c.Office365ssl, c.MailUsername).Single
        ' The query above already ran on the previous Ccnn, so a changed stored connection string
        ' takes effect from the next load.
        Ccnn = x.ConnectionString
        ' An unset interval falls back to 5 minutes here, and the getter applies the same floor
        ' again on read.
        If x.ServiceTimerInterval = Nothing Then
            _serviceTimerInterval = 5
        Else
            _serviceTimerInterval = x.ServiceTimerInterval
        End If
        ' Missing text settings become empty strings, so reads after a load get "" rather than
        ' Nothing.
        If x.MailServer = Nothing Then
            _mailServer = ""
        Else
            _mailServer = x.MailServer
        End If
        If x.EmailPassword = Nothing Then
            _mailPassword = ""
        Else
            _mailPassword = x.EmailPassword
        End If
        If x.FromEmail = Nothing Then
            _fromEmail = ""
        Else
            _fromEmail = x.FromEmail
        End If
        If x.CCEmail = Nothing Then
            _ccEmail = ""
        Else
            _ccEmail = x.CCEmail
        End If
        If x.BCCEmail = Nothing Then
            _bccEmail = ""
        Else
            _bccEmail = x.BCCEmail
        End If
        ' Missing values fall back to defaults: Office 365 off, port 587 (SMTP submission), SSL on.
        If x.UseOffice365 = Nothing Then
            _useOffice365 = False
        Else
            _useOffice365 = x.UseOffice365
        End If
        If x.Office365Port = Nothing Then
            _office365Port = 587
        Else
            _office365Port = x.Office365Port
        End If
        If x.Office365ssl = Nothing Then
            _office365ssl = True
        Else
            _office365ssl = x.Office365ssl
        End If
        If x.MailUsername = Nothing Then
            _mailUsername = ""
        Else
            _mailUsername = x.MailUsername
        End If
    End Sub

    ''' <summary>
    ''' timer interval on this service in minutes, default is 5 minutes
    ''' </summary>
    Public Shared Property ServiceTimerInterval() As Integer
        Get
            ' For an Integer, Nothing is 0, so an unset interval is stored back as 5 and returned.
            If _serviceTimerInterval = Nothing Then
                _serviceTimerInterval = 5
                Return _serviceTimerInterval
            Else
                ' Values from 1 to 4, and negatives, read as 5 without changing the field; for
                ' example, stored 2 gives 5 and stored 12 gives 12.
                If _serviceTimerInterval < 5 Then
                    Return 5
                End If
                Return _serviceTimerInterval
            End If

        End Get
        Set(ByVal value As Integer)
            _serviceTimerInterval = value
        End Set
    End Property

    Public Shared Property MailServer() As String
        Get
            Return _mailServer
        End Get
        Set(ByVal value As String)
            _mailServer = value
        End Set
    End Property


    Public Shared Property MailPassword() As String
        Get
            Return _mailPassword
        End Get
        Set(ByVal value As String)
            _mailPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Used as the SMTP login name only when UseOffice365 is False; the other path logs in with
    ''' FromEmail instead.
    ''' </summary>
    Public Shared Property MailUsername() As String
        Get
            Return _mailUsername
        End Get
        Set(ByVal value As String)
            _mailUsername = value
        End Set
    End Property

    ''' <summary>
    ''' Sender address on every message and, when UseOffice365 is True, also the SMTP login name.
    ''' </summary>
    Public Shared Property FromEmail() As String
        Get
            Return _fromEmail
        End Get
        Set(ByVal value As String)
            _fromEmail = value
        End Set
    End Property

    Public Shared Property CCEmail() As String
        Get
            Return _ccEmail
        End Get
        Set(ByVal value As String)
            _ccEmail = value
        End Set
    End Property

    Public Shared Property UseOffice365() As Boolean
        Get
            Return _useOffice365
        End Get
        Set(ByVal value As Boolean)
            _useOffice365 = value
        End Set
    End Property

    Public Shared Property Office365Port() As Integer
        Get
            Return _office365Port
        End Get
        Set(ByVal value As Integer)
            _office365Port = value
        End Set
    End Property

    Public Shared Property Office365ssl() As Boolean
        Get
            Return _office365ssl
        End Get
        Set(ByVal value As Boolean)
            _office365ssl = value
        End Set
    End Property


    Public Shared Property BCCEmail() As String
        Get
            Return _bccEmail
        End Get
        Set(ByVal value As String)
            _bccEmail = value
        End Set
    End Property

End Class
