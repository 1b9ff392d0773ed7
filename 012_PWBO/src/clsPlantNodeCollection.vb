''' <summary>
''' Holds the children of one plant node in a clsCollection keyed by each node's descriptor id. Item
''' accepts either an id string, found by a linear scan, or a position counted from 1. It returns
''' Nothing for an unknown id or a position outside 1 to Count. Add and Remove are reachable only
''' inside the assembly, where clsPlantNode uses them to maintain its child list, and Dispose drops
''' the collection.
''' </summary>
Public Class clsPlantNodeCollection
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwarePlantNodeCollection3

    '-------------------------Class members-------------------------------
    'ActaWare required members
    Private m_PlantNodeCol As PWUtil3.clsCollection 'IPlantNode collection

    '--------------------------Class implementation------------------------------
    Sub New()
        'Create collections
        m_PlantNodeCol = New PWUtil3.clsCollection
    End Sub
    '--------------------------PWID.IPlantNodeCollection3------------------------------
    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwarePlantNodeCollection3.Count
        Get
            Return CInt(m_PlantNodeCol.Count)
        End Get
    End Property
    Public Function Item(ByVal index As Object) As PWID.IPACTwarePlantNode3 Implements PWID.IPACTwarePlantNodeCollection3.Item
        'Declerations
        Dim idx As Integer
        Dim node As PWID.IPACTwarePlantNode3 = Nothing
        ' Load Node
        If TypeOf (index) Is String Then
            For idx = 1 To m_PlantNodeCol.Count
                ' Compares the id of each stored node in order and returns the first match.
                If CType(m_PlantNodeCol.Item(idx), PWID.IPACTwareDescriptor).id = index Then
                    node = CType(m_PlantNodeCol.Item(idx), PWID.IPACTwarePlantNode3)
                    Exit For
                End If
            Next
        ElseIf index > 0 And index <= m_PlantNodeCol.Count Then
            ' Positions run from 1, so 0, negative values and values above Count give Nothing.
            node = CType(m_PlantNodeCol.Item(index), PWID.IPACTwarePlantNode3)
        End If
        Return node
    End Function

    '--------------------------For interal use only------------------------------
    Friend Sub Add(ByVal node As PWID.IPACTwarePlantNode3)
        Dim desc As PWID.IPACTwareDescriptor = CType(node, PWID.IPACTwareDescriptor)
        ' A node is keyed by its own id, so Remove finds it only while that id is unchanged since
        ' the node was added.
        m_PlantNodeCol.Add(node, desc.id)
    End Sub
    Friend Sub Remove(ByVal node As PWID.IPACTwarePlantNode3)
        Dim desc As PWID.IPACTwareDescriptor = CType(node, PWID.IPACTwareDescriptor)
        m_PlantNodeCol.Remove(desc.id)
    End Sub
    '----------------------------------IDisposable Support----------------------
    Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        'Declarations
        Dim ret As Boolean = False

        ret = True
        'Cleanup
        If ret = True Then
            m_PlantNodeCol = Nothing
        End If
        Return ret
    End Function


End Class
