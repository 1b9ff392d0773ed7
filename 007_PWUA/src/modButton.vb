' Finds a named, optionally indexed control through clsControl and returns it as a Button, or
' Nothing if the lookup or conversion throws.
Imports System.Windows.Forms
Imports PWID
Imports PWUtil3
Module modButton
    Function GetButtonObj(ByRef ctrls As System.Windows.Forms.Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As System.Windows.Forms.Button
        Try
            GetButtonObj = clsControl.GetControl(ctrls, name, index)
        Catch ex As Exception
            GetButtonObj = Nothing
        End Try
    End Function
End Module
