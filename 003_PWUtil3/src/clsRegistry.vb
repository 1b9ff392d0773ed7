' Wraps Microsoft.Win32 registry access: reading and writing single values under a key path,
' listing subkey names and probing whether a key can be opened. Most errors turn into the caller's
' default, False or an empty result instead of exceptions. GetRegSubKeyNames has no handler, so
' its errors propagate. GetSettingExt and SaveSettingExt fix the root to HKEY_CURRENT_USER.
Option Strict Off
Option Explicit On

Imports microsoft.Win32
Imports VB = Microsoft.VisualBasic

Public Module clsRegistry

  Public Const REG_READ_ALLOWED As Short = 0
  Public Const REG_WRITE_ALLOWED As Short = 1

  Public Function EnumerateSections(ByVal hKey As RegistryKey, ByVal Section As String) As Collection
    Dim i As Integer
    Dim cnt As Collection
    Dim sections As String()
    Dim mainsection As RegistryKey

    Try
      ' If the key is missing, OpenSubKey returns Nothing and GetSubKeyNames then throws, so the
      ' caller gets an empty collection. An error in OpenSubKey itself leaves the result Nothing.
      mainsection = hKey.OpenSubKey(Section, False)
      cnt = New Collection
      sections = mainsection.GetSubKeyNames
      For i = 0 To UBound(sections)
        cnt.Add(sections(i))
      Next i
      mainsection.Close()
    Catch ex As Exception
    End Try
    EnumerateSections = cnt
  End Function

  Public Function GetSettingExt(ByVal regpath As String, ByVal Section As String, ByVal Key As String, ByVal defval As String) As String
    GetSettingExt = GetRegValue(Microsoft.Win32.Registry.CurrentUser, regpath, Section, Key, defval)
  End Function

  Public Function SaveSettingExt(ByVal regpath As String, ByVal Section As String, ByVal Key As String, ByVal setting As String) As Boolean
    SaveSettingExt = SetRegValue(Microsoft.Win32.Registry.CurrentUser, regpath, Section, Key, setting)
  End Function

  Public Function GetRegValue(ByVal hKey As RegistryKey, ByVal mainsection As String, ByVal subsection As String, ByVal Key As String, ByVal defval As Object) As Object
    Dim mainreg As RegistryKey

    Try
      ' A non-empty subsection is appended after a backslash. A missing key, a missing value or
      ' any error yields defval.
      If subsection <> "" Then mainsection = mainsection & "\" & subsection
      mainreg = hKey.OpenSubKey(mainsection, False)
      If Not (mainreg Is Nothing) Then
        GetRegValue = mainreg.GetValue(Key, defval)
        mainreg.Close()
      Else
        GetRegValue = defval
      End If
    Catch ex As Exception
      GetRegValue = defval
    End Try
  End Function

  Public Function SetRegValue(ByVal hKey As RegistryKey, ByVal mainsection As String, ByVal subsection As String, ByVal Key As String, ByVal value As Object) As Boolean
    Dim mainreg As RegistryKey

    Try
      SetRegValue = False
      If subsection <> "" Then mainsection = mainsection & "\" & subsection
      mainreg = hKey.OpenSubKey(mainsection, True)
      ' A missing key is created, and True is returned only after SetValue succeeds.
      If mainreg Is Nothing Then mainreg = hKey.CreateSubKey(mainsection)
      mainreg.SetValue(Key, value)
      mainreg.Close()
      SetRegValue = True
    Catch ex As Exception
      SetRegValue = False
    End Try
  End Function

  Public Function GetRegSubKeyNames(ByVal hKey As RegistryKey, ByVal key As String) As String()
    Dim reg As RegistryKey

    reg = hKey.OpenSubKey(key, False)
    If Not IsNothing(reg) Then
      GetRegSubKeyNames = reg.GetSubKeyNames
      reg.Close()
    Else
      ' A missing key shows a message box and returns Nothing; errors while opening are not
      ' caught.
      MsgBox("Registry-Eintrag nicht gefunden")
    End If
  End Function

  Public Function RegActionAllowed(ByVal hKey As RegistryKey, ByVal lpszSubKey As String, ByVal action As Short) As Boolean
    Dim reg As RegistryKey

    RegActionAllowed = False
    Try
      ' Write access is requested only for REG_WRITE_ALLOWED. True means OpenSubKey did not throw,
      ' which also holds for a missing key, since it then returns Nothing.
      reg = hKey.OpenSubKey(lpszSubKey, (action = REG_WRITE_ALLOWED))
      RegActionAllowed = True
      If Not reg Is Nothing Then reg.Close()
    Catch ex As Exception
    End Try
  End Function

End Module
