Option Strict Off
Option Explicit On 
Public Module clsInifile
	''' <summary>
	''' ANSI variants, so non-ANSI characters do not survive.
	''' </summary>
	Public Declare Function WritePrivateProfileString Lib "kernel32"  Alias "WritePrivateProfileStringA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
	''' <summary>
	''' Managed stand-ins for the kernel32 profile read, reading the same INI format:
	''' [section] lines, key=value lines, ';' comments, section and key names without regard to
	''' case, one pair of enclosing quotes stripped from a value. Files are read as ANSI (code page
	''' 1252). Backslashes in the path are taken as the platform's separator. Unlike the kernel32
	''' calls, these take lpReturnedString ByRef.
	''' </summary>
	Private Function ReadIniLines(ByVal lpFileName As String) As System.Collections.Generic.List(Of String)
		Dim lines As New System.Collections.Generic.List(Of String)
		lpFileName = lpFileName.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
		If System.IO.File.Exists(lpFileName) Then
			lines.AddRange(System.IO.File.ReadAllLines(lpFileName, System.Text.Encoding.GetEncoding(1252)))
		End If
		Return lines
	End Function

	''' <summary>
	''' Returns the index of the [section] line, or -1.
	''' </summary>
	Private Function FindIniSection(ByVal lines As System.Collections.Generic.List(Of String), ByVal lpApplicationName As String) As Integer
		Dim i As Integer
		For i = 0 To lines.Count - 1
			If String.Compare(Trim(lines(i)), "[" & Trim(lpApplicationName) & "]", True) = 0 Then Return i
		Next i
		Return -1
	End Function

	''' <summary>
	''' Returns the index of the key's line inside the section starting at sectionline, or -1.
	''' </summary>
	Private Function FindIniKey(ByVal lines As System.Collections.Generic.List(Of String), ByVal sectionline As Integer, ByVal lpKeyName As String) As Integer
		Dim i As Integer
		Dim pos As Integer
		For i = sectionline + 1 To lines.Count - 1
			If Left(Trim(lines(i)), 1) = "[" Then Exit For
			pos = InStr(lines(i), "=")
			If pos > 0 AndAlso Left(Trim(lines(i)), 1) <> ";" Then
				If String.Compare(Trim(Left(lines(i), pos - 1)), Trim(lpKeyName), True) = 0 Then Return i
			End If
		Next i
		Return -1
	End Function

	''' <summary>
	''' Puts the value, or lpDefault when the section or key is missing, into lpReturnedString
	''' followed by a null, cut to nSize - 1 characters. Returns the number of characters copied.
	''' </summary>
	Private Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
		Dim lines As System.Collections.Generic.List(Of String) = ReadIniLines(lpFileName)
		Dim sec As Integer = FindIniSection(lines, lpApplicationName)
		Dim key As Integer = -1
		Dim value As String = lpDefault
		If sec >= 0 Then key = FindIniKey(lines, sec, lpKeyName)
		If key >= 0 Then
			value = Trim(Mid(lines(key), InStr(lines(key), "=") + 1))
			If Len(value) >= 2 AndAlso Left(value, 1) = """" AndAlso Right(value, 1) = """" Then
				value = Mid(value, 2, Len(value) - 2)
			End If
		End If
		If value Is Nothing Then value = ""
		If Len(value) > nSize - 1 Then value = Left(value, nSize - 1)
		lpReturnedString = value & Chr(0) & Mid(lpReturnedString, Len(value) + 2)
		Return Len(value)
	End Function

  Public Function SaveSettingIni(ByRef INIFILE As String, ByRef section As String, ByRef key As String, ByRef setting As String) As Boolean
    Try
      ' Reflects the API's return value; zero means the write failed.
      SaveSettingIni = (WritePrivateProfileString(section, key, setting, INIFILE) <> 0)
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
