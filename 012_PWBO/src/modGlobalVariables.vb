''' <summary>
''' Holds module-wide references to the kernel, UI, logging, error, database and authentication
''' interfaces plus the language and application helpers; modDebug and modMessage read PWBOLog,
''' PWBOError, MainLanguage and PWPOUiKernel from here.
''' </summary>
Module modGlobalVariables

    Public PWPOUiKernel As PWID.IPACTwareUIKernel
    Public PWPOGuiInvoke As PWID.IPACTwareGUIThreadInvoker
    Public PWPOWindowCol As PWID.IPACTwareWindowCollection

    Public PWBO As PWID.IPACTwareKernel
    Public PWBO3 As PWID.IPACTwareKernel3
    Public PWBOLog As PWID.IPACTwareLog
    Public PWBOError As PWID.IPACTwareErrorHandler
    Public PWBOInt As PWID.IPACTwareKernelInt
    Public PWBOAction As PWID.IPACTwareAction
    Public PWBOPriv As clsPWBO

    Public PWUA As PWID.IPACTwareUserAuthentication
    Public PWDB As PWID.IPACTwareDatabase
    Public PWDBInt As PWID.IPACTwareDatabaseInt

    Public PACTware As PWUtil3.clsPACTware
    Public MainLanguage As PWUtil3.clsLanguage

End Module
