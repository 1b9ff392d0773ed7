' Groups a channel's name, number, FDT channel interface and device collection; Destroy drops the
' interface and collection references.
Option Strict Off
Option Explicit On 
Imports Jigfdt.Fdt100
Public Class clsChannel
    Inherits clsNodeExt
    Public Name As String
    Public Number As String
    Public oChannel As IFdtChannel
    Public colDevices As New Collection

    Public Sub Destroy()
        colDevices = Nothing
        oChannel = Nothing
    End Sub
End Class
