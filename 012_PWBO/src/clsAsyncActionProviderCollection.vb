''' <summary>
''' Keeps async action providers in one inner collection keyed by descriptor id, so they can be
''' fetched by that id or by 1-based position. Add and Remove are Friend and the other members serve
''' the public interface. Dispose drops the collection.
''' </summary>
Public Class clsAsyncActionProviderCollection
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareAsyncActionProviderCollection

    Private m_Col As PWUtil3.clsCollection
    Public Sub New()
        MyBase.New()
        m_Col = New PWUtil3.clsCollection
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim RetVal As Boolean = False
        RetVal = True

        If RetVal Then
            m_Col = Nothing
        End If

        Return RetVal
    End Function

    Friend Function Add(ByVal node As PWID.IPACTwareAsyncActionProvider) As Boolean
        ' The descriptor id becomes the key, and Remove looks up the same id, so an item is
        ' removed under the key it was added with.
        Dim Desc As PWID.IPACTwareDescriptor = node

        Return m_Col.Add(node, Desc.id, Nothing, Nothing)
    End Function

    Friend Function Remove(ByVal node As PWID.IPACTwareAsyncActionProvider) As Boolean
        Dim Desc As PWID.IPACTwareDescriptor = node

        Return m_Col.Remove(Desc.id)
    End Function

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareAsyncActionProviderCollection.Count
        Get
            Return m_Col.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As PWID.IPACTwareAsyncActionProvider Implements PWID.IPACTwareAsyncActionProviderCollection.Item
        Dim i As Integer
        Dim RetVal As PWID.IPACTwareAsyncActionProvider = Nothing

        ' A String index is matched against each item's id by linear search. Any other index is
        ' taken as a position from 1 to Count. A miss or an out-of-range value gives Nothing
        ' instead of an error.
        If TypeOf index Is String Then
            ' Suchen nach Id
            For i = 1 To m_Col.Count
                If CType(m_Col.Item(i, Nothing), PWID.IPACTwareDescriptor).id = index Then
                    RetVal = m_Col.Item(i, Nothing)
                    Exit For
                End If
            Next i
        Else
            If (index > 0) And (index <= m_Col.Count) Then
                RetVal = m_Col.Item(index, Nothing)
            End If
        End If

        Return RetVal
    End Function
End Class
