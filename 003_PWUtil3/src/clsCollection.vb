''' <summary>
''' Ordered collection with optional string keys, addressed by 1-based position or by key like
''' Microsoft.VisualBasic.Collection (keys compared without regard to case), but Add and Remove
''' report failure instead of raising, and Item returns a default instead of raising. Item is a
''' plain function so C# callers reach it by name.
''' </summary>
Public Class clsCollection
    Implements ICloneable
    Implements IEnumerable

    Private m_Items As New System.Collections.Generic.List(Of Object)
    Private m_Keys As New System.Collections.Generic.List(Of String)

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>
    ''' Adds item under key ("" or Nothing for none) at the end, or before / after the 1-based
    ''' position or key given. Returns False, adding nothing, when the key is already there or the
    ''' position is not found.
    ''' </summary>
    Public Function Add(ByVal item As Object, Optional ByVal key As String = "", Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing) As Boolean
        Dim pos As Integer = m_Items.Count
        If key <> "" AndAlso IndexOf(key) >= 0 Then Return False
        If before IsNot Nothing Then
            pos = IndexOf(before)
        ElseIf after IsNot Nothing Then
            pos = IndexOf(after)
            If pos >= 0 Then pos = pos + 1
        End If
        If pos < 0 Then Return False
        m_Items.Insert(pos, item)
        m_Keys.Insert(pos, If(key = "", Nothing, key))
        Return True
    End Function

    ''' <summary>
    ''' The entry at the 1-based position or under the key; defval when there is none.
    ''' </summary>
    Public Function Item(ByVal index As Object, Optional ByVal defval As Object = Nothing) As Object
        Dim pos As Integer = IndexOf(index)
        If pos < 0 Then Return defval
        Return m_Items(pos)
    End Function

    ''' <summary>
    ''' The key of the entry at the 1-based position; "" for an entry without key or a position
    ''' out of range.
    ''' </summary>
    Public Function Key(ByVal index As Integer) As String
        If index < 1 OrElse index > m_Keys.Count OrElse m_Keys(index - 1) Is Nothing Then Return ""
        Return m_Keys(index - 1)
    End Function

    ''' <summary>
    ''' Removes the entry at the 1-based position or under the key; False when there is none.
    ''' </summary>
    Public Function Remove(ByVal index As Object) As Boolean
        Dim pos As Integer = IndexOf(index)
        If pos < 0 Then Return False
        m_Items.RemoveAt(pos)
        m_Keys.RemoveAt(pos)
        Return True
    End Function

    ''' <summary>
    ''' A new collection with the same entries and keys; callers walk the copy while sinks may
    ''' add or remove themselves on the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim col As New clsCollection
        col.m_Items.AddRange(m_Items)
        col.m_Keys.AddRange(m_Keys)
        Return col
    End Function

    ''' <summary>
    ''' Walks the entries in order (For Each) over a copy, so a sink may add or remove entries
    ''' during the walk, as with Microsoft.VisualBasic.Collection.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.ToArray.GetEnumerator
    End Function

    ''' <summary>
    ''' 0-based list position of a key (String) or of a 1-based position (any number); -1 when
    ''' not found.
    ''' </summary>
    Private Function IndexOf(ByVal index As Object) As Integer
        If index Is Nothing Then Return -1
        If TypeOf index Is String Then
            Return m_Keys.FindIndex(Function(k) k IsNot Nothing AndAlso String.Compare(k, CStr(index), True) = 0)
        End If
        Dim pos As Integer = CInt(index) - 1
        If pos < 0 OrElse pos >= m_Items.Count Then Return -1
        Return pos
    End Function
End Class
