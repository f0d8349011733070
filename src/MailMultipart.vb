''' <summary>
''' Keeps the raw text unchanged; each property read builds a new MailHeader or MailBody.
''' </summary>
Public Class MailMultipart

    Private mail As String

    Public Sub New(ByVal mail As String)
        Me.mail = mail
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
