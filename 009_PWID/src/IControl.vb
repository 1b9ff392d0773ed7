''' <summary>
''' Declares a user-interface control that Initialise binds to an unload sink, a source descriptor
''' and a UI type with its typinfo string. It also declares a lookup that maps that same type pair
''' to a ProgID string.
''' </summary>
Public Interface IPACTwareControl

  Function Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
  Function Unload() As Boolean
  Property Language() As Integer

End Interface

Public Interface IPACTwareControlEvents

  Sub OnUnload()

End Interface

Public Interface IPACTwareControlInformation

  Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String

End Interface
