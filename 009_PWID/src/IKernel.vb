''' <summary>
''' Declares the central kernel, which hands out the project, clipboard, catalogue, database, user
''' interface and authentication objects. It tracks one selected project, clipboard and catalogue
''' node, and each selection has a callback in IPACTwareKernelEvents. IPACTwareKernel3 adds the
''' plant and a selected plant node with its own sink. Clipboard returns the same IPACTwareProject
''' type as Project, so the same node methods are available on both.
''' </summary>
Public Interface IPACTwareKernel

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareKernelEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareKernelEvents) As Boolean

  ReadOnly Property UserRole() As PACTwareEnumUserRole
  ReadOnly Property UserName() As String
  Function UserInterface() As IPACTwareUIKernel
  Function Project() As IPACTwareProject
  Property SelectedProjectNode() As IPACTwareProjectNode
  Property SelectedClipboardNode() As IPACTwareProjectNode
  Property SelectedCatalogueNode() As IPACTwareCatalogueNode
  Function Clipboard() As IPACTwareProject
  Function Catalogue() As IPACTwareCatalogueNodeCollection
  Function Database() As IPACTwareDatabase
  Function UserAuthentication() As IPACTwareUserAuthentication
  ''' <summary>
  ''' The error number and text come back through the ByRef arguments, separate from the Boolean
  ''' result.
  ''' </summary>
  Function GetLastError(ByRef errornum As Integer, ByRef errordesc As String) As Boolean
  ReadOnly Property Language() As Integer

End Interface

Public Interface IPACTwareKernel3

  Function AddEventSink3(ByVal sink As IPACTwareKernelEvents3) As Boolean
  Function RemoveEventSink3(ByVal sink As IPACTwareKernelEvents3) As Boolean
  ReadOnly Property Plant() As IPACTwarePlant3
  Property SelectedPlantNode() As IPACTwarePlantNode3

End Interface

Public Interface IPACTwareKernelEvents

  Sub OnSelectProjectNode(ByVal node As IPACTwareProjectNode)
  Sub OnSelectClipboardNode(ByVal node As IPACTwareProjectNode)
  Sub OnSelectCatalogueNode(ByVal node As IPACTwareCatalogueNode)

End Interface

Public Interface IPACTwareKernelEvents3

  Sub OnSelectPlantNode(ByVal node As IPACTwarePlantNode3)

End Interface

Public Interface IPACTwareKernelInt

  Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean
  Function DeviceObjects() As IPACTwareDeviceCollection
  Function SaveDeviceCatalogue() As Boolean
  Sub Terminate()
  ''' <summary>
  ''' Language is WriteOnly here but ReadOnly on IPACTwareKernel, so the value can be set only
  ''' through this internal interface and read only through the public one.
  ''' </summary>
  WriteOnly Property Language() As Integer

End Interface
