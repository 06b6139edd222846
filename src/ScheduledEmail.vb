Imports System.Data.Linq.Mapping

''' <summary>
''' One row of dbo.ScheduledEmails, with the columns that PostEmails reads and writes through LINQ to
''' SQL. The rest of the row is read through SqlHelper.
''' </summary>
<Table(Name:="dbo.ScheduledEmails")> _
Public Class ScheduledEmail

    <Column(Storage:="_id", DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id As Integer

    ''' <summary>
    ''' Left out of the concurrency check, so the update needs only the id.
    ''' </summary>
    <Column(Storage:="_ErrorMessage", DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> _
    Public Property ErrorMessage As String

End Class
