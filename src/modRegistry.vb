' Keeps per-user settings under one fixed key in HKEY_CURRENT_USER. Both methods open that key
' writable, create it if it is missing, read or write one named value, then close it.
Imports Microsoft.Win32

Public Module modRegistry

    Public strBaseRegistryKey As String = "SOFTWARE\\Valsatro\\iTunesPlaylistExport\\1.0"

    Public Function GetRegistryKeyValue(ByVal strKeyName As String)
        Dim objReturn As Object = ""
        Try
            Dim objRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strBaseRegistryKey, True)
            If objRegKey Is Nothing Then
                objRegKey = Registry.CurrentUser.CreateSubKey(strBaseRegistryKey)
            End If
            If Not objRegKey Is Nothing Then
                ' A missing value yields "", and any registry failure is swallowed by the empty
                ' Catch, so callers get "" either way.
                objReturn = objRegKey.GetValue(strKeyName, "")
            End If
            objRegKey.Close()
        Catch
        End Try

        Return (objReturn)
    End Function
    Public Sub SetRegistryValue(ByVal strKeyName As String, ByVal strValue As Object)
        ' Converting first stores every value as a string, so 4 is saved as "4".
        strValue = strValue.ToString

        Dim objRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strBaseRegistryKey, True)
        If objRegKey Is Nothing Then
            objRegKey = Registry.CurrentUser.CreateSubKey(strBaseRegistryKey)
        End If
        If Not objRegKey Is Nothing Then
            objRegKey.SetValue(strKeyName, strValue)
        End If
        objRegKey.Close()
    End Sub

End Module
