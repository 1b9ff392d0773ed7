' Mono keeps one open handle per key path, and deleting a tree drops only the handle of the key it names:
' a child key created again later writes into its deleted folder. So each key is deleted by its own path,
' spelled as the parts spell it.
Module RegistryCleanup
    Sub DeleteKeyTree(ByVal path As String)
        path = path.Replace("\\", "\").TrimEnd("\"c)
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(path)
        If key Is Nothing Then Exit Sub
        Dim names() As String = key.GetSubKeyNames()
        key.Close()
        For Each name As String In names
            DeleteKeyTree(path & "\" & name)
        Next
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(path, False)
    End Sub
End Module
