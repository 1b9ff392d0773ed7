''' <summary>
''' Add and remove each pair a Boolean check with a notification; adding checks a catalogue node.
''' </summary>
Public Interface IPACTwareProjectNodeTopology
    ' Methods
    Function AddChildValid(ByVal node As IPACTwareCatalogueNode) As Boolean
    Sub OnAddChild(ByVal node As IPACTwareProjectNode)
    Function RemoveChildValid(ByVal node As IPACTwareProjectNode) As Boolean
    Sub OnRemoveChild(ByVal node As IPACTwareProjectNode)

End Interface
