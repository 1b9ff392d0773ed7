''' <summary>
''' Declares a program parameter store exchanged as an XML string. SetParameterValid lets a sink
''' return a Boolean verdict on a proposed stream, and OnSetParameter passes the stream to the sink.
''' </summary>
Public Interface IPACTwareProgramParameter

  Function AddEventSink(ByVal sink As IPACTwareProgramParameterEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareProgramParameterEvents) As Boolean
  Function GetParameter() As String
  Function SetParameter(ByVal xmlstream As String) As Boolean

End Interface

Public Interface IPACTwareProgramParameterEvents

  Sub OnSetParameter(ByVal xmlstream As String)
  Function SetParameterValid(ByVal xmlstream As String) As Boolean

End Interface
