' Looks up a key in a .resx reader by scanning its entries in order, returning the first matching
' value, or the supplied default when none matches.
Imports System.Resources

Module modResXml

    Public Function GetEntry(ByVal resxml As ResXResourceReader, ByVal key As String, Optional ByVal defval As Object = Nothing) As Object
        Dim entry As DictionaryEntry
        Dim enums As System.Collections.IDictionaryEnumerator = resxml.GetEnumerator
        While enums.MoveNext
            entry = CType(enums.Current, DictionaryEntry)
            If (entry.Key = key) Then
                Return entry.Value
            End If
        End While
        Return defval
    End Function

End Module
