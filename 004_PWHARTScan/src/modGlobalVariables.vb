' Shares host application interfaces, the add-in and localization across the whole project; each
' stays Nothing until assigned.
Option Strict Off
Option Explicit On
Imports PWID

Module modGlobalVariables
    Public PACTware As PWUtil3.clsPACTware
    Public MainLanguage As PWUtil3.clsLanguage
    Public PWPOUiKernel As IPACTwareUIKernel
    Public PWPOWindowCol As IPACTwareWindowCollection
    Public PWBO As IPACTwareKernel
    Public PWBOLog As IPACTwareLog
    Public PWBOError As IPACTwareErrorHandler
    Public PWBOAction As IPACTwareAction
    Public PWAddin As clsAddin
    ''' <summary>
    ''' clsCommDtm reads this for its default name and every menu caption, so it must be set first.
    ''' </summary>
    Public Localization As clsLanguageMessages
End Module
