''' <summary>
''' Shared constants: marker prefix and suffix on tree-node texts, which sorting strips before
''' comparing, plus registry, settings and file names and COM class identifiers.
''' </summary>
Friend Module modGlobalConsts

    Public Const CCHANGESIGN As String = "[ * ] "
    Public Const CCONNECTSIGN As String = " #"
    ''' <summary>Registry path for PACTware 3.5</summary>
    Public Const REG_PACTWARE As String = "Software\PACTware\PACTware 3.5\"
    Public Const CREGPATH As String = REG_PACTWARE
    Public Const CWINDOWDEFAULT As String = "PACTWAREWNDPOS.DEF"
    Public Const CSETTINGS As String = "Settings"

    Public Const CCLASSID_DEBUG As String = "{46C5EE19-4ABC-4da3-AB7D-F4864CDD3C8A}"
    Public Const CCLASSID_ADDIN As String = "{C8BADB3D-FC06-4c8b-9219-7715DD652B6D}" 'PWAddIn
    Public Const CCLASSID_CLIPBOARD_CONTROL As String = "{9CC55696-5F1F-4144-A5A4-304883C72708}" 'PACTware.CLIPBOARD.ClipOCX

End Module
