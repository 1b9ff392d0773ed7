''' <summary>
''' This adds no members of its own, and everything comes from IPACTwareNode.
''' </summary>
Public Interface IPACTwarePlantNode
    Inherits IPACTwareNode

End Interface

''' <summary>
''' Base of IPACTwarePlantNode; nothing calls a member through it.
''' </summary>
Public Interface IPACTwareNode

End Interface
