''' <summary>
''' ID_SAVE_YES is 0, so an uninitialised variable of this type means yes.
''' </summary>
Public Enum PACTwareEnumSaveMode
    ID_SAVE_YES = 0
    ID_SAVE_NO = 1
    ID_SAVE_ASK = 2
End Enum
Public Enum PACTwareEnumDocumentClassification
    ID_HELP = 0
    ID_TECHNICALDOCUMENTATION = 1
    ID_ORDERINGINFORMATION = 2
    ID_MISCELLANEOUS = 3
End Enum
Public Enum PACTwareEnumMenuTyp
    ID_MENU_FILE = 0
    ID_MENU_VIEW = 1
    ID_MENU_DEVICE = 2
    ID_MENU_PROJECT = 3
    ID_MENU_EXTRAS = 4
    ID_MENU_HELP = 5
    ''' <summary>
    ''' The values jump from 5 to 10 and from 12 to 20, so the enum is not contiguous.
    ''' </summary>
    ID_MENU_DEVICE_MAIN = 10
    ID_MENU_DEVICE_ADDITIONAL = 11
    ID_MENU_DEVICE_PRINT = 12
    ID_MENU_MAIN_TOOLBAR = 20
    ID_MENU_TOOLBAR = 21
    ID_TOOLBAR_PROJECT = 22
    ''' <summary>
    ''' 20 is also the value of ID_MENU_MAIN_TOOLBAR, so Select Case and ToString cannot tell these
    ''' two names apart.
    ''' </summary>
    ID_TOOLBAR_DEVICE = 20
    ID_TOOLBAR_VIEW = 23
    ''' <summary>
    ''' 21 is also the value of ID_MENU_TOOLBAR, so the two names are the same value.
    ''' </summary>
    ID_TOOLBAR_SPECIFIC = 21
End Enum
Public Enum PACTwareEnumLogTyp
    ID_LOG_TRACE = 0
    ID_LOG_COM = 1
    ID_LOG_DEBUG = 2
    ID_LOG_WARNING = 3
    ID_LOG_ERROR = 4
End Enum
Public Enum PACTwareEnumNodeFunction
    ''' <summary>
    ''' device supports read operation
    ''' </summary>
    ID_READDEVICEDATA = 0
    ''' <summary>
    ''' device supports write operation
    ''' </summary>
    ID_WRITEDEVICEDATA = 1
    ''' <summary>
    ''' device supports connect option
    ''' </summary>
    ID_CONNECT = 2
    ''' <summary>
    ''' device supports disconnect option
    ''' </summary>
    ID_DISCONNECT = 3
    ''' <summary>
    ''' channel supports add child option
    ''' </summary>
    ID_ADDCHILDS = 4
    ''' <summary>
    ''' channel supports remove child option
    ''' </summary>
    ID_REMOVECHILDS = 5
    ''' <summary>
    ''' device supports property dialog option
    ''' </summary>
    ID_PROPERTY_WINDOW = 6

End Enum
