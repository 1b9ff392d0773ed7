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

    ''' <summary>
    ''' The label name & index (lblUser2); Nothing when there is none.
    ''' </summary>
    Public Shared Function GetLabelObj(ByVal ctrls As Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As Label
        Return TryCast(GetControl(ctrls, name, index), Label)
    End Function

    ''' <summary>
    ''' The index of a control array member: the digits its name ends with (btPassword3 gives 3);
    ''' -1 when the name ends without digits.
    ''' </summary>
    Public Shared Function GetControlIndex(ByVal ctrl As Control) As Integer
        Dim i As Integer = Len(ctrl.Name)
        Do While i > 0 AndAlso Char.IsDigit(ctrl.Name, i - 1)
            i = i - 1
        Loop
        If i = Len(ctrl.Name) Then Return -1
        Return CInt(Mid(ctrl.Name, i + 1))
    End Function
End Class
