''' <summary>
''' Holds shared string constants: the PACTware 3.5 registry key path, a registry value name and
''' three class ID GUIDs in braced string form.
''' </summary>
Module GlobalConsts

    'Konstanten für den Zugriff auf die Registry
    Public Const REG_PACTWARE As String = "Software\PACTware\PACTware 3.5\"
    ''' <summary>
    ''' Identical to REG_PACTWARE, trailing backslash included, so changing only one of them makes
    ''' the two point at different registry keys.
    ''' </summary>
    Public Const CREGPATH As String = "Software\PACTware\PACTware 3.5\"
    Public Const CUSERLOGIN As String = "USERLOGIN"

    'ClassIDs
    Public Const CCLASSID_PWUA As String = "{F23058D1-6C6B-4442-A7D9-850A0CCB4523}"
    Public Const CCLASSID_DEBUG As String = "{16A92BDC-7213-47c8-B7C1-21BE76EDC631}"
    Public Const CCLASSID_BASE_CONTROL As String = "{C5001710-59EE-4722-A655-0F6DF10F915B}"

End Module
