Imports System.Data.Linq.Mapping

''' <summary>
''' The single row of dbo.Settings_Global that ConSettings loads. Numbers and flags are not
''' nullable, so ConSettings' = Nothing checks turn 0 and False into its defaults.
''' </summary>
<Table(Name:="dbo.Settings_Global")> _
Public Class Settings_Global

    ''' <summary>
    ''' Storage names the auto-property's backing field, so LINQ to SQL reads and writes
    ''' _ConnectionString directly rather than through the setter. The tests store here the same
    ''' connection string they use themselves.
    ''' </summary>
    <Column(Storage:="_ConnectionString", DbType:="NVarChar(MAX)")> _
    Public Property ConnectionString As String

    <Column(Storage:="_ServiceTimerInterval", DbType:="Int NOT NULL")> _
    Public Property ServiceTimerInterval As Integer

    <Column(Storage:="_MailServer", DbType:="NVarChar(250)")> _
    Public Property MailServer As String

    <Column(Storage:="_FromEmail", DbType:="NVarChar(250)")> _
    Public Property FromEmail As String

    <Column(Storage:="_EmailPassword", DbType:="NVarChar(250)")> _
    Public Property EmailPassword As String

    <Column(Storage:="_CCEmail", DbType:="NVarChar(250)")> _
    Public Property CCEmail As String

    <Column(Storage:="_BCCEmail", DbType:="NVarChar(250)")> _
    Public Property BCCEmail As String

    ''' <summary>
    ''' When true, the service signs in as FromEmail with TLS on. When false, it signs in as
    ''' MailUsername with TLS off even though Office365ssl is set, as ServiceTests checks.
    ''' </summary>
    <Column(Storage:="_UseOffice365", DbType:="Bit NOT NULL")> _
    Public Property UseOffice365 As Boolean

    ''' <summary>
    ''' A stored 0 makes the Office 365 branch fall back to the SMTP submission port.
    ''' </summary>
    <Column(Storage:="_Office365Port", DbType:="Int NOT NULL")> _
    Public Property Office365Port As Integer

    <Column(Storage:="_Office365ssl", DbType:="Bit NOT NULL")> _
    Public Property Office365ssl As Boolean

    <Column(Storage:="_MailUsername", DbType:="NVarChar(250)")> _
    Public Property MailUsername As String

End Class
