''' <summary>
''' Declares a log that takes entries from a source descriptor with a type and a text and lists them
''' through a default indexed property; sinks are told of additions by id and of clearing. The
''' version 3 interfaces add a destination descriptor and an active flag with its own callback. They
''' inherit nothing, so IPACTwareLogDescriptor3 restates every IPACTwareLogDescriptor member instead
''' of extending it.
''' </summary>
Public Interface IPACTwareLog

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareLogEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareLogEvents) As Boolean

  ReadOnly Property LogCount() As Integer
  Default ReadOnly Property LogItem(ByVal id As Object) As IPACTwareLogDescriptor
  Sub Add(ByVal src As IPACTwareDescriptor, ByVal typ As PACTwareEnumLogTyp, ByVal desc As String)
  Sub Clear()

End Interface

Public Interface IPACTwareLog3

  Function AddEventSink3(ByVal sink As IPACTwareLogEvents3) As Boolean
  Function RemoveEventSink3(ByVal sink As IPACTwareLogEvents3) As Boolean
  ''' <summary>
  ''' This Add differs from IPACTwareLog.Add only by the extra dest descriptor placed second.
  ''' </summary>
  Sub Add(ByVal src As IPACTwareDescriptor, ByVal dest As IPACTwareDescriptor, ByVal typ As PACTwareEnumLogTyp, ByVal desc As String)
  ReadOnly Property LogActive() As Boolean

End Interface

Public Interface IPACTwareLogDescriptor

  ReadOnly Property Id() As String
  ReadOnly Property TimeStamp() As DateTime
  ReadOnly Property Source() As IPACTwareDescriptor
  ReadOnly Property Description() As String
  ReadOnly Property Typ() As PACTwareEnumLogTyp

End Interface

Public Interface IPACTwareLogDescriptor3

  ReadOnly Property Id() As String
  ReadOnly Property TimeStamp() As DateTime
  ReadOnly Property Source() As IPACTwareDescriptor
  ReadOnly Property Destination() As IPACTwareDescriptor
  ReadOnly Property Description() As String
  ReadOnly Property Typ() As PACTwareEnumLogTyp

End Interface

Public Interface IPACTwareLogEvents

  Sub OnAdd(ByVal id As String)
  Sub OnClear()

End Interface

Public Interface IPACTwareLogEvents3

  Sub OnLogActive(ByVal logactive As Boolean)

End Interface
