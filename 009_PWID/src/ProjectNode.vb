Imports System.Drawing
Public Enum PACTwareEnumProjectNodeTyp
    ''' <summary>
    ''' device
    ''' </summary>
    ID_DEVICE = 0
    ''' <summary>
    ''' device channel
    ''' </summary>
    ID_CHANNEL = 1
    ID_PLANT = 2
    ''' <summary>
    ''' project root (never copied to the clipboard)
    ''' </summary>
    ID_PROJECTROOT = 3
    ''' <summary>
    ''' quickstart node (a child takes its protocols from the node above it)
    ''' </summary>
    ID_QUICKSTART = 4
End Enum
''' <summary>
''' Event arguments are interface types, so handlers depend only on the contract and not on a
''' concrete class.
''' </summary>
Public Delegate Sub OnDiagnosisUpdateEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateEventArgs)
Public Delegate Sub OnDiagnosisUpdateFinishedEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateFinishedEventArgs)
Public Delegate Sub OnDiagnosisUpdateCycleFinishedEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateCycleFinishedEventArgs)
Public Delegate Sub OnDiagnosisUpdateCancelledEventHandler(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateCancelledEventArgs)

''' <summary>
''' Every event passes the node descriptor first, so one sink registered on many nodes can tell them
''' apart.
''' </summary>
Public Interface IPACTwareProjectNodeEvents
    Sub OnCaption(ByVal descriptor As IPACTwareDescriptor, ByVal caption As String)
    Sub OnIcon(ByVal descriptor As IPACTwareDescriptor, ByVal icon As Icon)
    ''' <summary>
    ''' This uses PACTwareEnumNodeChangeState, which is a different enum from the
    ''' PACTwareEnumDeviceChangeState reported by IPACTwareProjectNodeEvents3.
    ''' </summary>
    Sub OnChangeState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeChangeState)
    Sub OnOnlineState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeOnlineState)
    Sub OnVisible(ByVal descriptor As IPACTwareDescriptor, ByVal visible As Boolean)

End Interface

Public Enum PACTwareEnumProjectNodeState
    STATE_NOTLOADED = 0
    STATE_UP = 1
    STATE_NEWCREATED = 2
    STATE_EXISTINGCREATED = 3
    STATE_NEWENABLED = 4
    STATE_RUNNING = 5
    STATE_CONFIGURED = 6
    STATE_COMMUNICATIONSET = 7
    STATE_GOINGONLINE = 8
    STATE_ONLINE = 9
    STATE_GOINGOFFLINE = 10
    STATE_DESTROYED = 11
    STATE_ZOMBIE = 12
End Enum
''' <remarks>
''' identische Werte wie in DIS_Diagnosis
''' </remarks>
Public Enum PACTwareEnumProjectNodeDiagnosisState
    ''' <summary>
    ''' Plant is perfectly OK
    ''' </summary>
    DIAGNOSIS_ACTIVE = &H0
    ''' <summary>
    ''' something is strange, but we go on
    ''' </summary>
    MAINTENANCE_REQUIRED = &H1
    ''' <summary>
    ''' we should stop immediatly before
    ''' something indefinitly bad happens
    ''' </summary>
    FAILURE = &H3
    ''' <summary>
    ''' Uhh, someting is strange - I don't know
    ''' </summary>
    OUT_OF_SPECIFICATION = &H4
    ''' <summary>
    ''' Can be the output from a device to show its onlineresult,
    ''' but from the device to show the result of performing an action
    ''' </summary>
    CHECK_FUNCTION = &H7
    ''' <summary>
    ''' Values are not contiguous: 2, 5, 6 and 8 to &amp;HFD have no member, so never treat this
    ''' enum as a dense range or array index.
    ''' </summary>
    DIAGNOSIS_PASSIVE = &HFE
    NOT_SUPPORTED = &HFF
End Enum
Public Interface IPACTwareProjectNode3
    Function AddEventSink3(ByVal sink As IPACTwareProjectNodeEvents3) As Boolean

    Function RemoveEventSink3(ByVal sink As IPACTwareProjectNodeEvents3) As Boolean

    ' Properties
    ReadOnly Property Address() As String

    ''' <summary>
    ''' Changes of this value have a matching sink event, OnDeviceChangeState, which carries the old
    ''' and new state.
    ''' </summary>
    ReadOnly Property DeviceChangeState() As PACTwareEnumDeviceChangeState

    ReadOnly Property ProjectNodeState() As PACTwareEnumProjectNodeState

    ' Methods
    Function GetObjectPointer() As Object

    ''' <summary>
    ''' IPACTwareProjectNodeEvents3.OnSetTagname carries the old name, the new name and a success
    ''' flag for this kind of change.
    ''' </summary>
    Function SetTagname(ByVal tagname As String) As Boolean

    ''' <summary>
    ''' Counterpart of GetObjectPointer in this contract.
    ''' </summary>
    Sub ReleaseObjectPointer()

End Interface
