' Keeps project nodes in a PWUtil3 collection under their descriptor ids and exposes them through
' the project node collection interface; Add and Remove can only be called from inside this
' assembly, while Item finds nodes by id or by position.
Option Strict Off
Option Explicit On

Imports PWID


Public Class clsProjectNodeCollection
    Inherits PWUtil3.clsPWBase
    Implements IPACTwareProjectNodeCollection
    Private m_ProjectNodeCol As PWUtil3.clsCollection

    Public Sub New()
        MyBase.New()

        m_ProjectNodeCol = New PWUtil3.clsCollection
    End Sub

    Friend Sub Add(ByVal ProjectNode As IPACTwareProjectNode)
        Dim pwnLocal As IPACTwareDescriptor = ProjectNode
        m_ProjectNodeCol.Add(ProjectNode, pwnLocal.id, Nothing, Nothing)
    End Sub

    Friend Sub Remove(ByVal ProjectNode As IPACTwareProjectNode)
        Dim pwnLocal As IPACTwareDescriptor = ProjectNode
        m_ProjectNodeCol.Remove(pwnLocal.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements IPACTwareProjectNodeCollection.Count
        Get
            Count = CInt(m_ProjectNodeCol.Count)
        End Get
    End Property

    Public Function Item(ByVal index As Object) As IPACTwareProjectNode Implements IPACTwareProjectNodeCollection.Item
        Dim pwnNodeDescriptor As IPACTwareDescriptor
        Item = Nothing

        ' A string index is compared with each node's id in a linear scan, so the first match wins
        ' and no match leaves the result as Nothing.
        If TypeOf (index) Is String Then
            Dim lngIndex As Long

            For lngIndex = 1 To m_ProjectNodeCol.Count
                pwnNodeDescriptor = m_ProjectNodeCol.Item(lngIndex, Nothing)
                If Not pwnNodeDescriptor Is Nothing Then
                    If pwnNodeDescriptor.id = index Then
                        Item = pwnNodeDescriptor
                        Exit For
                    End If
                End If
            Next lngIndex
        Else
            ' Numeric indexes are 1-based; with three nodes, for example, an index of 0 or 4
            ' returns Nothing instead of raising an error.
            If index > 0 And index <= m_ProjectNodeCol.Count Then
                Item = m_ProjectNodeCol.Item(index, Nothing)
            End If
        End If
    End Function
End Class
