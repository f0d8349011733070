Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit
Imports OhMyDog

Public Class Tests

    Private Const Key As String = "Software\OhMyDog"

    ' A scripted peer on 127.0.0.1: one connection, the greeting, then reply(line) for each line
    ' (Nothing answers nothing) until QUIT. Gives back the lines received.
    Private Shared Function Peer(ByVal port As Integer, ByVal greeting As String, ByVal reply As Func(Of String, String)) As Task(Of List(Of String))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Return Task.Run(Function() Serve(listener, greeting, reply))
    End Function

    Private Shared Function Serve(ByVal listener As TcpListener, ByVal greeting As String, ByVal reply As Func(Of String, String)) As List(Of String)
        Dim lines As New List(Of String)
        Using client As TcpClient = listener.AcceptTcpClient(), r As New StreamReader(client.GetStream()), w As New StreamWriter(client.GetStream())
            w.AutoFlush = True
            w.Write(greeting & vbCrLf)
            Do
                lines.Add(r.ReadLine())
                Dim answer As String = reply(lines.Last())
                If answer IsNot Nothing Then w.Write(answer & vbCrLf)
            Loop Until lines.Last() = "QUIT"
        End Using
        listener.Stop()
        Return lines
    End Function

    Private Shared Function SmtpPeer() As Task(Of List(Of String))
        Dim data As Boolean = False
        Return Peer(25, "220 test", Function(l)
                                        data = If(data, l <> ".", l = "DATA")
                                        Return If(l = "DATA", "354 go", If(data, Nothing, "250 OK"))
                                    End Function)
    End Function

    Private Shared Function PopPeer(ByVal ParamArray mails() As String) As Task(Of List(Of String))
        Return Peer(110, "+OK test", Function(l) If(l = "PASS wrong", "-ERR refused", If(l = "STAT", "+OK " & mails.Length & " 0", _
            If(l.StartsWith("RETR"), "+OK" & vbCrLf & mails(CInt(l.Substring(5)) - 1) & vbCrLf & ".", "+OK"))))
    End Function

    ' The main window, shown, with the mail settings pointed at the scripted peers.
    Private Shared Function MainWindow(ByVal pop3Server As String) As frmOhMyDog
        MyPath = Path.GetTempPath() & "OhMyDogTest"
        Directory.CreateDirectory(MyPath & "\OhMyDogWork")
        MailAddr = "owner@test" : SMTP = "127.0.0.1" : POP3 = pop3Server : Acct = "dog" : PWD = "bone"
        ReceiveAddr = "owner@test" : ReceiveSubject = "photo" : ReceiveContents = "please"
        MainWindow = New frmOhMyDog
        MainWindow.Show()
    End Function

    ' The mail that the SMTP peer received, with its JPEG checked.
    Private Shared Function Received(ByVal lines As List(Of String)) As Mail
        Received = New Mail(String.Join(vbCrLf, lines.SkipWhile(Function(l) l <> "DATA").Skip(1)))
        Assert.Contains("RCPT TO:<owner@test>", lines)
        Assert.StartsWith("image/jpeg", Received.Body.Multiparts()(1).Header("Content-Type"))
    End Function

    <Fact>
    Public Sub MailReadsHeaderBodyAndParts()
        Dim mail As New Mail("Subject: =?utf-8?B?44GK6KGM5YSA?= =?iso-2022-jp?B?GyRCJDMkcxsoQg==?=" & vbCrLf & _
            "Content-Type: multipart/mixed;" & vbCrLf & " boundary=""b1""" & vbCrLf & vbCrLf & "--b1" & vbCrLf & _
            "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & _
            "44GK6aGY44GE" & vbCrLf & "--b1" & vbCrLf & "Content-Transfer-Encoding: quoted-printable" & vbCrLf & vbCrLf & _
            "a=3Db=" & vbCrLf & "c" & vbCrLf & "..end" & vbCrLf & "--b1--" & vbCrLf)
        Dim parts() As MailMultipart = mail.Body.Multiparts()

        Assert.Equal("お行儀こん", mail.Header("subject"))
        Assert.Equal("", mail.Header("Cc"))
        Assert.Equal(2, parts.Length)
        Assert.Equal("お願い", parts(0).Body.Text)
        Assert.Equal("a=bc" & vbCrLf & ".end", parts(1).Body.Text)
        Assert.Empty(parts(1).Body.Multiparts())
    End Sub

    <Fact>
    Public Sub PopClientReadsAndDeletesMail()
        Dim server = PopPeer("Subject: one", "..two")
        Dim client As New PopClient("127.0.0.1")
        client.Login("dog", "bone")
        Assert.Equal(2, client.GetMailCount())
        Assert.Equal("..two" & vbCrLf, client.GetMail(2))
        client.DeleteMail(1)
        client.Close()
        Assert.Equal({"USER dog", "PASS bone", "STAT", "RETR 2", "DELE 1", "QUIT"}, server.Result)

        server = PopPeer()
        client = New PopClient("127.0.0.1")
        Assert.Equal("-ERR refused", Assert.Throws(Of PopClientException)(Sub() client.Login("dog", "wrong")).Message)
        client.Close()
    End Sub

    ' Starts main on an STA thread and closes its window.
    Private Shared Sub RunMain()
        Dim main As New Thread(AddressOf OhMyDog.OhMyDog.main)
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        Do Until Application.OpenForms.OfType(Of frmOhMyDog)().Any()
            Thread.Sleep(200)
        Loop
        Dim form As Form = Application.OpenForms(0)
        form.Invoke(New Action(AddressOf form.Close))
        main.Join()
    End Sub

    <Fact>
    Public Sub MainLoadsTheSettingsAndSavesThemOnClose()
        Dim yesterday As String = Now.AddDays(-1).ToString("G")
        RegAccess.SetReg(Key, "SMTP", "mail.test")
        RegAccess.SetReg(Key, "PWD", "bone")
        RegAccess.SetReg(Key, "LastDateTime", yesterday)
        RegAccess.DeleteReg(Key, "Acct")
        RunMain()

        Assert.True(Directory.Exists(MyPath & "\OhMyDogWork"))
        Assert.Equal("Yes", RegAccess.GetReg(Key, "InitialDone"))
        Assert.Equal(yesterday, LastDateTime.ToString("G"))
        Assert.NotEqual(yesterday, RegAccess.GetReg(Key, "LastDateTime"))
        Assert.Equal("mail.test", RegAccess.GetReg(Key, "SMTP"))
        Assert.Equal("", Registry.CurrentUser.OpenSubKey(Key).GetValue("Acct"))
        Assert.NotEqual("bone", RegAccess.GetReg(Key, "PWD"))
        PWD = ""
        RunMain()
        Assert.Equal("bone", PWD)
    End Sub

    <Fact>
    Public Sub DeleteRegRemovesAValue()
        RegAccess.SetReg(Key, "ReceiveAddr", "x@test")
        RegAccess.DeleteReg(Key, "ReceiveAddr")
        Assert.Equal("", RegAccess.GetReg(Key, "ReceiveAddr"))
    End Sub

    <Fact>
    Public Sub TimerSendsAPictureWhenTheTimeHasCome()
        Dim server = SmtpPeer()
        Using form As frmOhMyDog = MainWindow("")
            TimerEnable = True
            TimeValue = 5
            LastDateTime = Now.AddMinutes(-5)
            form.tmrCheck_Tick(Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(Subject2, Received(server.Result).Header("Subject"))
    End Sub

    <Fact>
    Public Sub RequestMailIsAnsweredAndDeleted()
        Dim pop3 = PopPeer("From: other@test" & vbCrLf & "Subject: photo" & vbCrLf & vbCrLf & "please", _
                           "From: Owner <owner@test>" & vbCrLf & "Subject: photo" & vbCrLf & vbCrLf & "please")
        Dim server = SmtpPeer()
        TimerEnable = False
        Using form As frmOhMyDog = MainWindow("127.0.0.1")
            form.tmrCheck_Tick(Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(Subject, Received(server.Result).Header("Subject"))
        Assert.Contains("DELE 2", pop3.Result)
        Assert.DoesNotContain("DELE 1", pop3.Result)
    End Sub

    <Fact>
    Public Sub FailedSendShowsItsCode()
        Using form As frmOhMyDog = MainWindow("")
            TimerEnable = True
            TimeValue = 0
            form.tmrCheck_Tick(Nothing, EventArgs.Empty)
            Assert.Contains("(M002)", form.lblStatus.Text)
        End Using
    End Sub

End Class
