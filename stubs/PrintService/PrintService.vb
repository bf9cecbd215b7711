' Stand-in for the Windows print service writing its operational log as it prints: the CUPS
' backend of the test printer (khprint) runs this for each job and writes its 307 and 805 events.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Module PrintService

    ' CUPS passes: job id, user, title, copies, options and, where it has one, the file to print.
    Sub Main(ByVal args() As String)
        Dim data As String = If(args.Length > 5, File.ReadAllText(args(5)), Console.In.ReadToEnd())
        ' Pages are separated by form feeds.
        Dim pages As Integer = data.TrimEnd(ChrW(12)).Split(ChrW(12)).Length
        Dim host As String = Regex.Match(args(4), "job-originating-host-name=(\S+)").Groups(1).Value
        Dim address As String = Dns.GetHostAddresses(host)(0).ToString()
        Dim color As String = If(Regex.IsMatch(args(4), "print-color-mode=color\b"), "2", "1")
        Dim log As New EventLog("Microsoft-Windows-PrintService/Operational", ".", "Microsoft-Windows-PrintService")
        log.WriteEvent(New EventInstance(307, 0), args(0), args(2), args(1), host, Environment.GetEnvironmentVariable("PRINTER"), address, data.Length.ToString(), pages.ToString())
        log.WriteEvent(New EventInstance(805, 0), args(0), "", "", color, "", "", "", args(3))
    End Sub

End Module
