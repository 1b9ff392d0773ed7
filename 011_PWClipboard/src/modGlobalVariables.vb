''' <summary>
''' Global host log and error-handler references, read by debug routines when set.
''' </summary>
Friend Module modGlobalVariables
    Public PWBOLog As PWID.IPACTwareLog
    Public PWBOError As PWID.IPACTwareErrorHandler
End Module
