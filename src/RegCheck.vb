Partial Module OhMyDog

    ''' <summary>
    ''' Reads back the eight mail settings that DataSave writes; one never saved reads as "".
    ''' </summary>
    Private Sub RegCheck()
        Dim s2 As String = "Software\OhMyDog"

        'Mail関連の設定値をLoadする

        MailAddr = RegAccess.GetReg(s2, "MailAddr")
        SMTP = RegAccess.GetReg(s2, "SMTP")
        POP3 = RegAccess.GetReg(s2, "POP3")
        Acct = RegAccess.GetReg(s2, "Acct")
        PWD = RegAccess.GetReg(s2, "PWD")
        ReceiveSubject = RegAccess.GetReg(s2, "ReceiveSubject")
        ReceiveContents = RegAccess.GetReg(s2, "ReceiveContents")
        ReceiveAddr = RegAccess.GetReg(s2, "ReceiveAddr")
    End Sub

End Module
