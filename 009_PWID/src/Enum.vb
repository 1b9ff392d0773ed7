''' <summary>
''' Holds shared enumerations for node change and online state, message boxes, user interface kinds
''' and window kinds. Message type values are bit flags meant to be combined, and the return values
''' name the button the user chose.
''' </summary>
Public Enum PACTwareEnumNodeChangeState

    ID_PSTATE_UNKNOWN = 0
    ID_PSTATE_DEFAULTVALUE = 1
    ID_PSTATE_PERSISTENTMODIFIED = 2
    ID_PSTATE_TRANSIENTMODIFIED = 3
    ID_PSTATE_PERSISTENTLOADED = 4
    ID_PSTATE_TRANSIENTLOADED = 5

End Enum

Public Enum PACTwareEnumNodeOnlineState

    ID_OSTATE_UNKNOWN = 0
    ID_OSTATE_NOCONNECTION = 1
    ID_OSTATE_CONNECTEDOFFLINE = 2
    ID_OSTATE_CONNECTEDONLINE = 3

End Enum

Public Enum PACTwareEnumMessageReturn

    ID_MSGRC_OK = 1
    ID_MSGRC_CANCEL = 2
    ID_MSGRC_ABORT = 3
    ID_MSGRC_RETRY = 4
    ID_MSGRC_IGNORE = 5
    ID_MSGRC_YES = 6
    ID_MSGRC_NO = 7

End Enum

Public Enum PACTwareEnumMessageTypes

    ''' <summary>
    ''' The flag groups sit in separate bits: button set 0 to 5, icon 16 to 64, default button 256
    ''' or 512, modality 4096. For example, YESNO + QUESTION + DEFAULTBUTTON2 gives 4 + 32 + 256 =
    ''' 292.
    ''' </summary>
    ID_MSG_OKONLY = 0
    ID_MSG_OKCANCEL = 1
    ID_MSG_ABORTRETRYIGNORE = 2
    ID_MSG_YESNOCANCEL = 3
    ID_MSG_YESNO = 4
    ID_MSG_RETRYCANCEL = 5
    ID_MSG_CRITICAL = 16
    ID_MSG_QUESTION = 32
    ID_MSG_EXCLAMATION = 48
    ID_MSG_INFORMATION = 64
    ''' <summary>
    ''' DEFAULTBUTTON1 and APPLICATIONMODAL are 0, like OKONLY, so they apply whenever no other flag
    ''' from their group is added.
    ''' </summary>
    ID_MSG_DEFAULTBUTTON1 = 0
    ID_MSG_DEFAULTBUTTON2 = 256
    ID_MSG_DEFAULTBUTTON3 = 512
    ID_MSG_APPLICATIONMODAL = 0
    ID_MSG_SYSTEMMODAL = 4096
    ID_MSG_MSGBOXSETFOREGROUND = 65536
    ID_MSG_MSGBOXRIGHT = 524288
    ID_MSG_MSGBOXRTLREADING = 1048576

End Enum

Public Enum PACTwareEnumUserinterfaceType

    ''' <summary>
    ''' The values skip 10, 18 and 19, so code must not loop over a numeric range and assume that
    ''' every number is a member.
    ''' </summary>
    PW_FRM_USERDEFINED = 0
    PW_FRM_CONFIGURATION = 1
    PW_FRM_PARAMETER = 2
    PW_FRM_DIAGNOSIS = 3
    PW_FRM_SIMULATE = 4
    PW_FRM_ONLINE = 5
    PW_FRM_SERVICE = 6
    PW_FRM_MEASUREMENT = 7
    PW_FRM_TREND = 8
    PW_FRM_SETVALUE = 9
    PW_FRM_ASSET_MANAGEMENT = 11
    PW_FRM_AUDIT_TRAIL = 12
    PW_FRM_MANAGEMENT = 13
    PW_FRM_OFFLINE_COMPARE = 14
    PW_FRM_ONLINE_COMPARE = 15
    PW_FRM_PROPERTIES = 16
    PW_FRM_EDIT = 17
    PW_FRM_DEVICEDEFINED = 20
    PW_FRM_ABOUT = 21
    PW_FRM_OPTIONS = 22
    PW_FRM_PWPOWINDOW = 23
    PW_FRM_ADDIN_STANDARD = 24

End Enum

Public Enum PACTwareEnumWindowTyp

    ID_WINDOW_MDI = 0
    ID_WINDOW_MODAL = 1
    ID_WINDOW_APPLICATION = 2
    ID_WINDOW_PROGRESS = 3

End Enum
