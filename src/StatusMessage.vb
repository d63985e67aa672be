''' <summary>
''' A small window that tells the user to wait while the Google Calendar sync tool is being
''' configured (RunGoogleSyncConfig shows it and closes it).
''' </summary>
Public Class StatusMessage
    Inherits Form

    Public Sub New()
        Text = "Google Calendar"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ClientSize = New Size(320, 80)
        Controls.Add(New Label With {.Text = "Please wait while your Google Calendar is being set up...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub
End Class
