''' <summary>
''' Finds controls of the upgraded control arrays, which are named name and index (for example
''' btPassword2); index -1 looks for the plain name.
''' </summary>
Public Class clsControl
    ''' <summary>
    ''' Searches ctrls and their children; Nothing when no control has that name.
    ''' </summary>
    Public Shared Function GetControl(ByVal ctrls As Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As Control
        Dim found As Control()
        If index >= 0 Then name = name & index
        found = ctrls.Find(name, True)
        If found.Length = 0 Then Return Nothing
        Return found(0)
    End Function
End Class
