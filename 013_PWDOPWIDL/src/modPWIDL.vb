Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Module modPWIDL

    ''' Helper Functions
    Friend Function IsCOMEqual(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        If (obj1 Is Nothing Or obj2 Is Nothing) Then
            Return False
        End If

        Dim uk1 As IntPtr
        Dim uk2 As IntPtr
        Dim value As System.Boolean

        ' Retrieve the RCW's unique IUnknown pointer
        uk1 = Marshal.GetIUnknownForObject(obj1)
        uk2 = Marshal.GetIUnknownForObject(obj2)

        ' Now you can test for COM object equality
        value = (uk1.ToInt64 = uk2.ToInt64)

        ' Release both references
        Marshal.Release(uk1)
        Marshal.Release(uk2)
        Return value
    End Function

    Friend Sub ReleaseComDtm(ByVal obj As Object)
        Dim count As Integer
        ' ReleaseComObject returns the remaining RCW count, so the loop runs until the count
        ' reaches 0. A throw, such as for a non-COM object, also ends the loop.
        Do
            Try
                count = Marshal.ReleaseComObject(obj)
            Catch
                Exit Do
            End Try
        Loop While (count > 0)
    End Sub


End Module
