Imports System.Text.RegularExpressions

''' <summary>
''' Filter patterns as typed in ctrlRegExEditor. Besides .NET regular expressions they take the
''' tokens its menu offers: "&lt;" / "&gt;" word begin / end, "{ }" tagged expression, ":i" C/C++
''' identifier, ":q" quoted string, ":b" space or tab, ":z" integer. A backslash keeps the next
''' character literal, and inside [ ] nothing is translated.
''' </summary>
Module modRegEx

    Private Function ToNetPattern(ByVal pattern As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim inSet As Boolean = False
        Dim i As Integer = 0
        While i < pattern.Length
            Dim ch As Char = pattern(i)
            If ch = "\"c And i + 1 < pattern.Length Then
                sb.Append(pattern, i, 2)
                i += 1
            ElseIf inSet Then
                inSet = (ch <> "]"c)
                sb.Append(ch)
            ElseIf ch = "["c Then
                inSet = True
                sb.Append(ch)
            ElseIf ch = "<"c Then
                sb.Append("\b(?=\w)")
            ElseIf ch = ">"c Then
                sb.Append("(?<=\w)\b")
            ElseIf ch = "{"c Then
                sb.Append("(")
            ElseIf ch = "}"c Then
                sb.Append(")")
            ElseIf ch = ":"c And i + 1 < pattern.Length AndAlso "iqbz".IndexOf(pattern(i + 1)) >= 0 Then
                i += 1
                Select Case pattern(i)
                    Case "i"c : sb.Append("([A-Za-z_][A-Za-z0-9_]*)")
                    Case "q"c : sb.Append("(""[^""]*""|'[^']*')")
                    Case "b"c : sb.Append("[ \t]")
                    Case "z"c : sb.Append("([0-9]+)")
                End Select
            Else
                sb.Append(ch)
            End If
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>True when the pattern parses; an empty pattern is valid (it disables its filter).</summary>
    Public Function IsValidRegExPattern(ByVal pattern As String) As Boolean
        Try
            Dim rx As New Regex(ToNetPattern(pattern))
            Return True
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>True when the pattern matches anywhere in text; an invalid pattern matches nothing.</summary>
    Public Function IsRegExMatch(ByVal pattern As String, ByVal text As String) As Boolean
        Try
            Return Regex.IsMatch(If(text, ""), ToNetPattern(pattern))
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

End Module
