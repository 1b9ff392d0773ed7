' Kernel, error-handler and log references shared by the whole add-in.
Imports PWID

Module modGlobalVariables
    Public PWPOUiKernel As IPACTwareUIKernel
    Public PWBOError As IPACTwareErrorHandler
    Public PWBOLog As IPACTwareLog

End Module
