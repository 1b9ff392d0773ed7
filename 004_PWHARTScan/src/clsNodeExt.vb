' Base class for nodes that have a menu. It stores a node object and id, supplies a separator
' helper, and returns no menu unless a subclass overrides GetMenu.
Option Strict Off
Option Explicit On

Imports PWID

Public Class clsNodeExt

    Public Node As Object
    Public Id As String

    ''' <summary>
    ''' A separator is a plain item with the text "-" and no callback.
    ''' </summary>
    Protected Sub AddSeparator(ByRef oMenu As clsMenu)
        Dim oItem As clsMenuItem
        oItem = New clsMenuItem("-", False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Nothing)
        oItem.Callback = Nothing
        oMenu.Add(oItem)
    End Sub

    Public Overridable Function GetMenu() As clsMenu
        Return Nothing
    End Function


    Protected Delegate Sub delCallback()

End Class
