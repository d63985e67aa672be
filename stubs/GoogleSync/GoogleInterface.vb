' Stand-in for the Google Calendar sync tool (googleinterface.exe): it talks to no calendar. It
' appends the arguments it was given (one line a run) to googlesync.log beside itself and exits.
Imports System.IO

Module GoogleInterface
    Sub Main(ByVal args As String())
        ' The library starts it by a path with a backslash in it (googlesync\googleinterface.exe).
        Dim folder = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar))
        ' An update launches two runs at once: a lock file (created only when absent) lets one write at a time.
        Dim log = Path.Combine(folder, "googlesync.log")
        For attempt = 1 To 400
            Try
                Using New FileStream(log & ".lock", FileMode.CreateNew)
                End Using
            Catch ex As IOException
                Threading.Thread.Sleep(25)
                Continue For
            End Try
            File.AppendAllText(log, String.Join(" ", args) & Environment.NewLine)
            File.Delete(log & ".lock")
            Exit For
        Next
    End Sub
End Module
