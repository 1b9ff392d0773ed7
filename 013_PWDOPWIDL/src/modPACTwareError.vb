' Failure HRESULT codes, negative as Integer, named for FDT DTM errors.
Option Strict On
Option Explicit On

Module modPACTwareError
    Public Const FDT_E_DTM_USER_CANCEL As Integer = &H80041004
    Public Const FDT_E_DTM_TYPE_NOT_SUPPORTED As Integer = &H80041003

End Module
