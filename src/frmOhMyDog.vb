Imports System.IO
Imports System.Net.Mail

' The main window: camera preview, mail settings, timer send, requests by mail, help.
Public Class frmOhMyDog
    Inherits Form

    Friend WithEvents cboCamera As New ComboBox
    Friend WithEvents picCamera As New PictureBox
    Friend WithEvents chkTimer As New CheckBox
    Friend WithEvents nudTime As New NumericUpDown
    Friend WithEvents btnHelp As New Button
    Friend WithEvents tmrCheck As New Timer
    Friend lblStatus As New Label
    ' MailAddr, SMTP, POP3, Acct, PWD, ReceiveAddr, ReceiveSubject, ReceiveContents
    Private txtSettings(7) As TextBox
    Private HelpFile As String = Application.StartupPath & "\OhMyDog.hlp"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim captions() As String = {"メールアドレス", "SMTPサーバ", "POP3サーバ", "アカウント", "パスワード", "要求元アドレス", "要求件名", "要求本文"}

        For i As Integer = 0 To 7
            Me.Controls.Add(New Label With {.Text = captions(i), .Location = New Point(344, 15 + i * 28), .AutoSize = True})
            txtSettings(i) = New TextBox With {.Location = New Point(460, 12 + i * 28), .Width = 210}
            Me.Controls.Add(txtSettings(i))
        Next
        txtSettings(4).PasswordChar = "*"c
        cboCamera.SetBounds(12, 12, 320, 20)
        cboCamera.DropDownStyle = ComboBoxStyle.DropDownList
        picCamera.SetBounds(12, 40, 320, 240)
        picCamera.BorderStyle = BorderStyle.Fixed3D
        chkTimer.SetBounds(344, 240, 130, 24)
        chkTimer.Text = "タイマ送信(分)"
        nudTime.SetBounds(480, 240, 60, 20)
        nudTime.Maximum = 1440
        btnHelp.SetBounds(590, 238, 80, 26)
        btnHelp.Text = "ヘルプ"
        lblStatus.Dock = DockStyle.Bottom
        lblStatus.BorderStyle = BorderStyle.Fixed3D
        tmrCheck.Interval = 60000
        Me.Controls.AddRange(New Control() {cboCamera, picCamera, chkTimer, nudTime, btnHelp, lblStatus})
        Me.ClientSize = New Size(684, 316)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Text = "Oh, My Dog!!"
    End Sub

    Private Sub frmOhMyDog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim values() As String = {MailAddr, SMTP, POP3, Acct, PWD, ReceiveAddr, ReceiveSubject, ReceiveContents}
        Dim name As String
        Dim ver As String

        JpgName = "OhMyDog.jpg"
        TimeJpgName = "OhMyDogTimer.jpg"
        For i As Integer = 0 To 7
            txtSettings(i).Text = values(i)
            AddHandler txtSettings(i).TextChanged, AddressOf Setting_TextChanged
        Next
        chkTimer.Checked = TimerEnable
        nudTime.Value = TimeValue

        'キャプチャドライバの一覧
        For d As Short = 0 To 9
            name = Space(80)
            ver = Space(80)
            If capGetDriverDescriptionA(d, name, 80, ver, 80) Then
                cboCamera.Items.Add(name.Split(vbNullChar)(0).Trim())
            End If
        Next
        CamCount = cboCamera.Items.Count
        If CamCount > 0 Then cboCamera.SelectedIndex = 0
        tmrCheck.Start()
    End Sub

    Private Sub OpenCamera()
        iDevice = TargetCam
        hHwnd = capCreateCaptureWindowA(iDevice.ToString(), WS_VISIBLE Or WS_CHILD, 0, 0, 640, 480, picCamera.Handle.ToInt32, 0)
        If SendMessage(hHwnd, WM_CAP_DRIVER_CONNECT, iDevice, 0) <> 0 Then
            SendMessage(hHwnd, WM_CAP_SET_SCALE, 1, 0)
            SendMessage(hHwnd, WM_CAP_SET_PREVIEWRATE, 66, 0)
            SendMessage(hHwnd, WM_CAP_SET_PREVIEW, 1, 0)
            SetWindowPos(hHwnd, HWND_BOTTOM, 0, 0, picCamera.Width, picCamera.Height, SWP_NOMOVE Or SWP_NOZORDER)
        Else
            DestroyWindow(hHwnd)
            lblStatus.Text = "カメラに接続できません。(M004)"
        End If
    End Sub

    Private Sub CloseCamera()
        SendMessage(hHwnd, WM_CAP_DRIVER_DISCONNECT, iDevice, 0)
        DestroyWindow(hHwnd)
    End Sub

    Private Sub cboCamera_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboCamera.SelectedIndexChanged
        CloseCamera()
        TargetCam = cboCamera.SelectedIndex
        OpenCamera()
    End Sub

    ' Copies a frame from the camera and saves it as JPEG in the work folder.
    Private Function Snapshot(ByVal name As String) As String
        Dim path As String = MyPath & "\OhMyDogWork\" & name

        SendMessage(hHwnd, WM_CAP_EDIT_COPY, 0, 0)
        Dim frame As Bitmap = CType(Clipboard.GetDataObject().GetData(GetType(Bitmap)), Bitmap)
        Using fs As New FileStream(path, FileMode.Create)
            frame.Save(fs, Imaging.ImageFormat.Jpeg)
        End Using
        Return path
    End Function

    ' Mails a snapshot to MailAddr; a failure shows in the status line.
    Private Function SendPicture(ByVal mailSubject As String, ByVal mailBody As String, ByVal name As String) As Boolean
        Try
            Using msg As New MailMessage(MailAddr, MailAddr, mailSubject, mailBody), picture As New Attachment(Snapshot(name), "image/jpeg")
                picture.Name = name
                msg.Attachments.Add(picture)
                Dim client As New SmtpClient(SMTP, 25)
                client.Send(msg)
            End Using
            lblStatus.Text = Now.ToString("G") & " 送信しました。"
            Return True
        Catch ex As Exception
            lblStatus.Text = "メールを送信できません。(M002) " & ex.Message
            Return False
        End Try
    End Function

    ' Answers and deletes each request mail; other mails stay on the server.
    Private Sub CheckRequest()
        Try
            Dim pop As New PopClient(POP3)
            Try
                pop.Login(Acct, PWD)
                For n As Integer = 1 To pop.GetMailCount()
                    Dim request As New Mail(pop.GetMail(n))
                    Dim text As MailBody = request.Body
                    Dim parts() As MailMultipart = text.Multiparts()
                    If parts.Length > 0 Then text = parts(0).Body
                    If request.Header("From").Contains(ReceiveAddr) AndAlso request.Header("Subject").Contains(ReceiveSubject) _
                       AndAlso text.Text.Contains(ReceiveContents) AndAlso SendPicture(Subject, Body, JpgName) Then
                        pop.DeleteMail(n)
                    End If
                Next
            Finally
                pop.Close()
            End Try
        Catch ex As Exception
            lblStatus.Text = "メールを受信できません。(M003) " & ex.Message
        End Try
    End Sub

    Friend Sub tmrCheck_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrCheck.Tick
        CurrentDateTime = Now
        If TimerEnable AndAlso CurrentDateTime >= LastDateTime.AddMinutes(TimeValue) Then
            If SendPicture(Subject2, Body2, TimeJpgName) Then LastDateTime = CurrentDateTime
        End If
        If POP3 <> "" Then CheckRequest()
    End Sub

    Private Sub Setting_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        MailAddr = txtSettings(0).Text : SMTP = txtSettings(1).Text : POP3 = txtSettings(2).Text : Acct = txtSettings(3).Text
        PWD = txtSettings(4).Text : ReceiveAddr = txtSettings(5).Text : ReceiveSubject = txtSettings(6).Text
        ReceiveContents = txtSettings(7).Text
    End Sub

    Private Sub chkTimer_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkTimer.CheckedChanged
        TimerEnable = chkTimer.Checked
    End Sub

    Private Sub nudTime_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudTime.ValueChanged
        TimeValue = CInt(nudTime.Value)
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnHelp.Click
        WinHelpByStr(Me.Handle.ToInt32, HelpFile, HELP_CONTENTS, "")
    End Sub

    Private Sub frmOhMyDog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        tmrCheck.Stop()
        CloseCamera()
        WinHelpByStr(Me.Handle.ToInt32, HelpFile, HELP_QUIT, "")
    End Sub

End Class
