' Returns a new random GUID in upper case, wrapped in braces.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic

Public Module clsGuid

  Public Function GetGuid() As String
    GetGuid = "{" & VB.UCase(System.Guid.NewGuid.ToString) & "}"
  End Function

End Module
