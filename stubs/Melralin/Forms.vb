' Stand-in for the maker's form libraries: the base form (melralin.solutions.swfrmBase) and the
' patient payment screen, as far as the library uses them.
Namespace melralin.solutions.swfrmBase

    ''' <summary>The base of the host's forms; FormActivated refreshes what the form shows.</summary>
    Public Class swfrmBase
        Inherits Form

        Public Overridable Sub FormActivated()
        End Sub
    End Class

End Namespace

Namespace melralin.solutions.chirowrite.patient

    ''' <summary>The patient payment screen, which the tab code recognises by its type.</summary>
    Public Class PatientPayment
        Inherits Form
    End Class

End Namespace
