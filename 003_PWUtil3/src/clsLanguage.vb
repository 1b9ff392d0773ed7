' Finds the language description files named by langdesfile, keeps one entry per accepted file
' plus the built-in default language, and reads translated texts from the selected language's INI
' file. LangInit runs once from the constructor, fills parallel arrays and moves the default
' language to the first slot before selecting it. LangSet then copies one slot into Language,
' LanguageDatabase, LanguageLCID and the private file path that GetString and LangGetString read.
' Languages can be selected by index, LCID, display name or extension, and each of these selectors
' ends in LangSet.
Option Strict Off
Option Explicit On

Imports microsoft.Win32
Imports System.Windows.Forms
Imports System.IO
Imports VB = Microsoft.VisualBasic

Public Class clsLanguage
	Private Const MAINSECTION As String = "Main"
	Private m_PACTware As clsPACTware
	Private m_StdHelpFile As String
	Private m_DefLCID As Integer
	Public Language As String
	Public LanguageDatabase As String
	Public LanguageLCID As Integer
	Private langfile As String
  Private LangLanguage As String
  ''' <summary>
  ''' LangTypes through LangExts are parallel arrays filled from slot 1 to LangAnz, and slot 0 stays
  ''' unused. A public 0-based index i therefore reads slot i + 1, and after LangInit slot 1 always
  ''' holds the default language.
  ''' </summary>
  Private LangTypes() As String
  Private LangFiles() As String
  Public LangLCIDs() As Integer
  Private LangDatabase() As String
  Private LangHelpFile() As String
	Private LangIndex As Short
	Private LangAktFile As String
	Public LangAnz As Short
  Public LangExts() As String

	''' <summary>
	''' Reads the part's language files (langdesfile.* with a [Main] section naming Language, File,
	''' Help, DatabaseLang and LCID in hex) from the PACTware folder's LANGUAGE folder, the PACTware
	''' folder or the startup folder. defext/deftype/deflcid describe the built-in default language,
	''' which needs no file: its texts are the defaults the callers pass to GetString.
	''' </summary>
	Public Sub New(ByVal pactware As clsPACTware, ByVal langdesfile As String, ByVal helpfile As String, ByVal defext As String, ByVal deftype As String, ByVal deflcid As Integer)
		m_PACTware = pactware
		m_StdHelpFile = helpfile
		m_DefLCID = deflcid
		LangAktFile = langdesfile
		LangInit(defext, deftype)
	End Sub

	Public Function GetString(ByVal section As String, ByVal key As String, ByVal defvalue As String) As String
		Return LangGetString(section, key, defvalue)
	End Function

	Public ReadOnly Property SelectedLCID() As Integer
		Get
			Return LanguageLCID
		End Get
	End Property

	''' <summary>
	''' Selects the language with that LCID; with exact False the primary language (low byte) is
	''' enough, so 2055 (German, Switzerland) selects a 1031 file. An LCID without a language
	''' selects the default language.
	''' </summary>
	Public Sub SetLanguageLcid(ByVal lcid As Integer, Optional ByVal exact As Boolean = False)
		Dim i As Short
		Dim j As Short = 0
		' The first entry in slot order that matches wins, so the default language in slot 1 is
		' tested first. With no match, j stays 0 and the default language is selected.
		For i = 1 To LangAnz
			If LangLCIDs(i) = lcid OrElse (Not exact AndAlso LangBaseID(LangLCIDs(i)) = LangBaseID(lcid)) Then
				j = CShort(i - 1)
				Exit For
			End If
		Next i
		LangSet(j)
	End Sub

	''' <summary>
	''' Help file of the current language (the file's [Main] Help entry, or the help file given
	''' for the default language).
	''' </summary>
	Public ReadOnly Property Helpfile() As String
		Get
			Return LangHelpFile(LangIndex + 1)
		End Get
	End Property

	''' <summary>
	''' Number of languages, the default language included.
	''' </summary>
	Public ReadOnly Property LanguageCount() As Integer
		Get
			Return LangAnz
		End Get
	End Property

	''' <summary>
	''' LCID of the language at the 0-based index; index 0 is the default language.
	''' </summary>
	Public Function GetLanguageLcid(ByVal index As Integer) As Integer
		Return LangLCIDs(index + 1)
	End Function


  Public Function LangGetString(ByRef section As String, ByRef name As String, ByRef defvalue As String) As String
    ' Only the default language without a file of its own returns the caller's text unread. A
    ' default language found as a file, and every other language, reads the INI value with
    ' defvalue as fallback.
    If LangIndex = 0 And langfile = "" Then
      LangGetString = defvalue
    Else
      LangGetString = GetSettingIni(langfile, section, name, defvalue)
    End If
  End Function

  Public Function LangGetStringById(ByVal id As Integer, ByVal lngstr As String) As String
    Dim i As Integer
    Dim restext As String
    Dim siggi As String
    Dim sig As String
    Dim trimflag As Boolean

    ' Entries are three-digit ids, each followed by text up to the next '|'. For id 2 and
    ' "001Yes|002No", "002" is found at 8 and NextString returns "No". With no match, a string
    ' starting with digits gives its first entry ("Yes" for id 5), and any other string gives its
    ' text before the first '|'.
    i = InStr(lngstr, Format(id, "000"))
    If i > 0 Then
      restext = Mid(lngstr, i + 3)
      siggi = "|"
      sig = ""
      trimflag = False
      LangGetStringById = NextString(restext, siggi, sig, trimflag)
    Else
      If IsNumeric(Left(lngstr, 3)) Then
        sig = Mid(lngstr, 4)
        siggi = "|"
        restext = ""
        trimflag = False
        LangGetStringById = NextString(sig, siggi, restext, trimflag)
      Else
        sig = "|"
        siggi = ""
        trimflag = False
        LangGetStringById = NextString(lngstr, sig, siggi, trimflag)
      End If
    End If
  End Function

  Public Function LangIDFromName(ByVal name As String) As Integer
    Dim i As Short

    ' An empty name returns the current LCID. An extension matched exactly (case-sensitive)
    ' returns its LCID, and no match returns 0.
    If name = "" Then
      LangIDFromName = LanguageLCID
    Else
      For i = 1 To LangAnz
        If LangExts(i) = name Then
          LangIDFromName = LangLCIDs(i)
          Exit Function
        End If
      Next i
    End If
  End Function

  Public Function LangBaseID(ByVal id As Integer) As Integer
    ' Keeps the low byte only: 2055 (&H807) and 1031 (&H407) both give 7.
    LangBaseID = id And &HFF
  End Function

  Public Sub LangSetDefaultControls(ByRef frm As Form)
    Dim info As New Collection
    Dim obj As Control

    info.Add(frm.Text, frm.Name)
    For Each obj In frm.Controls
      info.Add(obj.Text, obj.Name)
    Next
  End Sub

	Public Function LangSetFile(ByRef newfile As String) As String
		' Returns the previous base name. Only the current langfile is rebuilt, in its old folder
		' and with its old extension; LangFiles keeps the old paths, so a later LangSet goes back
		' to the old base name.
		LangSetFile = LangAktFile
		LangAktFile = newfile
		If langfile <> "" Then
			langfile = Path.Combine(GetPath(langfile), newfile & "." & GetExtension(langfile))
		End If
	End Function

	Private Sub LangInit(Optional ByVal defext As String = "GER", Optional ByVal deftype As String = "Deutsch")
		Dim keys As String
		Dim fname As String
		Dim i As Short
		Dim j As Short
		Dim dummy As Integer
		Dim dir_Renamed As String
		Dim s As String
    Dim extstr As String
    Dim regpath As String

    If LangAnz > 0 Then Return
    Dim files As String() = New String() {}
    LangAnz = 0
    ' Looks for langdesfile.* under PATH\LANGUAGE, then PATH, then the startup folder. The first
    ' folder with a match is used.
    regpath = m_PACTware.Path.Replace("\"c, Path.DirectorySeparatorChar)
    ' A host path that is only a separator falls back to the startup folder.
    If regpath = Path.DirectorySeparatorChar Then regpath = Application.StartupPath
    For Each dir_Renamed In New String() {Path.Combine(regpath, "LANGUAGE"), regpath, Application.StartupPath}
      If Directory.Exists(dir_Renamed) Then files = Directory.GetFiles(dir_Renamed, LangAktFile & ".*")
      If files.Length > 0 Then Exit For
    Next
		LangAnz = CShort(files.Length)
    If LangAnz > 0 Then
      ' ReDim x(n) gives slots 0..n, so the arrays can hold every match before LangAnz is reset to
      ' count only accepted files.
      ReDim LangTypes(LangAnz)
      ReDim LangFiles(LangAnz)
      ReDim LangHelpFile(LangAnz)
      ReDim LangExts(LangAnz)
      ReDim LangDatabase(LangAnz)
      ReDim LangLCIDs(LangAnz)
      LangAnz = 0
			For Each s In files
        s = Path.GetFileName(s)
        keys = GetSettingIni(Path.Combine(dir_Renamed, s), "Main", "Language", "")
				' A file is accepted only when its [Main] Language entry is non-empty and its File
				' entry names the file itself, compared case-insensitively; for example, x.ENG
				' needs File=x.eng.
				If keys <> "" Then
          extstr = UCase(s)
          If extstr = UCase(GetSettingIni(Path.Combine(dir_Renamed, s), "Main", "File", "")) Then
            LangAnz = CShort(LangAnz + 1)
            LangFiles(LangAnz) = Path.Combine(dir_Renamed, s)
            LangTypes(LangAnz) = keys
            LangExts(LangAnz) = GetExtension(s)
            ' The Help fallback is whatever slot 1 holds at that moment: nothing for the first
            ' accepted file, and that file's help for later ones.
            LangHelpFile(LangAnz) = GetSettingIni(Path.Combine(dir_Renamed, s), "Main", "Help", LangHelpFile(1))
            LangDatabase(LangAnz) = GetSettingIni(Path.Combine(dir_Renamed, s), "Main", "DatabaseLang", LangExts(LangAnz))
				    ' LCID is read as hex text: "407" becomes &H407, which is 1031.
				    LangLCIDs(LangAnz) = Val("&H" & GetSettingIni(Path.Combine(dir_Renamed, s), "Main", "LCID", "0"))
          End If
        End If
      Next
    End If

    fname = defext
    j = 0
		For i = 1 To LangAnz
      ' The extension comparison is case-sensitive. When defext has no file, a file-less entry
      ' with the constructor's help file and LCID is appended.
      If LangExts(i) = fname Then
        j = i
        Exit For
      End If
		Next i
    If j = 0 Then
      LangAnz = CShort(LangAnz + 1)
			ReDim Preserve LangTypes(LangAnz)
			ReDim Preserve LangFiles(LangAnz)
			ReDim Preserve LangExts(LangAnz)
      ReDim Preserve LangDatabase(LangAnz)
      ReDim Preserve LangHelpFile(LangAnz)
			ReDim Preserve LangLCIDs(LangAnz)
      LangExts(LangAnz) = fname
			LangTypes(LangAnz) = deftype
			LangFiles(LangAnz) = ""
      LangHelpFile(LangAnz) = m_StdHelpFile
      LangDatabase(LangAnz) = fname
			LangLCIDs(LangAnz) = m_DefLCID
      j = LangAnz
		End If
    ' Swaps the default language into slot 1 so that index 0 always means it, moving all six
    ' arrays together.
    If j > 1 Then
      s = LangExts(1)
      LangExts(1) = LangExts(j)
      LangExts(j) = s
      s = LangTypes(1)
      LangTypes(1) = LangTypes(j)
      LangTypes(j) = s
      s = LangFiles(1)
      LangFiles(1) = LangFiles(j)
      LangFiles(j) = s
      s = LangHelpFile(1)
      LangHelpFile(1) = LangHelpFile(j)
      LangHelpFile(j) = s
      s = LangDatabase(1)
      LangDatabase(1) = LangDatabase(j)
      LangDatabase(j) = s
      dummy = LangLCIDs(1)
      LangLCIDs(1) = LangLCIDs(j)
      LangLCIDs(j) = dummy
		End If
		j = 0
		LangSet(j)
	End Sub

	Public Sub LangSet(ByRef index As Short)
		' Index -1 reads the current index back through the ByRef argument and changes nothing.
		' Other values must lie in 0..LangAnz - 1, or the array access throws.
		If index = -1 Then
			index = LangIndex
		Else
			LangIndex = index
      Language = LangExts(index + 1)
      LangLanguage = LangTypes(index + 1)
      langfile = LangFiles(index + 1)
      LanguageDatabase = LangDatabase(index + 1)
		  LanguageLCID = LangLCIDs(index + 1)
		End If
	End Sub

  Public Function LangGetName(ByRef index As Short) As String
    If index < 0 Then
      LangGetName = LangTypes(LangIndex + 1)
    Else
      If index > LangAnz - 1 Then
        LangGetName = ""
      Else
        LangGetName = LangTypes(index + 1)
      End If
    End If
  End Function

  Public Sub LangSetName(ByRef name As String)
    Dim i, j As Short

    ' An empty name is overwritten with the current display name. Otherwise the first
    ' case-sensitive match is selected, and no match leaves the selection unchanged.
    If name = "" Then
      name = LangLanguage
    Else
      For i = 1 To LangAnz
        If name = LangTypes(i) Then
          j = CShort(i - 1)
          LangSet(j)
          Exit Sub
        End If
      Next i
    End If
  End Sub
  Public Sub LangSetExt(ByRef name As String)
    Dim i, j As Short

    If name = "" Then
      name = Language
    Else
      For i = 1 To LangAnz
        ' Only the stored extension is upper-cased, so name must already be upper case to match.
        ' An empty name receives the current extension.
        If name = UCase(LangExts(i)) Then
          j = CShort(i - 1)
          LangSet(j)
          Exit Sub
        End If
      Next i
    End If
  End Sub
End Class
