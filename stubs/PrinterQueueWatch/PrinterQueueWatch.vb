' Replacement for the PrinterQueueWatch library (not served by any registry): watches a CUPS
' printer's queue through libcups instead of the Windows spooler.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Public Class PrintJob
    Public Property JobId As Integer
    Public Property Document As String
    Public Property PrinterName As String
    Public Property PaperKind As PaperKind
    Public Property Color As Boolean
    Public Property UserName As String
End Class

' Keyed by job id; CUPS numbers jobs upwards, so the newest job is last.
Public Class PrintJobCollection
    Inherits SortedList(Of Integer, PrintJob)
End Class

Public Class PrinterMonitorComponent

    <StructLayout(LayoutKind.Sequential)>
    Private Structure CupsJob
        Public Id As Integer
        Public Dest, Title, User, Format As String
        Public State, Size, Priority As Integer
        Public CompletedTime, CreationTime, ProcessingTime As Long
    End Structure

    Private Declare Ansi Function cupsGetJobs Lib "libcups.so.2" (ByRef jobs As IntPtr, ByVal name As String, ByVal myjobs As Integer, ByVal whichjobs As Integer) As Integer
    Private Declare Sub cupsFreeJobs Lib "libcups.so.2" (ByVal count As Integer, ByVal jobs As IntPtr)

    Public Event PrinterInformationChanged As EventHandler

    Public Property PrintJobs As New PrintJobCollection

    ' Starts one polling loop for the printer; it raises PrinterInformationChanged from that loop,
    ' so a handler is never entered again before it returns.
    Public Sub AddPrinter(ByVal printerName As String)
        Dim since As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim watcher As New Threading.Thread(Sub() Watch(printerName, since)) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Private Sub Watch(ByVal printerName As String, ByVal since As Long)
        Dim lastIds As String = ""
        Do
            Threading.Thread.Sleep(500)
            Dim jobs As PrintJobCollection = ReadJobs(printerName, since)
            Dim ids As String = String.Join(",", jobs.Keys)
            If ids <> lastIds Then
                lastIds = ids
                Dim page As PageSettings = New PrinterSettings With {.PrinterName = printerName}.DefaultPageSettings
                For Each job As PrintJob In jobs.Values
                    job.PaperKind = page.PaperSize.Kind
                    job.Color = page.Color
                Next
                PrintJobs = jobs
                RaiseEvent PrinterInformationChanged(Me, EventArgs.Empty)
            End If
        Loop
    End Sub

    ' The jobs of the printer created since the watch began, completed ones included; paper and
    ' colour are filled in by Watch from the printer's default page settings.
    Private Shared Function ReadJobs(ByVal printerName As String, ByVal since As Long) As PrintJobCollection
        Dim result As New PrintJobCollection
        Dim list As IntPtr
        Dim count As Integer = cupsGetJobs(list, printerName, 0, -1)
        For i As Integer = 0 To count - 1
            Dim job As CupsJob = Marshal.PtrToStructure(Of CupsJob)(list + i * Marshal.SizeOf(GetType(CupsJob)))
            If job.CreationTime >= since Then
                result.Add(job.Id, New PrintJob With {.JobId = job.Id, .Document = job.Title, .PrinterName = printerName, .UserName = job.User})
            End If
        Next
        If count > 0 Then cupsFreeJobs(count, list)
        Return result
    End Function

End Class
