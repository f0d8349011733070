Imports Microsoft.Win32

Module RegAccess

    ''' <summary>
    ''' Reads only under HKEY_CURRENT_USER. It returns "" when the key or value is missing, so a
    ''' missing value and an empty one look the same.
    ''' </summary>
    Public Function GetReg(ByRef key As String, ByRef nm As String) As String
        Dim configSubKey As RegistryKey

        Dim itm As String

        configSubKey = Registry.CurrentUser.OpenSubKey(key)

        GetReg = ""

        If configSubKey Is Nothing Then
        Else
            itm = CStr(configSubKey.GetValue(nm))
            If itm <> vbNullString Then
                GetReg = itm
            End If
            configSubKey.Close()
        End If

    End Function
    Public Function SetReg(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean
        Dim configSubKey As RegistryKey

        ' CreateSubKey opens the key or creates it; True comes back whenever no exception is
        ' raised.
        configSubKey = Registry.CurrentUser.CreateSubKey(key)
        configSubKey.SetValue(nm, data)
        SetReg = True
        configSubKey.Close()

    End Function

    Public Function DeleteReg(ByRef key As String, ByRef nm As String) As Boolean

        Dim configSubKey As RegistryKey

        configSubKey = Registry.CurrentUser.OpenSubKey(key, True)
        configSubKey.DeleteValue(nm, False)
        ' Removes both a value and a subkey named nm; False means a missing one raises no error.
        configSubKey.DeleteSubKey(nm, False)
        DeleteReg = True
        configSubKey.Close()

    End Function

End Module
