' String helpers for splitting separated lists, filling %s placeholders, padding hex numbers,
' turning \n sequences into line breaks, replacing substrings and escaping text for HTML. All use
' VB's 1-based string functions and return a new string; only NextString also changes its ByRef
' arguments.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Public Module clsStringUtil
  Public Function NextString(ByRef a As String, Optional ByVal lsign As String = "", Optional ByRef endsign As String = "", Optional ByVal trimflag As Boolean = False) As String
    Dim pos As Integer
    Dim s As String
    Dim lsigni As String
    
    If lsign = "" Then
      lsigni = ","
    Else
      lsigni = lsign
    End If
    ' With lsign "|" and a = "A|B|C", the result is "A", a becomes "B|C" and endsign becomes "|".
    ' Without a separator, all of a is returned and a and endsign become empty.
    pos = InStr(a, lsigni)
    If pos > 0 Then
      s = Left(a, pos - 1)
      a = Right(a, Len(a) - pos - Len(lsigni) + 1)
      endsign = lsigni
    Else
      s = a
      a = ""
      endsign = ""
    End If
    If trimflag Then
      s = Trim(s)
    End If
    NextString = s
  End Function

  Public Function FillString(ByVal text As String, ByVal fuelltext As String) As String
    Dim i, j As Short
    Dim s As String
    Dim fuell As String
    Dim pos As Short
    
    pos = InStr(text, "%s")
    If pos > 0 Then
      s = ""
      fuell = fuelltext
      i = 1
      Do While pos > 0
        s = s & Mid(text, CShort(i), pos - i)
        i = pos + 2
        ' Each %s takes the next '|'-separated piece of fuelltext, or an empty one once the pieces
        ' run out: "%s of %s" with "3|5" gives "3 of 5".
        j = InStr(fuell, "|")
        If j <= 0 Then
          j = CShort(Len(fuell) + 1)
        End If
        s = s & Left(fuell, j - 1)
        fuell = Mid(fuell, j + 1)
        pos = InStr(i, text, "%s")
      Loop 
      s = s & Mid(text, i)
      FillString = s
    Else
      FillString = text
    End If
  End Function

  Public Function FormatHexString(ByVal number As Long, ByVal formatstr As String) As String
    Dim laenge As Short
    Dim s As String

    laenge = CShort(Len(formatstr))
    s = Hex(number)
    If Len(s) < laenge Then
      ' Pads with the leading characters of formatstr: 255 with "0000" gives "00FF". Longer hex
      ' text is not cut.
      s = Left(formatstr, laenge - Len(s)) & s
    End If
    FormatHexString = s
  End Function

  Public Function FormatString(ByVal str_Renamed As String) As String
    Dim pos As Short
    Dim s As String
    Dim i As Short

    pos = InStr(str_Renamed, "\n")
    If pos > 0 Then
      s = ""
      i = 1
      Do While pos > 0
        s = s & Mid(str_Renamed, CShort(i), CShort(pos - i))
        ' The two characters \n become a single carriage return, without a line feed.
        s = s & Chr(13)
        i = pos + 2
        pos = InStr(i, str_Renamed, "\n")
      Loop 
      s = s & Mid(str_Renamed, i)
      FormatString = s
    Else
      FormatString = str_Renamed
    End If
  End Function

  Public Function ResolveString(ByVal text As String, ByVal oldstr As String, ByVal NewStr As String) As String
    Dim c As Integer
    Dim i As Integer

    c = 1
    Do 
      i = InStr(c, text, oldstr, CompareMethod.Binary)
      If i > 0 Then
        text = Left(text, i - 1) & NewStr & Mid(text, i + Len(oldstr))
        ' Searching resumes after the inserted text, so a NewStr that contains oldstr is not
        ' replaced again.
        c = i + Len(NewStr)
      End If
    Loop While i > 0
    ResolveString = text
  End Function

  ''' <summary>
  ''' The ampersand is escaped before the other entities are added, so their ampersands are not
  ''' escaped twice.
  ''' </summary>
  Public Function AnsiToHtml(ByVal text As String) As String
    Dim i, s As Integer

    '   umlaute bzw. spez. html zeichen matchen
    text = Replace(text, "&", "&amp;")
    text = Replace(text, """", "&quot;")
    text = Replace(text, "<", "&lt;")
    text = Replace(text, ">", "&gt;")

    '   über 127er umlaute und sonderzeichen matchen
    i = 1
    ' Each hit replaces every occurrence of that character at once. Codes above 127 become numeric
    ' entities from Asc's value and control codes become spaces; the added entity text is all
    ' ASCII, so the scan passes over it.
    Do While i <= Len(text)
      s = Asc(Mid(text, i, 1))
      If s > 127 Then
        text = Replace(text, Chr(s), "&#" & Trim(Str(s)) & ";")
      ElseIf s < 32 Then
        text = Replace(text, Chr(s), " ")
      End If
      i = i + 1
    Loop
    AnsiToHtml = text
  End Function
End Module
