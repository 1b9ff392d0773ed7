Option Strict Off
Option Explicit On 
Module modInifile
	''' <summary>
	''' ANSI variants, so non-ANSI characters do not survive.
	''' </summary>
	Public Declare Function WritePrivateProfileString Lib "kernel32"  Alias "WritePrivateProfileStringA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
	Public Declare Function GetPrivateProfileString Lib "kernel32"  Alias "GetPrivateProfileStringA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

  Public Function SaveSettingIni(ByRef INIFILE As String, ByRef section As String, ByRef key As String, ByRef setting As String) As Boolean
    Try
      WritePrivateProfileString(section, key, setting, INIFILE)
      ' Reflects only whether the call raised an exception, not the API's return value.
      SaveSettingIni = True
    Catch ex As Exception
      SaveSettingIni = False
    End Try
  End Function

  Public Sub GetIniString(ByRef INIFILE As String, ByRef section As String, ByRef setting As String, ByRef defval As String, ByRef entry As String)
    Dim dummy As String
    Dim i As Integer

    Try
      ' The buffer is one character longer than the size passed, so the API never fills it
      ' completely.
      dummy = Space(1025)
      If setting <> "" Then
        GetPrivateProfileString(section, setting, defval, dummy, 1024, INIFILE)
        If Mid(dummy, 1, 1) <> Chr(0) Then
          ' Cuts the value at the first null. Everything after it is unused buffer.
          entry = Mid(dummy, 1, InStr(dummy, Chr(0)) - 1)
        Else
          entry = ""
        End If
      Else
        i = 0
        ' With an empty setting, key "0" is read and the raw 1025-character buffer is returned
        ' with its padding.
        GetPrivateProfileString(section, CStr(i), defval, dummy, 1024, INIFILE)
        entry = dummy
      End If
    Catch ex As Exception
    End Try
  End Sub


  Public Function GetSettingIni(ByRef file As String, ByRef section As String, ByRef inikey As String, ByRef defval As String) As String
    Dim e As String
    ' e starts as Nothing, so an exception inside makes the result Nothing.
    Call GetIniString(file, section, inikey, defval, e)
    GetSettingIni = e
  End Function
End Module
