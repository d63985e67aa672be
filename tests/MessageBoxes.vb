''' <summary>
''' Message boxes block under Xvfb. While a test runs, a Windows Forms timer on its thread closes
''' every open message box and keeps its text, so the test can assert on what the user was told.
''' </summary>
Public NotInheritable Class MessageBoxes
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly _timer As New Timer With {.Interval = 50}

    Public Sub New()
        AddHandler _timer.Tick, AddressOf CloseOpenBoxes
        _timer.Start()
    End Sub

    Private Sub CloseOpenBoxes(sender As Object, e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
            Shown.Add(TextOf(box))
            box.Close()
        Next
    End Sub

    Private Shared Function TextOf(box As Form) As String
        Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Return If(field Is Nothing, box.Text, CStr(field.GetValue(box)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
