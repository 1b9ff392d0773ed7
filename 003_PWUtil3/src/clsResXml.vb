' Scans a ResX reader's entries in order and returns the value of the first entry whose key
' matches, or the given default.
Option Strict Off
Option Explicit On 
Public Module clsResXml
  Public Function GetEntry(ByVal resxml As System.Resources.ResXResourceReader, ByVal key As String, Optional ByVal defval As Object = Nothing) As Object
    Dim resenum As System.Collections.IDictionaryEnumerator
    Dim reselem As System.Collections.DictionaryEntry

    resenum = resxml.GetEnumerator
    Do While resenum.MoveNext
      reselem = resenum.Current
      If reselem.Key = key Then
        Return reselem.Value
      End If
    Loop 
    Return defval
  End Function
End Module
