' Declares a plant tree made of plant nodes, each of which may point at a project node.
' IPACTwarePlant3 adds, moves and removes nodes and hands back a refid through a ByRef argument.
' IPACTwarePlantEvents3 has Valid functions whose arguments mirror the add and remove requests,
' and callbacks that carry the refid, the node and a success flag. Each plant node keeps a Parent
' and a Previous link. Its Caption, Icon and ProjectNode are settable, and each has a callback on
' IPACTwarePlantNodeEvents3.
Imports System.Drawing

Public Interface IPACTwarePlant3

  Function AddEventSink(ByVal sink As IPACTwarePlantEvents3) As Boolean
  ''' <summary>
  ''' refid is ByRef, so the caller's variable receives the id that the plant callbacks take as
  ''' refid; IPACTwareProject.AddProjectNode works the other way, taking refid in by value.
  ''' </summary>
  Function AddPlantNode(ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, ByVal caption As String, ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode, ByRef refid As String) As Boolean
  ''' <summary>
  ''' MovePlantNode returns Object where the add and remove calls return Boolean, so under Option
  ''' Strict a caller needs an explicit conversion before testing the result.
  ''' </summary>
  Function MovePlantNode(ByVal newparent As IPACTwarePlantNode3, ByVal newprevious As IPACTwarePlantNode3, ByVal node As IPACTwarePlantNode3, ByRef refid As String) As Object
  ReadOnly Property Changed() As Boolean
  ReadOnly Property Collection() As IPACTwarePlantNodeCollection3
  Function GetPlantNode(ByVal id As String) As IPACTwarePlantNode3
  ''' <summary>
  ''' ReleasePlantNode takes the same string id as GetPlantNode, mirroring GetProjectNode and
  ''' ReleaseProjectNode on the project.
  ''' </summary>
  Sub ReleasePlantNode(ByVal id As String)
  Function RemoveEventSink(ByVal sink As IPACTwarePlantEvents3) As Boolean
  Function RemovePlantNode(ByVal node As IPACTwarePlantNode3, ByRef refid As String) As Boolean

End Interface

Public Interface IPACTwarePlantEvents3

  ''' <summary>
  ''' The arguments repeat those of AddPlantNode in the same order, with refid moved to the front.
  ''' </summary>
  Function AddPlantNodeValid(ByVal refid As String, ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, ByVal caption As String, ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode) As Boolean
  Sub OnAddPlantNode(ByVal refid As String, ByVal node As IPACTwarePlantNode3, ByVal success As Boolean)
  Sub OnMovePlantNode(ByVal refid As String, ByVal node As IPACTwarePlantNode3, ByVal success As Boolean)
  Sub OnChanged(ByVal changed As Boolean)
  Sub OnRemovePlantNode(ByVal refid As String, ByVal node As IPACTwarePlantNode3, ByVal success As Boolean)
  Function RemovePlantNodeValid(ByVal refid As String, ByVal node As IPACTwarePlantNode3) As Boolean

End Interface

Public Interface IPACTwarePlantInt3

  ''' <summary>
  ''' Returns only Boolean and no node, unlike CreateCatalogueNodeFromBlob on the device side, so
  ''' the created node is not handed back by this call.
  ''' </summary>
  Function CreatePlantNodeFromBlob(ByVal data As String) As Boolean

End Interface

Public Interface IPACTwarePlantNode3
  Inherits IPACTwareDescriptor

  Function AddEventSink(ByVal sink As IPACTwarePlantNodeEvents3) As Boolean
  Property Caption() As String
  ReadOnly Property ChangeDate() As DateTime
  ReadOnly Property Changed() As Boolean
  ReadOnly Property Children() As IPACTwarePlantNodeCollection3
  ReadOnly Property CreationDate() As DateTime
  Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String
  Function GetPrintStream(ByVal type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
  Property Icon() As Icon
  ReadOnly Property Parent() As IPACTwarePlantNode3
  ReadOnly Property Previous() As IPACTwarePlantNode3
  Property ProjectNode() As IPACTwareProjectNode
  Function RemoveEventSink(ByVal sink As IPACTwarePlantNodeEvents3) As Boolean
  Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean

End Interface

Public Interface IPACTwarePlantNodeCollection3

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwarePlantNode3

End Interface

Public Interface IPACTwarePlantNodeEvents3

  Sub OnProjectNode(ByVal descriptor As IPACTwareDescriptor, ByVal node As IPACTwareProjectNode)
  Sub OnCaption(ByVal descriptor As IPACTwareDescriptor, ByVal caption As String)
  Sub OnChanged(ByVal descriptor As IPACTwareDescriptor, ByVal state As Boolean)
  Sub OnIcon(ByVal descriptor As IPACTwareDescriptor, ByVal icon As Icon)

End Interface
