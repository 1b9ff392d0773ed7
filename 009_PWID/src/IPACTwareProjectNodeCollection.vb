''' <summary>
''' Read-only indexed access to project nodes; Item takes an Object index.
''' </summary>
Public Interface IPACTwareProjectNodeCollection
    ' Methods
    Function Item(ByVal index As Object) As IPACTwareProjectNode

    ' Properties
    ReadOnly Property Count() As Integer

End Interface
