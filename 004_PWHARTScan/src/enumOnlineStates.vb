''' <summary>
''' Member order sets the numeric values, so it must stay in line with the states of that module.
''' </summary>
Public Enum enumOnlineStates
    'Same Online States as in DTMAsync Modul
    Disconnected
    Connecting
    Connected
    Disconnecting
    TransationStarted
    SpecialTransationStarted
    SpecialTransactionFinished
    TransactionFinished
    Canceled
    Finished
    ErrorFinished
    ConnectFailed
    TransactFailed
    DisconnectFailed
End Enum
