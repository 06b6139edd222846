''' <summary>
''' Checks pieces of the service on their own: turning objects into a DataTable, the floor
''' ConSettings puts on the timer interval, the install phases installutil runs under Mono, and
''' where ErrorMessage records a failure. The tests share the static ConSettings, setting its Ccnn
''' before each ErrorMessage is built, and rely on test parallelization being switched off for the
''' assembly.
''' </summary>
Public Class PartsTests

    Private Class Item
        Public Property Name As String
        Public Property Count As Integer
    End Class

    <Fact>
    Public Sub ToDataTableMakesAColumnPerPropertyAndARowPerItem()
        Dim dt = New General().ToDataTable({New Item With {.Name = "a", .Count = 1}, New Item With {.Name = "b", .Count = 2}})
        ' The column names are sorted before comparing, so the test does not depend on the order
        ' in which the properties are reflected.
        Assert.Equal({"Count", "Name"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).OrderBy(Function(n) n))
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("b", dt.Rows(1)("Name"))
        ' Values are stored as text, so a Count of 2 comes back as the string "2".
        Assert.Equal("2", dt.Rows(1)("Count"))
    End Sub

    <Fact>
    Public Sub ServiceTimerIntervalIsNeverBelowFiveMinutes()
        ConSettings.ServiceTimerInterval = 0
        Assert.Equal(5, ConSettings.ServiceTimerInterval)
        ConSettings.ServiceTimerInterval = 3
        Assert.Equal(5, ConSettings.ServiceTimerInterval)
        ConSettings.ServiceTimerInterval = 7
        Assert.Equal(7, ConSettings.ServiceTimerInterval)
    End Sub

    <Fact>
    Public Sub InstallUtilRunsTheInstallPhases()
        ' ReadToEnd blocks until installutil closes its output, so the install finishes before the
        ' uninstall starts.
        Assert.Contains("OnCommitted", Run("mono", "/usr/lib/mono/4.5/installutil.exe EmailingService.exe").StandardOutput.ReadToEnd())
        Assert.Contains("OnAfterUninstall", Run("mono", "/usr/lib/mono/4.5/installutil.exe /u EmailingService.exe").StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub ErrorMessageWritesAnErrorRowWithNullsForTheDefaults()
        ConSettings.Ccnn = Db
        ' A fresh GUID used as the message lets the query find only the two rows this run writes,
        ' whatever earlier runs left in [Error].
        Dim tag = Guid.NewGuid().ToString()
        Dim withDefaults As New ErrorMessage("details " & tag, tag, Now)
        Dim withValues As New ErrorMessage("details", tag, Now, 7, "bob")
        Dim table = Rows("select Details, CompanyID, Username from [Error] where Message = @Tag order by ID", New SqlParameter("@Tag", tag))
        Assert.Equal("details " & tag, table(0)("Details"))
        Assert.True(IsDBNull(table(0)("CompanyID")) AndAlso IsDBNull(table(0)("Username")))
        Assert.Equal(7L, table(1)("CompanyID"))
        Assert.Equal("bob", table(1)("Username"))
    End Sub

    <Fact>
    Public Sub ErrorMessageGoesToTheEventLogWhenTheDatabaseIsDown()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & dir)
        ' The connection is meant to fail within the 2 second timeout, so ErrorMessage falls back
        ' to the event log redirected into dir above.
        ConSettings.Ccnn = "Data Source=127.0.0.1,9;Connect Timeout=2;User ID=svcuser;Password=local"
        Dim failed As New ErrorMessage("details", "message", Now)
        Assert.Contains("Source: EmailingService Error Write Error", EventText(dir))
    End Sub

End Class
