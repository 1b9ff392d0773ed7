Imports System.Windows.Forms

Module modCheckbox

    Public Sub SetCheckbox(ByRef chk As CheckBox, ByVal value As Short)

        ' Any nonzero value checks the box; only zero clears it.
        chk.Checked = IIf(value, True, False)

    End Sub

    Public Function GetCheckbox(ByRef chk As CheckBox, Optional ByRef truepart As Object = 1, Optional ByRef falsepart As Object = 0) As Object

        GetCheckbox = IIf(chk.Checked, truepart, falsepart)

    End Function

End Module
