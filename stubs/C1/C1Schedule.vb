' Stand-in for ComponentOne's scheduler types (C1.Win.C1Schedule, C1.C1Schedule), built on
' Windows Forms: only the members the library calls.
Namespace C1.Win.C1Schedule

    ''' <summary>The scheduler control; the library only holds a reference to it.</summary>
    Public Class C1Schedule
        Inherits Control
    End Class

End Namespace

Namespace C1.C1Schedule

    ''' <summary>A keyed, coloured scheduler item; Key(0) is its id.</summary>
    Public MustInherit Class BaseObject
        Public Property Color As Color
        Public Property Text As String = ""
        Public ReadOnly Property Key As Object()

        Protected Sub New(ByVal id As Object)
            Key = New Object() {id}
        End Sub
    End Class

    Public Class Label
        Inherits BaseObject
        Public Sub New()
            MyBase.New(0)
        End Sub
        Public Sub New(ByVal id As Integer)
            MyBase.New(id)
        End Sub
    End Class

    Public Class Status
        Inherits BaseObject
        Public Sub New()
            MyBase.New(0)
        End Sub
        Public Sub New(ByVal id As Integer)
            MyBase.New(id)
        End Sub
    End Class

End Namespace
