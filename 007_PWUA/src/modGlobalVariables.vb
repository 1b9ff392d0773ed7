Module modGlobalVariables
    Public MainLanguage As PWUtil3.clsLanguage
    Public PACTware As PWUtil3.clsPACTware              'Help Class to read global infos from pactware folders
    Public PWPOUiKernel As PWID.IPACTwareUIKernel                'UI-Site IPACTwarePOControl Interface pointer OUR connection to PACTware
    Public PWPOWindowCol As PWID.IPACTwareWindowCollection     'Contains Pointer to all created windows
    Public PWBO As PWID.IPACTwareKernel
    Public PWBOLog As PWID.IPACTwareLog
    Public PWBOError As PWID.IPACTwareErrorHandler
End Module
