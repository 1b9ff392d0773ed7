' Constants used across the project: form type numbers, node name strings, registry paths, marker
' strings, escape names, resource and string ids, category codes, DTM feature flags and class id
' strings. They are Public members of a module, so other files use them without qualification.
Option Strict On
Option Explicit On

Module modGlobalConsts

    ''' <summary>
    ''' Form types are numbered 0 to 10 without gaps, and PW_FRM_MAX aliases the last one, so a loop
    ''' from 0 to PW_FRM_MAX visits all eleven.
    ''' </summary>
    Public Enum PACTwareUserInterfaceType
        PW_FRM_INFO = 0
        PW_FRM_DESC = 1
        PW_FRM_PARAMETER = 2
        PW_FRM_STATE = 3
        PW_FRM_MONITOR = 4
        PW_FRM_SIMULATE = 5
        PW_FRM_ONLINE = 6
        PW_FRM_SERVICE = 7
        PW_FRM_TREND = 8
        PW_FRM_SETVALUE = 9
        PW_FRM_EDIT = 10
        PW_FRM_MAX = PW_FRM_EDIT
    End Enum

    ''' <summary>
    ''' Major, minor and revision parts of the application version, giving 0.1.0.
    ''' </summary>
    Public Const APPMAJOR As Integer = 0
    Public Const APPMINOR As Integer = 1
    Public Const APPREVISION As Integer = 0

    ''' <summary>
    ''' Node name strings; each value is the literal name text, so changing one changes the name
    ''' produced or matched wherever the constant is used.
    ''' </summary>
    Public Const CNODE_VERSION As String = "Version"
    Public Const CNODE_VENDOR As String = "Vendor"
    Public Const CNODE_ID As String = "Id"
    Public Const CNODE_NICNAME As String = "Nicname"
    Public Const CNODE_DATAID As String = "DataId"
    Public Const CNODE_DATA As String = "Data"
    Public Const CNODE_PAR_NAME As String = "ParName"
    Public Const CNODE_PAR_DATATYPE As String = "ParDataType"
    Public Const CNODE_PAR_DATA As String = "ParData"
    Public Const CNODE_CREATIONDATE As String = "CreationDate"
    Public Const CNODE_CHANGEDATE As String = "ChangeDate"
    Public Const CNODE_COMMENT As String = "Comment"

    ' PACTware Version 3.x Register Path
    Public Const REG_PACTWARE As String = "Software\PACTware\PACTware 3.5\"

    ''' <summary>
    ''' Holds the same path as REG_PACTWARE; both end in a backslash so a subkey name can be
    ''' appended directly.
    ''' </summary>
    Public Const CREGPATH As String = "Software\PACTware\PACTware 3.5\"
    Public Const CWINDOWDEFAULT As String = "PACTWAREWNDPOS.DEF"
    Public Const CSETTINGS As String = "Settings"

    Public Const CPWPARENT As String = "#PWPARENT#"
    Public Const CCREATECATALOGUE As String = "##CREATECATALOGUE##"
    Public Const CANALYSE As String = "##ANALYSSTRUCTURE##"

    ' Debug Tool PWInfo.exe needs this subkey
    Public Const REG_PACTWARE_ROOT As String = "Software\PACTware Edition 2"
    ''' <summary>
    ''' The concatenation yields "Software\PACTware Edition 2\Components".
    ''' </summary>
    Public Const REG_PACTWARE_COMP As String = REG_PACTWARE_ROOT & "\Components"

    'Constants for ResourceTable
    Public Const ID_VENDOR_ICON As Short = 100
    Public Const ID_MODULE_ICON As Short = 101

    'Constants for FDT 1.1 Escapes
    Public Const ID_ESC_HELP_SUPPORTED As String = "PACTWARE_HELP_SUPPORTED"
    Public Const ID_ESC_HELP_SHOW As String = "PACTWARE_HELP_SHOW"
    Public Const ID_ESC_DEL_DTM As String = "PACTWARE_DELETE_DTM"
    Public Const ID_ESC_START_PRJ_DOWNLOAD As String = "PACTWARE_START_PRJ_DOWNLOAD"
    Public Const ID_ESC_STOP_PRJ_DOWNLOAD As String = "PACTWARE_STOP_PRJ_DOWNLOAD"
    Public Const ID_ESC_PRINT_SUPPORTED As String = "PACTWARE_PRINT_SUPPORTED"
    Public Const ID_ESC_PRINT_QUERY_PARAMETER As String = "ID_ESC_PRINT_QUERY_PARAMETER"

    'Constants for GetString
    Public Const ID_STR_CLASSNAME As Short = 200
    Public Const ID_STR_DTM_NAME As Short = 201
    Public Const ID_STR_DTM_INFO As Short = 202

    'Constants for Categories
    Public Const CAT_ROOT As Short = 0
    ''' <summary>
    ''' CAT_ROOT, CAT_EVERYONE and CAT_NOTHING all equal 0, so comparing values cannot tell them
    ''' apart.
    ''' </summary>
    Public Const CAT_EVERYONE As Short = 0
    Public Const CAT_NOTHING As Short = 0
    Public Const CAT_DRIVER As Short = 1
    Public Const CAT_GATEWAY As Short = 2
    Public Const CAT_DEVICE As Short = 3
    Public Const CAT_BLOCKDEVICE As Short = 4

    'Constants for DTM Class-ID
    Public Const INT_FDT100_HART As Integer = CInt(&H10000001)
    Public Const INT_NOTHING As Short = -1
    Public Const INT_PC As Short = 0

    ' DTM Feature Flags
    Public Const DTM_FEATURE_CONNECT As Integer = 1
    Public Const DTM_FEATURE_READWRITE As Integer = 2
    Public Const DTM_FEATURE_DELETEDEVICE As Integer = 4
    Public Const DTM_FEATURE_ANALYSE As Integer = 8
    Public Const DTM_FEATURE_DOWNLOAD As Integer = 16

    'Class ID & Category ID
    Public Const CCLASSID_PWDO As String = "{F458DA44-A6FB-4e01-BF22-996C8918C143}"
    Public Const CCLASSID_DEBUG As String = "{014E0071-2B69-4970-AB2E-34726133179A}"

    Public Const CCLASSID_BASE_CONTROL As String = "{74616422-71AA-4072-A281-2CD6D25C0DBA}"

End Module
