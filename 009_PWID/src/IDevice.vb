''' <summary>
''' Declares device objects that list catalogue nodes and create, delete and move project nodes,
''' together with their sinks and internal construction from string blobs. Each request returns
''' Boolean and has a callback in IPACTwareDeviceEvents that takes the affected nodes.
''' IPACTwareDeviceEvents2 repeats those callbacks with a success flag and, for creation, the parent
''' node. IPACTwareDevice2 and IPACTwareDeviceEvents2 inherit nothing, so they sit beside the first
''' versions rather than extending them.
''' </summary>
Public Interface IPACTwareDevice

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean

  ' Methods
  Function GetCatalogueNodes() As Boolean
  Function CreateNode(ByVal parent As IPACTwareProjectNode, ByVal clipboard As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode) As Boolean
  Function DeleteNode(ByVal node As IPACTwareProjectNode, ByVal deletepermanent As Boolean) As Boolean
  Function MoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode) As Boolean

  ' Properties
  Property Language() As Integer

End Interface

''' <summary>
''' An object that implements both IPACTwareDevice and this interface has two AddEventSink overloads
''' that differ only in sink type, and Visual Basic chooses between them by the static type of the
''' argument passed.
''' </summary>
Public Interface IPACTwareDevice2

  Function AddEventSink(ByVal sink As IPACTwareDeviceEvents2) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareDeviceEvents2) As Boolean

End Interface

Public Interface IPACTwareDeviceCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareDevice

End Interface

Public Interface IPACTwareDeviceEvents

  Sub OnGetCatalogueNodes(ByVal nodes As IPACTwareCatalogueNodeCollection)
  Sub OnCreateNode(ByVal node As IPACTwareProjectNode)
  Sub OnDeleteNode(ByVal node As IPACTwareProjectNode)
  ''' <summary>
  ''' The sink receives both the new and the old parent, so it can update both places without having
  ''' kept its own record of where the node was.
  ''' </summary>
  Sub OnMoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode, ByVal oldparentnode As IPACTwareProjectNode)

End Interface

Public Interface IPACTwareDeviceEvents2

  Sub OnGetCatalogueNodes(ByVal nodes As IPACTwareCatalogueNodeCollection, ByVal success As Boolean)
  Sub OnCreateNode(ByVal parent As IPACTwareProjectNode, ByVal node As IPACTwareProjectNode, ByVal success As Boolean)
  Sub OnDeleteNode(ByVal node As IPACTwareProjectNode, ByVal success As Boolean)
  Sub OnMoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode, ByVal oldparentnode As IPACTwareProjectNode, ByVal success As Boolean)

End Interface

Public Interface IPACTwareDeviceInt

  Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean
  Sub Terminate()
  Function CreateNodeFromBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As Boolean
  Function CreateCatalogueNodeFromBlob(ByVal data As String) As IPACTwareCatalogueNode
  Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As String

End Interface

Public Interface IPACTwareDeviceInt2

  ''' <summary>
  ''' Adds a rootnode flag without inheriting IPACTwareDeviceInt, so this three-argument form is a
  ''' separate member beside the two-argument one, not a replacement for it.
  ''' </summary>
  Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String, ByVal rootnode As Boolean) As String

End Interface
