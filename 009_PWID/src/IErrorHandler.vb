''' <summary>
''' Declares an error list. Add records a source descriptor and a text, each entry is read back as a
''' descriptor with id and timestamp, and sinks are told of additions by id, of acknowledgement and
''' of clearing. ErrorItem is the default property, so handler(key) reads an entry directly.
''' </summary>
Public Interface IPACTwareErrorDescriptor

  ReadOnly Property Id() As String
  ReadOnly Property TimeStamp() As DateTime
  ReadOnly Property Source() As IPACTwareDescriptor
  ReadOnly Property Description() As String

End Interface

Public Interface IPACTwareErrorHandler

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareErrorhandlerEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareErrorhandlerEvents) As Boolean

  Sub Acknowledge()
  ReadOnly Property ErrorCount() As Integer
  Default ReadOnly Property ErrorItem(ByVal id As Object) As IPACTwareErrorDescriptor
  ReadOnly Property NewErrorPending() As Boolean
  Sub Add(ByVal src As IPACTwareDescriptor, ByVal desc As String)
  Sub Clear()

End Interface

Public Interface IPACTwareErrorhandlerEvents

  Sub OnAcknowledge()
  Sub OnAdd(ByVal id As String)
  Sub OnClear()

End Interface
