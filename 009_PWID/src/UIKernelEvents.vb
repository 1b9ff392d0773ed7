' Declares the UI kernel contracts: calls that open windows, message boxes, progress windows and
' menus for a descriptor or node, and the sink interfaces that receive the related events. Each
' later numbered interface adds features through its own AddEventSinkN and RemoveEventSinkN pair,
' so every sink version must be registered through the pair that takes its type. The events carry
' a seqid or refid string alongside the window or menu item.
Imports System.ComponentModel
Public Interface IPACTwareUIKernel

    ' Properties
    ReadOnly Property Language() As Integer

    ' Events
    Function AddEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean

    Function PACTwareKernel() As IPACTwareKernel
    Function ShowWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Function ShowModalWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    ''' <summary>
    ''' typ combines PACTwareEnumMessageTypes flags, and the returned PACTwareEnumMessageReturn
    ''' names the button the user chose.
    ''' </summary>
    Function ShowMessageBox(ByVal src As IPACTwareDescriptor, ByVal message As String, ByVal Title As String, ByVal typ As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn
    ''' <summary>
    ''' shows the device menu for a given projectnode
    ''' </summary>
    ''' <param name="node">projectnode</param>
    Function ShowDeviceMenu(ByVal node As IPACTwareProjectNode) As String
    ''' <summary>
    ''' creates and shows a progress window
    ''' </summary>
    ''' <param name="src">source descriptor of window</param>
    ''' <param name="title">title of progress window</param>
    ''' <remarks>
    ''' use IPACTwareWindow to update the progress state of the window
    ''' </remarks>
    Function ShowProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String
    Function ShowNonModalProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String

End Interface

Public Interface IPACTwareUIKernelEvents
    ' Methods
    Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow)
    Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow)
    Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow)

    ''' <summary>
    ''' last event after initialisation of PACTware
    ''' addins should first be initialised then
    ''' </summary>
    Sub OnInitialisedFinished()

    Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem)
End Interface

Public Interface IPACTwareUIKernelEvents5
    Inherits IPACTwareUIKernelEvents

    ''' <summary>
    ''' Because this interface inherits the base events, an implementer must provide both this
    ''' overload and the inherited two-argument OnShowWindow. The activatedExisting flag is the only
    ''' extra information in this overload.
    ''' </summary>
    Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow, ByVal activatedExisting As Boolean)
End Interface

Public Interface IPACTwareUIKernelAction

    ''' <summary>
    ''' Takes the same UI kind and typinfo pair as ShowWindow, but starts from a project node
    ''' instead of a descriptor.
    ''' </summary>
    Function DoProjectNodeAction(ByVal projectnode As IPACTwareProjectNode, ByVal uityp As PACTwareEnumUserinterfaceType, _
                                 ByVal typinfo As String) As String

End Interface

Public Interface IPACTwareUIKernel3

    'Events3
    Function AddEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean
    Function RemoveEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean


    Function ShowPlantNodeMenu(ByVal node As IPACTwarePlantNode3) As String
    ''' <summary>
    ''' OnStartAsyncAction in IPACTwareUIKernelEvents3 carries a refid and a success flag, matching
    ''' the refid parameter of this call.
    ''' </summary>
    Function StartAsyncAction(ByVal refid As String, ByVal title As String, ByVal actioncol As IPACTwareAsyncActionProviderCollection) As Boolean


End Interface

Public Interface IPACTwareUIKernelEvents3

    Sub OnShowPlantNodeMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem)
    Sub OnStartAsyncAction(ByVal refid As String, ByVal success As Boolean)

End Interface

Public Interface IPACTwareUIKernel4
    Function AddEventSink4(ByVal sink As IPACTwareUIKernelEvents4) As Boolean
    Function RemoveEventSink4(ByVal sink As IPACTwareUIKernelEvents4) As Boolean

End Interface
Public Interface IPACTwareUIKernelEvents4
    Sub OnSingleInstanceReloaded(ByVal instancecmdline As String)
End Interface
