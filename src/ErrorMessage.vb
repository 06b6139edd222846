' Writes one row to the Error table when constructed, using ConSettings.Ccnn.
Imports System.Transactions
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.Sql

Public Class ErrorMessage

    'CUBE AD ERROR
    Sub New(ByVal Details As String, ByVal Message As String, ByVal ErrorDate As DateTime, Optional ByVal CompanyID As Integer = 0, Optional ByVal Username As String = "0")

        Try
            Dim thisDB As DBDataContext = New DBDataContext(ConSettings.Ccnn)
            Dim e As [Error] = New [Error]

            e.Details = Details
            e.Message = Message
            e.ErrorDate = ErrorDate

            ' A value of 0 or "0" means "not given", and the column is left NULL.
            If Not CompanyID = Nothing Then
                e.CompanyID = CompanyID
            End If
            If Not Username = "0" Then
                e.Username = Username
            End If

            thisDB.Errors.InsertOnSubmit(e)
            thisDB.SubmitChanges()
            Return
        Catch exError As Exception
            ' Any failure, including an unreachable database, goes to the event log instead, under
            ' the source name passed first.
            EventLog.WriteEntry("EmailingService Error Write Error", exError.Message, EventLogEntryType.Error)
            Return

        End Try

    End Sub



End Class
