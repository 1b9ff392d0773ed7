Imports System.Windows.Forms

Public Module clsCheckbox

    Public Sub SetCheckbox(ByVal chk As CheckBox, ByVal value As Short)

        ' Any nonzero value checks the box; only zero clears it.
        chk.Checked = IIf(value, True, False)

    End Sub

    Public Function GetCheckbox(ByVal chk As CheckBox, Optional ByVal truepart As Object = 1, Optional ByVal falsepart As Object = 0) As Object

        GetCheckbox = IIf(chk.Checked, truepart, falsepart)

    End Function

    ''' <summary>
    ''' The check box name & index (chkUser2) among ctrls and their children; Nothing when there
    ''' is none.
    ''' </summary>
    Public Function GetCheckboxObj(ByVal ctrls As Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As CheckBox
        Return TryCast(clsControl.GetControl(ctrls, name, index), CheckBox)
    End Function

End Module
