Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The body of a raw message or part: what follows the first empty line. The raw text holds one
''' character per byte, as PopClient reads it.
''' </summary>
Public Class MailBody

    Private mail As String

    Public Sub New(ByVal mail As String)
        Me.mail = mail
    End Sub

    Private ReadOnly Property Raw() As String
        Get
            Dim m As Match = MailHeader.Separator.Match(Me.mail)
            Return If(m.Success, Me.mail.Substring(m.Index + m.Length), "")
        End Get
    End Property

    ''' <summary>
    ''' The body decoded by the header's Content-Transfer-Encoding and charset.
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            Dim header As New MailHeader(Me.mail)
            Dim charset As Match = Regex.Match(header("Content-Type"), "charset=""?([^"";\s]+)", RegexOptions.IgnoreCase)
            Dim enc As Encoding = Encoding.GetEncoding(If(charset.Success, charset.Groups(1).Value, "iso-8859-1"))
            Select Case header("Content-Transfer-Encoding").Trim().ToLower()
                Case "base64"
                    Return enc.GetString(Convert.FromBase64String(Raw))
                Case "quoted-printable"
                    Return Decode(Unquote(Regex.Replace(Raw, "=\r?\n", "")), enc)
                Case Else
                    Return Decode(Raw, enc)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The parts between the boundary lines of a multipart body; an empty array otherwise.
    ''' </summary>
    Public Function Multiparts() As MailMultipart()
        Dim header As New MailHeader(Me.mail)
        Dim boundary As Match = Regex.Match(header("Content-Type"), "^\s*multipart/.*boundary=""?([^"";]+)", RegexOptions.IgnoreCase)
        If Not boundary.Success Then Return New MailMultipart() {}
        ' The first piece is the preamble and the last follows the closing boundary.
        Dim pieces As String() = Regex.Split(vbCrLf & Raw, "\r?\n--" & Regex.Escape(boundary.Groups(1).Value) & "[^\r\n]*\r?\n?")
        Return pieces.Skip(1).Take(pieces.Length - 2).Select(Function(p) New MailMultipart(p)).ToArray()
    End Function

    ' Turns the =XX escapes of quoted-printable text into the bytes they stand for.
    Friend Shared Function Unquote(ByVal s As String) As String
        Return Regex.Replace(s, "=([0-9A-Fa-f]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
    End Function

    ' Reads a string of one character per byte in the given charset.
    Friend Shared Function Decode(ByVal s As String, ByVal enc As Encoding) As String
        Return enc.GetString(Encoding.GetEncoding(28591).GetBytes(s))
    End Function

End Class
