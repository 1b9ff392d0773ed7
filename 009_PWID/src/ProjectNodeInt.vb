' Declares the internal project node contract. Device operations (download, upload, connect,
' disconnect, cancel) return Boolean, and matching sink callbacks carry the node id. There are two
' sink versions; the second adds a success flag to each callback. StartApplication returns a
' String, and TerminateApplication and OnTerminateApplication each take a String refid.
Imports System.ComponentModel
Public Interface IPACTwareProjectNodeInt
    ' Methods
    Function AddEventSink(ByVal sink As IPACTwareProjectNodeIntEvents) As Object
    Function RemoveEventSink(ByVal sink As IPACTwareProjectNodeIntEvents) As Object

    Function Download() As Boolean
    Function Upload() As Boolean
    Function Connect() As Boolean
    Function Disconnect() As Boolean
    Function Cancel() As Boolean

    Function GetMenu(ByVal type As PACTwareEnumMenuTyp) As IPACTwareMenu
    ' Properties
    ReadOnly Property DeviceObject() As IPACTwareDevice


    ''' <summary>
    ''' StartProjectDownload and EndProjectDownload form a pair, and each has its own callback in
    ''' both sink versions.
    ''' </summary>
    Function StartProjectDownload() As Boolean
    Function EndProjectDownload() As Boolean
    Function FunctionAvailable(ByVal typ As PACTwareEnumNodeFunction) As Object
    Function StartApplication(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Function TerminateApplication(ByVal refid As String) As Object
End Interface

Public Interface IPACTwareProjectNodeIntEvents

    Sub OnConnect(ByVal nodeid As String)
    Sub OnDisConnect(ByVal nodeid As String)
    Sub OnDownload(ByVal nodeid As String)
    Sub OnUpload(ByVal nodeid As String)
    Sub OnStartProjectDownload(ByVal nodeid As String)
    Sub OnEndProjectDownload(ByVal nodeid As String)
    Sub OnTerminateApplication(ByVal refid As String)

End Interface

Public Interface IPACTwareProjectNodeIntEvents2
    Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean)
End Interface

Public Enum PACTwareEnumDeviceUseCase
    ''' <summary>
    ''' These members have no explicit values, so they number 0 to 9 in declaration order. Inserting
    ''' a member shifts every later value.
    ''' </summary>
    ID_DOWNLOAD
    ID_UPLOAD
    ID_CONNECT
    ID_DELETE
    ID_VISIBLE
    ID_SERIALNUMBER
    ID_IMPORT
    ID_EXPORT
    ID_COMPARE
    ID_ETCP_USE

End Enum
