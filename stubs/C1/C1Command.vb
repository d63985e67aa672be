' Stand-in for ComponentOne's C1.Win.C1Command docking tab, built on Windows Forms' TabControl:
' only the members the library calls.
Namespace C1.Win.C1Command

    ''' <summary>The main tab strip: a TabControl whose pages are C1DockingTabPage.</summary>
    Public Class C1DockingTab
        Inherits TabControl

        ''' <summary>Removes the page from the strip and disposes it.</summary>
        Public Sub Close(ByVal page As TabPage)
            TabPages.Remove(page)
            page.Dispose()
        End Sub
    End Class

    ''' <summary>A tab page with its own tab colours.</summary>
    Public Class C1DockingTabPage
        Inherits TabPage

        Public Property TabBackColor As Color
        Public Property TabBackColorSelected As Color
    End Class

End Namespace
