''' <summary>
''' Lists the stages and outcomes reported while a scan runs asynchronously, numbered from zero in
''' declared order.
''' </summary>
Public Enum enumAsyncUIExecutionStates
    OnError
    CommDtmAdded
    CommDtmUpdated
    CommDtmDeleted
    ChannelDeleted
    ChannelUpdated
    DeviceUpdated
    ScanStarted
    CommDTMsConnected
    FDTScanStarted
    OnlineScanStarted
    ApplyStarted
    FoundAdded
    AddedConnected
    AddedUploaded
    ProjectSaved
    ScanFinished
    CloseWindow
End Enum
