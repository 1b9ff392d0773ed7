''' <summary>
''' Four DTM connection states, numbered from zero, Disconnected being 0.
''' </summary>
Public Enum enumDtmOnlineState
    Disconnected
    Connecting
    ConnectedOffline
    ConnectedOnline
End Enum
