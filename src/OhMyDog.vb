' ***************************************************************
'                         Oh, My Dog!!
' ***************************************************************

Partial Module OhMyDog
    ' WinAPIデクレア
    Declare Function WinHelpByStr Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, _
                                                            ByVal dwData As String) As Integer
    Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Integer)
    Declare Function capCreateCaptureWindowA Lib "avicap32.dll" (ByVal lpszWindowName As String, _
                    ByVal dwStyle As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, _
                    ByVal nHeight As Short, ByVal hWndParent As Integer, ByVal nID As Integer) As Integer
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, _
                    ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hwnd As Integer, _
                    ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, _
                    ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Declare Function DestroyWindow Lib "user32" (ByVal hwnd As Integer) As Boolean

    Declare Function capGetDriverDescriptionA Lib "avicap32.dll" _
                    (ByVal wDriver As Short, ByVal lpszName As String, _
                    ByVal cbName As Integer, ByVal lpszVer As String, _
                    ByVal cbVer As Integer) As Boolean

    ' WinHelpByStr()のwCommandに渡す値はこんな感じ
    Public Const HELP_QUIT = &H2S
    Public Const HELP_INDEX = &H3S
    Public Const HELP_HELPONHELP = &H4S
    Public Const HELP_CONTEXTPOPUP = &H8I
    Public Const HELP_KEY = &H101S
    Public Const HELP_COMMAND = &H102I
    Public Const HELP_FINDER = &HBS
    Public Const HELP_CONTENTS = &H3I

    ''' <summary>
    ''' Capture messages are offsets from &amp;H400 (WM_USER); for example, WM_CAP_DRIVER_CONNECT is
    ''' &amp;H400 + 10 = &amp;H40A.
    ''' </summary>
    Public Const WM_CAP As Short = (&H400S)
    Public Const WM_CAP_DRIVER_CONNECT As Integer = (WM_CAP + 10)
    Public Const WM_CAP_DRIVER_DISCONNECT As Integer = (WM_CAP + 11)
    Public Const WM_CAP_EDIT_COPY As Integer = (WM_CAP + 30)
    Public Const WM_CAP_SET_PREVIEW As Integer = (WM_CAP + 50)
    Public Const WM_CAP_SET_PREVIEWRATE As Integer = (WM_CAP + 52)
    Public Const WM_CAP_SET_SCALE As Integer = (WM_CAP + 53)
    Public Const WS_CHILD As Integer = &H40000000
    Public Const WS_VISIBLE As Integer = &H10000000
    Public Const SWP_NOMOVE As Short = &H2S
    Public Const SWP_NOSIZE As Short = 1
    Public Const SWP_NOZORDER As Short = &H4S
    Public Const HWND_BOTTOM As Short = 1

    Public hHwnd As Integer
    Public RegMode As Boolean
    Public RegCode(9) As Integer
    Public RegName As String
    Public OverDue As Boolean
    Public RegDate As Date
    Public iDevice As Integer = 0

    Public Nen As String
    Public Tsuki As String
    Public Nichi As String
    Public Ji As String
    Public Hun As String
    Public Byo As String

    Public MailAddr As String
    Public SMTP As String
    Public POP3 As String
    Public Acct As String
    Public PWD As String
    Public ReceiveAddr As String
    Public ReceiveSubject As String
    Public ReceiveContents As String

    Public Const Subject As String = "ご主人様"
    Public Const Body As String = "寂しいです。" & ControlChars.CrLf & "早く帰ってきて下さい。"
    Public Const Subject2 As String = "ご主人様（タイマ送信）"
    Public Const Body2 As String = "タイマ送信です。" & ControlChars.CrLf & "早く帰ってあげましょう。"

    Public TargetCam As Integer
    Public CamCount As Integer
    Public JpgName As String

    Public MyPath As String
    Public bobj As Object
    Public LastDateTime As Date
    Public CurrentDateTime As Date
    Public TimerEnable As Boolean
    Public PrintData As String
    Public TimeValue As Integer
    Public TimeJpgName As String

    <STAThread()> _
    Public Sub main()
        ' GetProcessesByName includes this process, so a single copy gives an array with UBound 0.
        ' Any other count means another process of the same name is running, and this one ends.
        If UBound(Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName)) <> 0 Then
            MsgBox("OhMyDogは既に起動されています。(M001)", MsgBoxStyle.OkOnly, "Oh, My Dog!!")
            End
        End If

        ' The work folder is under the all-users data folder, while settings go to the current
        ' user's registry.
        MyPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\OhMyDog"

        ' Must follow the MyPath assignment, since it creates the work folders under it.
        SyokaiCheck()

        'レジストリチェック

        RegCheck()

        'スプラッシュスクリーンの表示
        My.Forms.frmSplash.Show()
        ' No message loop runs yet, so Refresh forces the splash to paint before the blocking
        ' Sleep call.
        My.Forms.frmSplash.Refresh()

        Dim mainForm As New frmOhMyDog

        ' Blocks this thread for 700 ms to keep the splash on screen, so startup takes at least
        ' this long.
        Sleep(700)

        'スプラッシュスクリーンを閉じる
        My.Forms.frmSplash.Close()

        Application.Run(mainForm)

        ' Runs only after Application.Run returns, when the main form closes; mail settings
        ' changed during the run are written to the registry only here.
        DataSave()
    End Sub
    Private Sub SyokaiCheck()
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim OK As Boolean

        s1 = "Software\OhMyDog"
        s2 = "InitialDone"
        s3 = RegAccess.GetReg(s1, s2)

        ' The flag is written once; later runs find "Yes" and skip the write.
        If s3 <> "Yes" Then
            s1 = "Software\OhMyDog"
            s2 = "InitialDone"
            s3 = "Yes"
            OK = RegAccess.SetReg(s1, s2, s3)
        End If

        'ワークディレクトリ不存在ならば作成する。

        If Not System.IO.Directory.Exists(MyPath) Then
            System.IO.Directory.CreateDirectory(MyPath)
        End If

        If Not System.IO.Directory.Exists(MyPath & "\OhMyDogWork") Then
            System.IO.Directory.CreateDirectory(MyPath & "\OhMyDogWork")
        End If

        '昔ならば最後に動いた時刻を取得する。
        'なければ現在時刻を入れる

        s2 = "Software\OhMyDog"
        ' Here s2 holds the key path and s1 the value name, the reverse of the lines above.
        s1 = "LastDateTime"
        s3 = RegAccess.GetReg(s2, s1)

        If s3 <> "" Then
            ' Parses with the current culture, matching the "G" format used when the value is
            ' written.
            LastDateTime = Date.Parse(s3)
            ' A stored time earlier than now stays in LastDateTime, and this run's time is written
            ' back for the next run.
            If LastDateTime < Now Then
                s3 = Now.ToString("G")
                s2 = "Software\OhMyDog"
                s1 = "LastDateTime"
                OK = RegAccess.SetReg(s2, s1, s3)
            End If
        Else
            s3 = Now.ToString("G")
            LastDateTime = Now
            s2 = "Software\OhMyDog"
            s1 = "LastDateTime"
            OK = RegAccess.SetReg(s2, s1, s3)
        End If


    End Sub

    Private Sub DataSave()
        Dim s1 As String
        Dim s2 As String
        Dim OK As Boolean

        'Mail関連の設定値をSaveする

        s2 = "Software\OhMyDog"
        s1 = "MailAddr"
        OK = RegAccess.SetReg(s2, s1, MailAddr)


        s2 = "Software\OhMyDog"
        s1 = "SMTP"
        OK = RegAccess.SetReg(s2, s1, SMTP)

        s2 = "Software\OhMyDog"
        s1 = "POP3"
        OK = RegAccess.SetReg(s2, s1, POP3)

        s2 = "Software\OhMyDog"
        s1 = "Acct"
        OK = RegAccess.SetReg(s2, s1, Acct)

        s2 = "Software\OhMyDog"
        s1 = "PWD"
        ' The password is kept encrypted for the current user; RegCheck decrypts it.
        OK = RegAccess.SetReg(s2, s1, Convert.ToBase64String(Security.Cryptography.ProtectedData.Protect( _
            Text.Encoding.UTF8.GetBytes(PWD), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)))

        s2 = "Software\OhMyDog"
        s1 = "ReceiveSubject"
        OK = RegAccess.SetReg(s2, s1, ReceiveSubject)

        s2 = "Software\OhMyDog"
        s1 = "ReceiveContents"
        OK = RegAccess.SetReg(s2, s1, ReceiveContents)

        s2 = "Software\OhMyDog"
        s1 = "ReceiveAddr"
        OK = RegAccess.SetReg(s2, s1, ReceiveAddr)

    End Sub
End Module
