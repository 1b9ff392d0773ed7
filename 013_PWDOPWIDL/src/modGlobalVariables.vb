Option Strict On
Option Explicit On

Imports PWID
Imports PWUtil3

''' <summary>
''' These stay Nothing until assigned. modDebug checks PWBOLog and PWBOError first, but modMessage
''' uses MainLanguage and PWPOUiKernel without a check.
''' </summary>
Module modGlobalVariables
    'Require References
    Public PACTware As clsPACTware
    'Optional References
    Public MainLanguage As clsLanguage

    'all needed cPACTware_PWIDL-Interfaces
    Public PWPOUiKernel As IPACTwareUIKernel             'implements IPACTkernel*
    Public PWPOWindowCol As IPACTwareWindowCollection    'implements IPACTwindow*

    Public PWBO As IPACTwareKernel
    Public PWBOLog As IPACTwareLog
    Public PWBOError As IPACTwareErrorHandler

    'these are used in cPWPO_PWIDL to activate a Menuitem
    Public MenuParameterStr As String
    Public MenuOfflineStr As String
    Public MenuOnlineStr As String
    Public MenuMeasurementStr As String
    Public MenuDiagnosisStr As String
    Public MenuTrendStr As String
    Public MenuSimulateStr As String
    Public MenuSetValueStr As String
    Public MenuServiceStr As String
    Public MenuAnalyseStr As String

    ' FieldBus Context Language Support
    Public DownloadStr As String
    Public UploadStr As String

    ' DTM/DD Event Handling
    Public PWIDLEvent As clsPACTwareEvent

    ' Database Interface
    Public PWDB As IPACTwareDatabase

    'Device Object Interface
    Public PWDO As IPACTwareDevice

End Module
