Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports MySqlConnector
Imports Xunit

' The service runs once for all tests, started as OnStart starts it; the tests run one after
' another, as the timer sweeps the whole operational log.
Public Class ServiceTests

    ''' <summary>
    ''' The tests start one Service1 through a shared field, feed it print-service events, either
    ''' written straight into the operational log or produced by a real CUPS job, and then check
    ''' what it saved. SavedRow polls the PrintJobDetails table until the row for a job and paper
    ''' size shows up, and Logged searches the Application log for entries written since Started.
    ''' The tests depend on shared state, namely the running service, the event logs and the
    ''' database, so they use fresh job ids to stay apart.
    ''' </summary>
    Private Const TestPrinter As String = "KHTestPrinter"
    Private Const Database As String = "Server=localhost;Database=KHPrintTracker;User ID=khprint;Password=khprint"
    ''' <summary>
    ''' Logged only counts entries stamped at or after this time, and going back one second keeps
    ''' entries made in the same second as startup.
    ''' </summary>
    Private Shared ReadOnly Started As DateTime = DateTime.Now.AddSeconds(-1)
    ''' <summary>
    ''' Because this is a shared field, the service starts once when the class is first used, and
    ''' every test reuses it.
    ''' </summary>
    Private Shared ReadOnly Service As Service1 = StartedService()

    Private Shared Function StartedService() As Service1
        Dim service As New Service1
        service.StartService()
        Return service
    End Function

    <Fact>
    Public Sub StartServiceWatchesPrintersAndStartsTimer()
        Assert.Contains(TestPrinter, Service.lstPrinterList.Cast(Of String)())
        Assert.NotNull(Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\EventLog\Microsoft-Windows-PrintService/Operational"))
        Assert.True(Logged(" Invoke by Method "))
        Assert.True(Logged("Timer starting "))
    End Sub

    <Fact>
    Public Sub TimerSavesPagesTimesCopiesAndColour()
        Dim job As String = NewJobId()
        ' With 4 pages here and 3 copies in the 805 event, the expected row holds 4 × 3 = 12
        ' pages; colour mode "2" should give PrintColor "True".
        Write307(job, "4")
        Write805(job, "3", "2")

        ' Events written by hand carry no paper size, so the row is looked up with an empty
        ' PageSize.
        Dim row = SavedRow(job, "")
        Assert.Equal(12, row("NoOfPages"))
        Assert.Equal("True", row("PrintColor"))
    End Sub

    <Fact>
    Public Sub TimerSavesJobWithoutItsOwn805AsPlainSinglePages()
        Dim colourJob As String = NewJobId()
        Dim plainJob As String = NewJobId()
        Write307(colourJob, "4")
        Write805(colourJob, "3", "2")
        ' Only the colour job gets an 805 event, so plainJob must keep its own 5 pages and must
        ' not pick up the other job's copies or colour.
        Write307(plainJob, "5")

        Dim row = SavedRow(plainJob, "")
        Assert.Equal(5, row("NoOfPages"))
        Assert.NotEqual("True", row("PrintColor"))
    End Sub

    <Fact>
    Public Sub PrintedJobIsSavedFromTheQueue()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "page one" & ChrW(12) & "page two")
        ' The file holds two form-feed-separated pages and lp prints 2 copies, so the expected
        ' page count is 2 × 2 = 4.
        Dim lp As Process = Process.Start(New ProcessStartInfo("lp", "-d " & TestPrinter & " -n 2 -o print-color-mode=color " & file) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim job As String = Text.RegularExpressions.Regex.Match(lp.StandardOutput.ReadToEnd(), TestPrinter & "-(\d+)").Groups(1).Value
        ' The paper size is read from the printer's default page settings, so the test matches
        ' whatever that printer reports.
        Dim paper As String = New PrinterSettings With {.PrinterName = TestPrinter}.DefaultPageSettings.PaperSize.Kind.ToString()

        Dim row = SavedRow(job, paper)
        Assert.Equal(4, row("NoOfPages"))
        Assert.True(Logged("JOBID: " & job & " From where: Print Job Collection"))
    End Sub

    Private Shared Function NewJobId() As String
        ' Each call returns a new GUID-based id, so no test can match rows or events left by
        ' another test or an earlier run.
        Return "test-" & Guid.NewGuid().ToString("N")
    End Function

    ' The print service's events: 307 with the pages in field 7, 805 with the colour mode in field
    ' 3 and the copies in field 7.
    Private Shared Sub Write307(ByVal job As String, ByVal pages As String)
        WriteEvent(307, job, "test.txt", "tester", "testhost", TestPrinter, "testhost-address", "", pages)
    End Sub

    Private Shared Sub Write805(ByVal job As String, ByVal copies As String, ByVal colour As String)
        WriteEvent(805, job, "", "", colour, "", "", "", copies)
    End Sub

    Private Shared Sub WriteEvent(ByVal id As Integer, ByVal ParamArray fields() As Object)
        Using log As New EventLog("Microsoft-Windows-PrintService/Operational", ".", "Microsoft-Windows-PrintService")
            log.WriteEvent(New EventInstance(id, 0), fields)
        End Using
    End Sub

    Private Shared Function Logged(ByVal text As String) As Boolean
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Any(Function(e) e.TimeGenerated >= Started AndAlso e.Message.Contains(text))
    End Function

    ' The row saved for the job with that paper size, waited for up to 30 seconds.
    Private Shared Function SavedRow(ByVal job As String, ByVal paper As String) As Dictionary(Of String, Object)
        Using connection As New MySqlConnection(Database)
            connection.Open()
            ' The parameters are bound once, and the same command is run again on every retry.
            Dim command As New MySqlCommand("SELECT NoOfPages, PrintColor FROM PrintJobDetails WHERE JobId = @job AND PageSize = @paper", connection)
            command.Parameters.AddWithValue("@job", job)
            command.Parameters.AddWithValue("@paper", paper)
            For i As Integer = 1 To 60
                ' The reader is disposed before sleeping, so the connection is free to run the
                ' next query.
                Using reader = command.ExecuteReader()
                    If reader.Read() Then Return Enumerable.Range(0, reader.FieldCount).ToDictionary(Function(c) reader.GetName(c), Function(c) reader.GetValue(c))
                End Using
                Threading.Thread.Sleep(500)
            Next
        End Using
        ' This is reached only after all 60 attempts find no row, and the message names the job
        ' id.
        Throw New Xunit.Sdk.XunitException("no row saved for job " & job)
    End Function

End Class
