' Holds one DTM's descriptive and identifying strings, its catalog object and its icon.
Option Strict Off
Option Explicit On

Public Class clsDtm


    Public Name As String
    Public FullName As String
    Public Vendor As String
    Public Version As String
    Public Description As String
    Public ManufacturerId As String
    Public DeviceType As String
    Public SubDeviceType As String
    Public DeviceRevisionLevel As String
    Public FdtDtmInfo As String
    Public ProtocolId As String

    Public CatalogObject As Object

    Public Icon As Icon

    ''' <summary>
    ''' Returning Name means any string conversion of a clsDtm, such as a list display, shows its
    ''' name.
    ''' </summary>
    Overrides Function ToString() As String
        Return Name
    End Function

End Class
