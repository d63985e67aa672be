' Stand-in for the SocketTools mail components (MailMessage, SmtpClient, DnsClient). Initialize
' is their licence check: it always refuses here, and an unlicensed component refuses every
' call after it, with a LastErrorString that says so. No mail is composed, resolved or sent.
Namespace SocketTools

    Public MustInherit Class LicensedComponent
        Private Const NotLicensed As String = "This component is not licensed: the runtime licence key was refused."

        Public Property LastErrorString As String = NotLicensed

        ''' <summary>The licence check. No key is accepted.</summary>
        Public Function Initialize(ByVal licenseKey As String) As Boolean
            LastErrorString = NotLicensed
            Return False
        End Function

        Protected Function Refuse() As Boolean
            LastErrorString = NotLicensed
            Return False
        End Function
    End Class

    Public Class MailMessage
        Inherits LicensedComponent

        Public Enum MimeCharacterSet
            charsetDefault = 0
            charsetUTF8 = 1
        End Enum

        Public Enum MimeEncoding
            encodingDefault = 0
            encodingQuoted = 1
        End Enum

        Public ReadOnly Property Message As String = ""

        Public Function ComposeMessage(ByVal from As String, ByVal [to] As String, ByVal cc As String, ByVal bcc As String,
                                       ByVal subject As String, ByVal body As String, ByVal attachment As String,
                                       ByVal charset As MimeCharacterSet, ByVal encoding As MimeEncoding) As Boolean
            Return Refuse()
        End Function
    End Class

    Public Class SmtpClient
        Inherits LicensedComponent

        <Flags>
        Public Enum SmtpOptions
            optionNone = 0
            optionSecureExplicit = 4096
            optionSecureImplicit = 8192
        End Enum

        Public Property HostName As String
        Public Property RemotePort As Integer
        Public Property Extended As Boolean
        Public Property UserName As String
        Public Property Password As String
        Public Property Secure As Boolean
        Public Property Options As SmtpOptions
        ''' <summary>Never connected: Connect is refused without a licence.</summary>
        Public ReadOnly Property IsConnected As Boolean = False

        Public Function Connect() As Boolean
            Return Refuse()
        End Function

        Public Function SendMessage(ByVal sender As String, ByVal recipient As String, ByVal message As String) As Boolean
            Return Refuse()
        End Function

        Public Sub Disconnect()
        End Sub
    End Class

    Public Class DnsClient
        Inherits LicensedComponent
    End Class

End Namespace
