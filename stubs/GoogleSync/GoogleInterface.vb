' Stand-in for the Google Calendar sync tool (googleinterface.exe): it talks to no calendar. It
' appends the arguments it was given (one line a run) to googlesync.log beside itself and exits.
Imports System.IO

Module GoogleInterface
    Sub Main(ByVal args As String())
        ' The library starts it by a path with a backslash in it (googlesync\googleinterface.exe).
        Dim folder = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar))
        File.AppendAllText(Path.Combine(folder, "googlesync.log"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
