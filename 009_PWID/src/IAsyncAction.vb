''' <summary>
''' Declares an asynchronous action scheme keyed by a caller-supplied refid: StartAction takes the
''' refid with an events sink, and OnMessage, OnEndAction and CancelAction all take that same
''' string. IPACTwareLoadAction adds or removes providers, and the provider collection hands them
''' out by an Object index.
''' </summary>
Public Interface IPACTwareAsyncActionEvents

  Sub OnMessage(ByVal refid As String, ByVal message As String)
  Sub OnEndAction(ByVal refid As String, ByVal success As Boolean)

End Interface

Public Interface IPACTwareAsyncActionProvider

  Function StartAction(ByVal refid As String, ByVal events As IPACTwareAsyncActionEvents) As Boolean
  Sub CancelAction(ByVal refid As String)
  ReadOnly Property Caption() As String

End Interface

Public Interface IPACTwareAsyncActionProviderCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareAsyncActionProvider

End Interface

Public Interface IPACTwareLoadAction

  Function AddActionProvider(ByVal provider As IPACTwareAsyncActionProvider) As Boolean
  Function RemoveActionProvider(ByVal provider As IPACTwareAsyncActionProvider) As Boolean

End Interface
