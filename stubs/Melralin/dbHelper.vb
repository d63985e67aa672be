' Stand-in for the maker's data-access helper (melralin.solutions.swdbhelper): runs each
' statement as a real SqlCommand on the connection it is given.
Namespace melralin.solutions.swdbhelper

    Public Class dbHelper

        Public Shared Function ExecuteReader(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String) As SqlDataReader
            Using cmd As New SqlCommand(commandText, connection)
                cmd.CommandType = commandType
                Return cmd.ExecuteReader()
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String) As Integer
            Using cmd As New SqlCommand(commandText, connection)
                cmd.CommandType = commandType
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
