' Pairs a display name and an icon with a device object.
Option Strict Off
Option Explicit On

Public Class clsDeviceNames

    Public Name As String
    Public Device As Object
    Public Icon As Icon

End Class
