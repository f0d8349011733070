Imports System.Text.RegularExpressions

Public Class Mail

    Private mail As String

    Public Sub New(ByVal mail As String)
        ' Undoes POP3 dot-stuffing after each line break, for example CRLF "..x" becomes CRLF
        ' ".x".
        Me.mail = Regex.Replace(mail, "\r\n\.\.", vbCrLf & ".")
    End Sub

    Public ReadOnly Property Header() As MailHeader
        Get
            Return New MailHeader(Me.mail)
        End Get
    End Property

    Public ReadOnly Property Body() As MailBody
        Get
            Return New MailBody(Me.mail)
        End Get
    End Property

End Class
