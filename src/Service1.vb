Imports System.ServiceProcess
Imports System.IO
Imports System.Security.Principal
Imports System.Configuration.Install
Imports System.Collections.ObjectModel
Imports PrinterQueueWatch
Imports System.Drawing
Imports Microsoft.Win32
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Net
Imports System.Timers
Imports System.ComponentModel

Imports System.Data.OleDb
Imports System.Configuration

Imports System.Drawing.Printing


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1

    Inherits System.ServiceProcess.ServiceBase

    Public lstPrinterList As New ArrayList

    Private CopiesCount As Integer = 0
    Private JobId, NoOfPages, deviceName, fileName, loggedinUser, SystemIP, Machinename, PaperSize As String
    Private IsColorPrinter As Boolean = False
    Dim hostname As String = String.Empty
    Dim ip As New IPHostEntry
    Dim errorlog As New EventLog()
    Private timer As New Timer()
    Private timegenerated As DateTime
    Private Timerlogevents As New EventLog()
    Private isRecordFound As Boolean = False

    Public Sub New()
        MyBase.New()
        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' As NT services run in their own processes you can put more than one service here.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer. Do not modify it 
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "Service1"
    End Sub

    ' Start the Service
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' StartService runs first so that the event log sources are set before the entries below
        ' are written.
        StartService()

        errorlog.WriteEntry("Appliction started", EventLogEntryType.Information)
        errorlog.WriteEntry(" Invoke by OnStart ", EventLogEntryType.Information)


    End Sub

    Public Sub StartService()

        ' The source must be set before CreateRegEntry runs, because its error handler writes to
        ' this log.
        errorlog.Source = "PrintApplication-Server"
        errorlog.MachineName = "."
        'To enable auditing in Windows server
        CreateRegEntry()
        errorlog.WriteEntry(" Invoke by Method ", EventLogEntryType.Information)
        Timerlogevents.Source = "PrintApplication-Timer"
        Timerlogevents.MachineName = "."

        'get the list of printers availabale in your device
        GetPrinterList()
        ' assign the event handler which gets fired when there is change of printer state in the queue
        AssignChangeFlagEvent()

        'Timer code 
        InvokeTimerToReadLogs()
        'end Timer code 

    End Sub

    ' Stop the Service
    Protected Overrides Sub OnStop()
    End Sub


    Public Sub CreateRegEntry()
        Try
            'set  up auditing for Windows server
            Dim subKey As Microsoft.Win32.RegistryKey
            Dim ObjRegistryKey As Microsoft.Win32.RegistryKey
            ' Creating this key under the EventLog services key registers the print service
            ' operational log under that name so that an EventLog can open it.
            ObjRegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\EventLog\", True)
            subKey = ObjRegistryKey.CreateSubKey("Microsoft-Windows-PrintService/Operational")
            subKey.SetValue("", "Microsoft-Windows-PrintService/Operational")
            ObjRegistryKey.Close()
            subKey.Close()
        Catch ex As System.Security.SecurityException
            errorlog.WriteEntry(ex.ToString, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub GetPrinterList()

        ' The printer list is read once at start; printers installed later are not watched until
        ' the service restarts.
        For Each s As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters

            lstPrinterList.Add(s)

        Next
    End Sub

    Private Sub AssignChangeFlagEvent()
        For Each strPrinterJob As String In lstPrinterList

            ' One monitor per printer; AddedPrinterJob relies on the sender being this component
            ' type.
            Dim PrintMonitorComponent As New PrinterMonitorComponent

            PrintMonitorComponent.AddPrinter(strPrinterJob)

            AddHandler PrintMonitorComponent.PrinterInformationChanged, AddressOf Me.AddedPrinterJob
        Next
    End Sub

    Public Sub InvokeTimerToReadLogs()
        Dim TimerInterval As Integer = 0
        ' The handler is attached only while the timer is stopped, which keeps a repeated call
        ' from adding a second Elapsed handler.
        If timer Is Nothing OrElse Not timer.Enabled Then
            ' A missing or non-numeric TimerInterval throws here and, as nothing catches it, out
            ' of OnStart. The value is in milliseconds.
            TimerInterval = Convert.ToInt32(ConfigurationManager.AppSettings.Item("TimerInterval").ToString())
            timer.Interval = TimerInterval
            AddHandler timer.Elapsed, AddressOf timer_Tick
            Timerlogevents.WriteEntry("Timer starting ", EventLogEntryType.Information)
            timer.Start()
        End If
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        Dim PrintTrackerEventlogs As New EventLog()
        Dim Copiesno As Integer = 0
        Dim isJobFound As Boolean = False
        Dim JobIdentifier, UserName, HostMachineName, hostIp, pages, PrinterDeviceName As String
        Dim Filename, PPaperSize As String
        Dim ColorTemp As String = ""

        JobIdentifier = ""
        Filename = ""
        PrinterDeviceName = ""
        UserName = ""
        HostMachineName = ""
        hostIp = ""
        pages = ""
        PPaperSize = ""
        Dim PrintJobSeven As List(Of Object)
        Dim PrintJobeight As List(Of Object)

        ' A single exception ends the whole tick, so the remaining entries of this batch are not
        ' saved on this tick.
        Try
            PrintTrackerEventlogs.Log = "Microsoft-Windows-PrintService/Operational"
            PrintTrackerEventlogs.MachineName = "."
            ' Only events from the last ten minutes, measured when the tick runs, are read; a job
            ' whose 307 event is older than that is never picked up here.
            PrintJobSeven = (From t In PrintTrackerEventlogs.Entries Where t.InstanceID = 307 And t.TimeGenerated >= DateTime.Now.AddMinutes(-10)).ToList()
            PrintJobeight = (From t In PrintTrackerEventlogs.Entries Where t.InstanceID = 805 And t.TimeGenerated >= DateTime.Now.AddMinutes(-10)).ToList()


            For Each entry As EventLogEntry In PrintJobSeven
                ' check for instance id is equal to print service eventlog start code 
                If entry.InstanceId = 307 Then
                    Timerlogevents.WriteEntry("307 event found in TimerLog ", EventLogEntryType.Information)
                    JobIdentifier = entry.ReplacementStrings(0) 'jobtrack identifier
                    Filename = entry.ReplacementStrings(1) 'file name
                    UserName = entry.ReplacementStrings(2) 'user name
                    HostMachineName = entry.ReplacementStrings(3) 'Host machine Name
                    PrinterDeviceName = entry.ReplacementStrings(4) ' printer name
                    pages = entry.ReplacementStrings(7) ' no of pages
                    hostIp = entry.ReplacementStrings(5) ' machine ip
                    timegenerated = entry.TimeGenerated ' Submitted Time
                    isJobFound = True
                    ' check for color printig
                    Timerlogevents.WriteEntry("307 event job details, JOBID: " + JobIdentifier.ToString(), EventLogEntryType.Information)
                    ' The first 805 event with the same job id supplies copies and colour mode;
                    ' any later match for that id is ignored because of Exit For.
                    For Each entry1 As EventLogEntry In PrintJobeight
                        If entry1.InstanceId = 805 Then
                            If JobIdentifier = entry1.ReplacementStrings(0) Then
                                Timerlogevents.WriteEntry("805 event temp job details, JOBID: " + JobIdentifier.ToString(), EventLogEntryType.Information)
                                Copiesno = Convert.ToInt32(entry1.ReplacementStrings(7))  'copies
                                Timerlogevents.WriteEntry("805 event in Timerlog: Copies Count " + Copiesno.ToString(), EventLogEntryType.Information)
                                ' Only the value "2" in the fourth field is treated as colour; any
                                ' other value, or no matching 805 event, leaves the job recorded
                                ' as not colour.
                                If entry1.ReplacementStrings(3) = "2" Then  ' color print
                                    ColorTemp = True
                                    Timerlogevents.WriteEntry("805 event in Timerlog: Color " + ColorTemp.ToString(), EventLogEntryType.Information)
                                Else
                                    ColorTemp = False ' different print driver or bw printer 
                                End If
                                Exit For
                            End If

                        End If
                    Next
                End If

                If isJobFound Then
                    ' An Integer compared with Nothing is compared with zero, so pages are
                    ' multiplied only when an 805 event gave a non-zero copy count, e.g. 5 pages ×
                    ' 2 copies gives "10".
                    If Copiesno <> Nothing Then
                        pages = Copiesno * CDbl(pages)
                    End If
                    ' Paper size is not read from the event log, so this path always stores an
                    ' empty paper size.
                    AddPrintJobDetails("TimerLog", JobIdentifier, Filename, PrinterDeviceName, pages, UserName, hostIp, HostMachineName, PPaperSize, ColorTemp)
                    ' These values are reset after each job so the next 307 entry cannot reuse this
                    ' job's copy count or colour.
                    isJobFound = False
                    Copiesno = 0
                    ColorTemp = ""
                End If

            Next
        Catch ex As System.Exception
            Timerlogevents.WriteEntry(ex.ToString(), EventLogEntryType.Error)
        Finally
            PrintTrackerEventlogs.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Once change in print job in queue method gets invoked  and we are getting the latest print job details
    ''' whenever the change in queue
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AddedPrinterJob(ByVal sender As Object, ByVal e As EventArgs)

        Try

            ' here we are calling another method to log the JOB Details
            GetJobDetails(DirectCast(sender, PrinterMonitorComponent).PrintJobs)
            GetPrintEventLogs()
        Catch ex As System.Exception
            errorlog.WriteEntry(ex.ToString(), EventLogEntryType.Error)

        End Try
    End Sub


    ''' <summary>
    ''' Get the Job Details for particular Job
    ''' </summary>
    ''' <param name="Printjobs"></param>
    ''' <remarks></remarks>
    Private Sub GetJobDetails(ByVal Printjobs As PrintJobCollection)
        ' These fields are shared: they are written here on queue changes and read later by
        ' GetPrintEventLogs and IterateEventLogEntries.
        Try
            ' Last() throws InvalidOperationException on an empty collection, which is logged
            ' below as information rather than as an error.
            JobId = Printjobs.Last().Value.JobId.ToString()
            fileName = Printjobs.Last().Value.Document
            deviceName = Printjobs.Last().Value.PrinterName
            PaperSize = Printjobs.Last().Value.PaperKind.ToString()
            IsColorPrinter = Printjobs.Last().Value.Color
            loggedinUser = Printjobs.Last().Value.UserName
        Catch ex As InvalidOperationException
            errorlog.WriteEntry("In Exception", EventLogEntryType.Information)
        Catch ex As System.Exception
            errorlog.WriteEntry(ex.ToString() + " JobID: " + JobId, EventLogEntryType.Error)
        End Try

    End Sub

    Public Sub GetPrintEventLogs()

        'if record is found donot iterate the Eventlogs for specified JobId

        Try
            errorlog.WriteEntry(" Starting GetPrintEventLogs", EventLogEntryType.Information)
            CopiesCount = 0

            'wait till the time  the specified record id found
            For i As Integer = 0 To 10 Step 1
                System.Threading.Thread.Sleep(1000)

                If Not isRecordFound Then
                    IterateEventLogEntries()
                Else
                    errorlog.WriteEntry(" In GetPrintEventLogs Server: Exiting For i value= " + i.ToString() + " Job id found:" + JobId, EventLogEntryType.Information)
                    Exit For
                End If

            Next
            errorlog.WriteEntry(" In GetPrintEventLogs Server: JOBID  " + JobId, EventLogEntryType.Information)

            'after the loop execution, inspect and verify whether the database has to be written 
            'For the specified JOBID found in evetlog, save the data to database 
            ' The flag is cleared here, not by the timer's saves, so a sweep cannot lose the job
            ' found above; the next search starts fresh even when this insert throws.
            If isRecordFound Then
                isRecordFound = False
                AddPrintJobDetails("Print Job Collection", JobId, fileName, deviceName, NoOfPages, loggedinUser, SystemIP, Machinename, PaperSize, IsColorPrinter)
            End If
        Catch ex As System.Exception
            errorlog.WriteEntry(ex.ToString() + " In GetPrinteventlogs- IsRecordFound: " + isRecordFound.ToString(), EventLogEntryType.Error)

        End Try

    End Sub


    Private Sub IterateEventLogEntries()

        Dim EventLogs As New EventLog()
        Try
            EventLogs.Log = "Microsoft-Windows-PrintService/Operational"
            EventLogs.MachineName = "."

            Dim printJobEntries As List(Of Object)
            ' Both event types are read in one pass over the last five minutes, so a 307 event and
            ' its 805 event can be matched within the same pass.
            printJobEntries = (From t In EventLogs.Entries Where (t.InstanceID = 307 Or t.InstanceID = 805) And t.TimeGenerated >= DateTime.Now.AddMinutes(-5)).ToList()

            errorlog.WriteEntry("In IterateEventLogEntries Server: JOBID Passed - " + JobId, EventLogEntryType.Information)

            For Each entry As System.Diagnostics.EventLogEntry In printJobEntries
                ' check for instance id is equal to print service eventlog start code 
                If entry.InstanceId = 307 Then
                    If entry.ReplacementStrings(0) = JobId Then
                        isRecordFound = True
                        loggedinUser = entry.ReplacementStrings(2)
                        Machinename = entry.ReplacementStrings(3)
                        deviceName = entry.ReplacementStrings(4)
                        NoOfPages = entry.ReplacementStrings(7) 'No of pages
                        SystemIP = entry.ReplacementStrings(5)
                        timegenerated = entry.TimeGenerated
                    End If
                End If

                If entry.InstanceId = 805 Then
                    If entry.ReplacementStrings(0) = JobId Then
                        CopiesCount = Convert.ToInt32(entry.ReplacementStrings(7))
                    End If
                End If
            Next

            ' Pages are multiplied by copies only for a non-zero copy count, e.g. "4" pages with 3
            ' copies gives "12".
            If CopiesCount <> Nothing Then
                NoOfPages = (Convert.ToInt32(NoOfPages) * CopiesCount).ToString
            End If

        Catch ex As System.Exception
            errorlog.WriteEntry(ex.ToString() + " IsRecordFound: " + isRecordFound.ToString(), EventLogEntryType.Error)

        Finally
            EventLogs.Dispose()
        End Try
    End Sub

    Private Sub AddPrintJobDetails(ByVal FromWhere As String, ByVal JobIdentifier As String, ByVal file As String, ByVal device As String, ByVal PagesNo As String, ByVal user As String, ByVal ip As String, ByVal machine As String, ByVal pagesize As String, ByVal colorproperty As String)
        Try
            Dim dataConn As String = ""
            dataConn = System.Configuration.ConfigurationManager.ConnectionStrings("KHPrintTrackerServerConn").ConnectionString.ToString()

            Using con As OleDbConnection = New OleDbConnection(dataConn)
                con.Open()

                errorlog.WriteEntry("AddPrintJobDetails: In Insert function- Server, JOBID: " + JobIdentifier + " From where: " + FromWhere, EventLogEntryType.Information)

                ' OLE DB passes stored procedure parameters by position, not by name, so this order
                ' must match the parameter order of the procedure.
                Dim sqlParams() As OleDbParameter = {
                 New OleDbParameter("@CASECODE", ""),
                New OleDbParameter("@HANDLER", ""),
                New OleDbParameter("@JOBID", JobIdentifier),
                New OleDbParameter("@FILENAME", file),
                New OleDbParameter("@DEVICENAME", device),
                New OleDbParameter("@NOOFPAGES", Convert.ToInt32(PagesNo.ToString())),
                New OleDbParameter("@LOGGEDINUSER", user),
                New OleDbParameter("@FUNCTION", "Insert"),
                New OleDbParameter("@STATUS", ""),
                New OleDbParameter("@SYSTEMIP", ip),
                New OleDbParameter("@MACHINENAME", machine),
                New OleDbParameter("@PageSize", pagesize),
                New OleDbParameter("@PrintColor", colorproperty)
            }


                Dim cmd As New OleDbCommand("ky_NETCONInsertPrintJobDetails", con)
                cmd.CommandType = CommandType.StoredProcedure


                ' The bound 12 covers all thirteen parameters above; it must change together with the
                ' array.
                For i = 0 To 12
                    cmd.Parameters.Add(sqlParams(i))
                Next

                errorlog.WriteEntry("AddPrintJobDetails: JOBID: " + JobIdentifier + " Filename: " + file + " Devicename: " + device + " noofpages: " + PagesNo +
                       " loggedinuser: " + user + " Machine Name: " + machine, EventLogEntryType.Information)

                Dim intReturn As Integer = cmd.ExecuteNonQuery()
                con.Close()
                errorlog.WriteEntry("AddPrintJobDetails: Details saved Server, JOBID: " + JobIdentifier + " intReturn : " + intReturn.ToString(), EventLogEntryType.Information)
            End Using

        Catch ex As System.Exception
            errorlog.WriteEntry(ex.ToString() + " JobID: " + JobIdentifier.ToString(), EventLogEntryType.Error)

        End Try

    End Sub

End Class
