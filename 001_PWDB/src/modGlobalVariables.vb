Module modGlobalVariables

    ''' <summary>
    ''' Set by clsPWDB.Initialise from the kernel it is given and cleared by Terminate.
    ''' </summary>
    Public PWBO As PWID.IPACTwareKernel
    Public PWBO3 As PWID.IPACTwareKernel3
    Public PWBOLog As PWID.IPACTwareLog
    Public PWBOError As PWID.IPACTwareErrorHandler
    Public PWBOInt As PWID.IPACTwareKernelInt

    Public PWPOUiKernel As PWID.IPACTwareUIKernel
    Public PWPOWindowCol As PWID.IPACTwareWindowCollection

    Public PACTware As PWUtil3.clsPACTware
    Public MainLanguage As PWUtil3.clsLanguage

End Module
