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

    ''' <summary>A tab page with its own tab colours; TabIndex is its position in the strip.</summary>
    Public Class C1DockingTabPage
        Inherits TabPage

        Public Property TabBackColor As Color
        Public Property TabBackColorSelected As Color

        Public Shadows Property TabIndex As Integer
            Get
                Dim strip = TryCast(Parent, TabControl)
                If strip Is Nothing Then Return MyBase.TabIndex
                Return strip.TabPages.IndexOf(Me)
            End Get
            Set(value As Integer)
                MyBase.TabIndex = value
            End Set
        End Property
    End Class

End Namespace
