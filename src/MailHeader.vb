Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The header of a raw message or part: the lines before the first empty line, folded lines
''' joined. Item gives a field's value with its RFC 2047 encoded words decoded.
''' </summary>
Public Class MailHeader

    ' The empty line that ends the header; a part with no header starts with it.
    Friend Shared ReadOnly Separator As New Regex("(?:^|\r?\n)\r?\n")

    Private header As String

    Public Sub New(ByVal mail As String)
        Dim m As Match = Separator.Match(mail)
        Me.header = Regex.Replace(If(m.Success, mail.Substring(0, m.Index), mail), "\r?\n[ \t]+", " ")
    End Sub

    ''' <summary>
    ''' The field's value, the name matched without regard to case; "" when the field is absent.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As String
        Get
            Dim m As Match = Regex.Match(Me.header, "^" & Regex.Escape(name) & ":[ \t]*([^\r\n]*)", _
                                         RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If Not m.Success Then Return ""
            ' White space between two encoded words is dropped.
            Dim value As String = Regex.Replace(m.Groups(1).Value, "(\?=)\s+(=\?)", "$1$2")
            Return Regex.Replace(value, "=\?([^?]+)\?([BbQq])\?([^?]*)\?=", AddressOf DecodeWord)
        End Get
    End Property

    Private Shared Function DecodeWord(ByVal m As Match) As String
        Dim enc As Encoding = Encoding.GetEncoding(m.Groups(1).Value)
        If m.Groups(2).Value.ToUpper() = "B" Then
            Return enc.GetString(Convert.FromBase64String(m.Groups(3).Value))
        End If
        Return MailBody.Decode(MailBody.Unquote(m.Groups(3).Value.Replace("_", " ")), enc)
    End Function

End Class
