''' <summary>
''' Declares the window contracts. A window is itself a descriptor that reports its type, source and
''' UI kind. Listeners attach through AddEventSink and RemoveEventSink, either on a single window or
''' on the window collection. Transaction events pair their start and end callbacks by an invokeid
''' string, and the end callback also reports success.
''' </summary>
Public Interface IPACTwareWindow
    Inherits IPACTwareDescriptor
    ' Methods
    Function AddEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean

    Function RemoveEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean

    Sub Show()

    Function Unload() As Boolean

    ' Properties
    ReadOnly Property Typ() As PACTwareEnumWindowTyp

    ReadOnly Property Source() As IPACTwareDescriptor

    ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType

    ReadOnly Property UiTypInfo() As String

    Property Caption() As String

    Overloads Property Language() As Integer

    Overloads Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean

End Interface
Public Interface IPACTwareWindowEvents
    ''' <summary>
    ''' Returns a Boolean, so a sink can answer whether the window may unload.
    ''' </summary>
    Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean

    Sub OnLoad(ByVal wnd As IPACTwareWindow)

    Sub OnUnload(ByVal wnd As IPACTwareWindow)

End Interface
Public Interface IPACTwareWindowCollection
    ' Methods
    Function AddEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean

    Function RemoveEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean

    Function Item(ByVal index As Object) As IPACTwareWindow

    ' Properties
    ReadOnly Property Count() As Integer

End Interface
Public Interface IPACTwareWindowCollectionEvents
    ''' <summary>
    ''' The index passed here has the same Object type that IPACTwareWindowCollection.Item accepts.
    ''' </summary>
    Sub OnAdd(ByVal index As Object)

    Sub OnRemove(ByVal index As Object)

End Interface
Public Interface IPACTwareTransactionEvents
    Sub OnTransactionStart(ByVal invokeid As String)

    Sub OnTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)

End Interface
