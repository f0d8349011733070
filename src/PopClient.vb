Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A POP3 client on port 110. Lines are read one character per byte, so a mail comes back as
''' its raw text. Every -ERR reply throws PopClientException carrying the server's line.
''' </summary>
Public Class PopClient

    Private client As TcpClient
    Private reader As StreamReader
    Private writer As StreamWriter

    Public Sub New(ByVal server As String)
        client = New TcpClient(server, 110)
        reader = New StreamReader(client.GetStream(), Encoding.GetEncoding(28591))
        writer = New StreamWriter(client.GetStream(), Encoding.GetEncoding(28591))
        writer.NewLine = vbCrLf
        writer.AutoFlush = True
        Reply()
    End Sub

    Private Function Reply() As String
        Dim line As String = reader.ReadLine()
        If line Is Nothing OrElse Not line.StartsWith("+OK") Then
            Throw New PopClientException(line)
        End If
        Return line
    End Function

    Private Function Command(ByVal line As String) As String
        writer.WriteLine(line)
        Return Reply()
    End Function

    Public Sub Login(ByVal user As String, ByVal password As String)
        Command("USER " & user)
        Command("PASS " & password)
    End Sub

    Public Function GetMailCount() As Integer
        Return CInt(Command("STAT").Split(" "c)(1))
    End Function

    ''' <summary>
    ''' The raw text between the +OK line and the closing "." line; dot-stuffing is left for
    ''' Mail to undo.
    ''' </summary>
    Public Function GetMail(ByVal n As Integer) As String
        Dim mail As New StringBuilder
        Dim line As String

        Command("RETR " & n)
        line = reader.ReadLine()
        Do Until line Is Nothing OrElse line = "."
            mail.Append(line).Append(vbCrLf)
            line = reader.ReadLine()
        Loop
        Return mail.ToString()
    End Function

    Public Sub DeleteMail(ByVal n As Integer)
        Command("DELE " & n)
    End Sub

    Public Sub Close()
        Try
            Command("QUIT")
        Finally
            client.Close()
        End Try
    End Sub

End Class
