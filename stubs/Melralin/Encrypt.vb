' Stand-in for the maker's encryption helper (melralin.solutions.globals.Encrypt): the library
' only constructs it.
Namespace melralin.solutions.globals

    Public Class Encrypt
    End Class

End Namespace
