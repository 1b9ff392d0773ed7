''' <summary>
''' Holds shared constants: the registry root under which settings and plug-in paths are read, a
''' window layout file name, class identifiers, marker strings that identify the save and progress
''' dialogs, the three save dialog results and a default language identifier.
''' </summary>
Module modGlobalConsts
    ''' <summary>
    ''' Constant references resolve regardless of declaration order, so this alias of CREGPATH is
    ''' valid.
    ''' </summary>
    Public Const REG_PACTWARE As String = CREGPATH
    Public Const CREGPATH As String = "Software\PACTware\PACTware 3.5\"
    Public Const CWINDOWDEFAULT As String = "PACTWAREWNDPOS.DEF"

    Public Const REG_PACTWARE_ROOT_24 As String = "Software\PACTware Edition 2"

    'CLSIDs 
    Public Const CCLASSID_PWBO As String = "{48A2E6A0-2924-4231-A03F-1B170560BD1C}"
    Public Const CCLASSID_PWCAT As String = "{3BB26ABA-F49F-4264-B610-39E402402986}"
    Public Const CCLASSID_DEBUG As String = "{2AC3D974-B4C8-4206-BAF8-631B553864C8}"
    Public Const CCLASSID_DOCOL As String = "{F670AFB6-B6C9-4beb-8CAE-C5064DE6F3A0}"
    Public Const CCLASSID_BASE_CONTROL As String = "{BF398492-916A-4a4e-9451-8533FA910E40}"

    'UI-ID for progress or save dialog
    Public Const CUI_SAVE As String = "######SAVEDIALOG#######"
    Public Const CUI_PROGRESS As String = "######PROGRESSDIALOG#######"

    'Result of Savedialog
    Public Const CSAVE_CANCEL As Integer = 0
    Public Const CSAVE_NO As Integer = 1
    Public Const CSAVE_YES As Integer = 2

    Public Const CDEFLANGUAGEID As Integer = 1031

End Module
