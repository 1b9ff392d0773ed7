''' <summary>
''' Declares project-level operations for opening, creating, saving and scanning the device
''' catalogue, and the sink interfaces a caller passes to AddEventSink. Each IPACTwareAction method
''' returns Boolean and has a matching callback in IPACTwareActionEvents. ScanDeviceCatalogueValid
''' is the one member of that sink that returns a value to its caller.
''' </summary>
Public Interface IPACTwareAction

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareActionEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareActionEvents) As Boolean

  ' Methods
  Function SaveProject(ByVal name As String) As Boolean
  Function ScanDeviceCatalogue() As Boolean
  Function OpenProject(ByVal name As String, ByVal mode As PACTwareEnumSaveMode) As Boolean
  Function NewProject(ByVal name As String, ByVal mode As PACTwareEnumSaveMode) As Boolean

End Interface

Public Interface IPACTwareActionEvents

  Sub OnOpenProject(ByVal success As Boolean)
  Sub OnNewProject(ByVal success As Boolean)
  Sub OnSaveProject()
  Function ScanDeviceCatalogueValid() As Boolean
  Sub OnScanDeviceCatalgue(ByVal success As Boolean)
  Sub OnChangeState(ByVal id As String, ByVal state As Boolean)

End Interface

''' <summary>
''' Inherits the first sink, so an implementer must supply every IPACTwareActionEvents member as
''' well; OnSaveProject2 adds the success flag that OnSaveProject lacks.
''' </summary>
Public Interface IPACTwareActionEvents2
  Inherits IPACTwareActionEvents

  Sub OnSaveProject2(ByVal success As Boolean)
  Sub BeforeOpenProject()
  Sub BeforeNewProject()
  Sub BeforeSaveProject()
  Sub BeforeScanDeviceCatalogue()

End Interface
