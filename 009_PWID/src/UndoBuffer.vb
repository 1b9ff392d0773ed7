''' <summary>
''' Declares an undo buffer. Each Add accepts a descriptor with a string, Undo and Redo step through
''' the buffer, and both counts are readable. Sinks receive notifications and also provide their own
''' Undo and Redo functions, which take that string data.
''' </summary>
Public Interface IPACTwareUndoBuffer
    ' Methods
    Function AddEventSink(ByVal sink As IPACTwareUndoBufferEvents) As Boolean

    Function RemoveEventSink(ByVal sink As IPACTwareUndoBufferEvents) As Boolean

    Function Add(ByVal descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean

    Function Undo() As Boolean

    Function Redo() As Boolean

    Function Clear() As Boolean

    ' Properties
    ReadOnly Property RedoCount() As Integer

    ReadOnly Property UndoCount() As Integer

End Interface
Public Interface IPACTwareUndoBufferEvents
    ' Methods
    Sub OnAdd(ByVal descriptor As IPACTwareDescriptor)

    Sub OnUndo(ByVal descriptor As IPACTwareDescriptor)

    Sub OnRedo(ByVal descriptor As IPACTwareDescriptor)
    Sub OnClear()


    Function Undo(ByVal data As String) As Boolean
    Function Redo(ByVal data As String) As Boolean

End Interface
