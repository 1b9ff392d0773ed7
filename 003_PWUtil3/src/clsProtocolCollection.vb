' Holds protocol objects in a Visual Basic Collection keyed by each protocol's descriptor id, so
' Item can find them by id string or by 1-based position.
Option Strict Off
Option Explicit On

Imports PWID


Public Class clsProtocolCollection
    Inherits clsPWBase
    Implements IPACTwareProtocolCollection
    Private m_ProtocolCol As Collection

    Public Sub New()
        MyBase.New()

        m_ProtocolCol = New Collection
    End Sub

    Public Sub Add(ByVal item As IPACTwareProtocol)
        Dim pwnLocal As IPACTwareDescriptor = item
        ' The id becomes the Collection key, so adding a second protocol with the same id raises
        ' an error.
        m_ProtocolCol.Add(item, pwnLocal.id)
    End Sub

    Friend Sub Remove(ByVal item As IPACTwareProtocol)
        Dim pwnLocal As IPACTwareDescriptor = item
        m_ProtocolCol.Remove(pwnLocal.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements IPACTwareProtocolCollection.Count
        Get
            Count = m_ProtocolCol.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As IPACTwareProtocol Implements IPACTwareProtocolCollection.Item
        Item = m_ProtocolCol.Item(index)
    End Function
End Class
