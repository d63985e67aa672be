''' <summary>Each Google sync command launches the sync tool with its arguments.</summary>
Public Class GoogleSyncTests
    Implements IDisposable

    ''' <summary>
    ''' The log in the googlesync folder gets one line per tool run. It and its lock file are
    ''' deleted so that each test counts only its own runs.
    ''' </summary>
    Private ReadOnly _log As String

    Public Sub New()
        ' The exe directory is set to the test assembly's folder with a trailing slash, so the
        ' googlesync folder that holds the log sits beside the assembly.
        swglobals.gApplicationExeDirectory = Path.GetDirectoryName(GetType(GoogleSyncTests).Assembly.Location) & "/"
        swglobals.gAccessTokenPath = "/tokens/office.json"
        _log = Path.Combine(swglobals.gApplicationExeDirectory, "googlesync", "googlesync.log")
        File.Delete(_log)
        File.Delete(_log & ".lock")
    End Sub

    ''' <summary>
    ''' Launches do not wait for the tool. This polls every 100 ms for up to 20 seconds. At the
    ''' deadline it returns whatever lines exist, or none, so a count assertion fails instead of
    ''' hanging.
    ''' </summary>
    Private Function WaitForRuns(count As Integer) As String()
        Dim deadline = Now.AddSeconds(20)
        Do
            If File.Exists(_log) Then
                Dim lines = File.ReadAllLines(_log)
                If lines.Length >= count OrElse Now > deadline Then Return lines
            ElseIf Now > deadline Then
                Return {}
            End If
            Threading.Thread.Sleep(100)
        Loop
    End Function

    <Fact>
    Public Sub EachCommandLaunchesTheToolWithItsArguments()
        globals.RunGoogleSyncAdd("doc@example.com", "17", "2026-12-15 09:00", "2026-12-15 09:30")
        Assert.Equal(1, WaitForRuns(1).Length)
        globals.RunGoogleSyncDelete("doc@example.com", "17", "ext-17")
        Assert.Equal(2, WaitForRuns(2).Length)
        globals.RunGoogleSyncUpdate("doc@example.com", "18", "ext-18", "2026-12-16 10:00", "2026-12-16 10:15")
        ' An update counts as two runs, a delete and an add, which brings the total to four.
        Assert.Equal(4, WaitForRuns(4).Length)
        globals.RunGoogleSyncQueue()
        Assert.Equal(5, WaitForRuns(5).Length)
        Using boxes As New MessageBoxes
            ' The config command returns True, shows no box, and logs command 0 with appointment
            ' id 0.
            Assert.True(globals.RunGoogleSyncConfig("doc@example.com"))
            Assert.Empty(boxes.Shown)
        End Using
        Dim runs = WaitForRuns(6)
        Assert.Equal({
            "command=1 file=/tokens/office.json appointmentid=17 email=doc@example.com externalid= appstart=2026-12-15 09:00 append=2026-12-15 09:30 debug=on",
            "command=3 file=/tokens/office.json appointmentid=17 email=doc@example.com externalid=ext-17 debug=on"}, runs.Take(2))
        ' An update starts its delete and its add at once, so they may finish in either order.
        Assert.Equal({
            "command=1 file=/tokens/office.json appointmentid=18 email=doc@example.com externalid= appstart=2026-12-16 10:00 append=2026-12-16 10:15 debug=on",
            "command=3 file=/tokens/office.json appointmentid=18 email=doc@example.com externalid=ext-18 debug=on"}, runs.Skip(2).Take(2).OrderBy(Function(run) run))
        Assert.Equal({
            "command=4",
            "command=0 file=/tokens/office.json appointmentid=0 email=doc@example.com externalid= debug=on"}, runs.Skip(4))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the shared token path so it does not carry into other tests.
        swglobals.gAccessTokenPath = ""
    End Sub
End Class
