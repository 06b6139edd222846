''' <summary>
''' Writes the given text to the Windows event log as an error entry.
''' </summary>
Public Class Info

    Sub New(ByVal errordetails As String)

        EventLog.WriteEntry("Cube Emailing Service: ", errordetails, EventLogEntryType.Error)

    End Sub

End Class
