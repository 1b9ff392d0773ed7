' Keeps project nodes in a clsCollection keyed by each node's descriptor id. Add and Remove are
' reachable only inside the assembly, and Count and Item are exposed through the collection
' interface. Item accepts either an id string, found by a linear scan, or a 1-based position. Once
' the object reports IsDisposed, Count gives 0 and Item gives Nothing.
Option Strict Off
Option Explicit On
Imports PWID
Imports PWUtil3
Public Class clsProjectNodeCollection 
    Inherits clsPWBase
    Implements PWID.IPACTwareProjectNodeCollection


    '****************************************************************** 
    '                   Die Objekte:
    '****************************************************************** 
    Private m_ProjectNodeCol As New clsCollection ' - of PACTwareProjectNode

    Public Sub New()
        MyBase.New()

    End Sub
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ret As Boolean
        Dim disposed As Boolean = False

        'free ref to childs
        disposed = True
        If disposed Then
            ' Only the reference to the inner collection is dropped; the stored nodes themselves
            ' are not disposed.
            m_ProjectNodeCol = Nothing
        End If

        ret = disposed

        Return ret
    End Function
    '#### clp-save-ptr
    Friend Sub Add(ByVal ProjectNode As PWID.IPACTwareProjectNode)
        Dim desc As PWID.IPACTwareDescriptor
        desc = CType(ProjectNode, PWID.IPACTwareDescriptor)
        ' The node must implement IPACTwareDescriptor, since its id becomes the key that Remove
        ' and Item later match on.
        m_ProjectNodeCol.Add(ProjectNode, desc.id)
    End Sub

    Friend Sub Remove(ByVal ProjectNode As PWID.IPACTwareProjectNode)
        Dim desc As PWID.IPACTwareDescriptor
        desc = CType(ProjectNode, PWID.IPACTwareDescriptor)
        m_ProjectNodeCol.Remove(desc.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareProjectNodeCollection.Count
        Get
            Count = 0
            If Not IsDisposed Then
                Count = m_ProjectNodeCol.Count
            End If

        End Get
    End Property

    Public Function Item(ByVal index As Object) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProjectNodeCollection.Item
        Item = Nothing
        If Not IsDisposed Then
            ' A string is treated as an id and compared item by item; an id that is not found
            ' leaves the result Nothing.
            If TypeOf (index) Is String Then

                Dim i As Long
                Dim searchdesc As PWID.IPACTwareDescriptor

                'Sequentielle suche nach id;
                For i = 1 To m_ProjectNodeCol.Count
                    searchdesc = m_ProjectNodeCol.Item(i)
                    If Not searchdesc Is Nothing Then
                        If searchdesc.id = index Then
                            Item = searchdesc
                            Exit For
                        End If
                    End If
                Next i
            Else
                ' Positions run from 1 to Count, and 0 or Count + 1 give Nothing instead of
                ' throwing; with three nodes, Item(3) is the last one.
                If index > 0 And index <= m_ProjectNodeCol.Count Then
                    Item = m_ProjectNodeCol.Item(index)
                End If
            End If
        End If
    End Function
End Class
