''' <summary>
''' Message class of a monitor row, kept as the user data of the class column. The number is what a
''' .LOG file carries in brackets after the class text; 0 (unknown) is written without brackets.
''' </summary>
Module modGlobalConsts

    Public Enum MESSAGE_CLASS
        MSG_UNKNOWN = 0
        MSG_DEBUG = 1
        MSG_TRACE = 2
        MSG_ERROR = 3
        MSG_FDTCALL = 4
        MSG_COM = 5
    End Enum

End Module
