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
        ' DataSave keeps the password encrypted; one saved before that, or none, reads as it stands.
        Try
            PWD = Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect( _
                Convert.FromBase64String(PWD), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As FormatException
        Catch ex As Security.Cryptography.CryptographicException
        End Try
        ReceiveSubject = RegAccess.GetReg(s2, "ReceiveSubject")
        ReceiveContents = RegAccess.GetReg(s2, "ReceiveContents")
        ReceiveAddr = RegAccess.GetReg(s2, "ReceiveAddr")
    End Sub

End Module
