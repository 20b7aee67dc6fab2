''' <summary>
''' Holds a version number and an Excel mode flag, and reads SEAGULL_PROG_1_0 from
''' HKCU\Software\B-Priberex, returning an empty string when that key is absent.
''' </summary>
Module Module2
    Public thisVersion As Integer = 11
    Public excel_mode As String = "1"

    Function getSeagull_prog() As String
        Dim rk As Microsoft.Win32.RegistryKey
        Dim sp As String
        rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\B-Priberex")
        If rk Is Nothing Then
            Return ""
        End If
        sp = CStr(rk.GetValue("SEAGULL_PROG_1_0"))
        rk.Close()
        Return sp
    End Function

End Module
