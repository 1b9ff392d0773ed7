''' <summary>
''' Defines the device change states and a node event sink whose callbacks each carry the descriptor
''' plus the old and new values, so a handler can react to the transition itself rather than only to
''' the end state.
''' </summary>
Public Enum PACTwareEnumDeviceChangeState
    ID_DSTATE_UNKNOWN = 0
    ID_DSTATE_UNCHANGED = 1
    ID_DSTATE_CHANGED = 2
End Enum
Public Interface IPACTwareProjectNodeEvents3
    Sub OnDeviceChangeState(ByVal descriptor As IPACTwareDescriptor, ByVal oldstate As PACTwareEnumDeviceChangeState, ByVal newstate As PACTwareEnumDeviceChangeState)
    Sub OnSetTagname(ByVal descriptor As IPACTwareDescriptor, ByVal oldtagname As String, ByVal newtagname As String, ByVal success As Boolean)
    Sub OnAddress(ByVal descriptor As IPACTwareDescriptor, ByVal oldaddress As String, ByVal newaddress As String)
    Sub OnProejctNodeState(ByVal descriptor As IPACTwareDescriptor, ByVal oldstate As PACTwareEnumProjectNodeState, ByVal newstate As PACTwareEnumProjectNodeState)

End Interface
