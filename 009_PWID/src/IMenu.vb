' Declares a menu as a counted list of items, each with a caption, parent, state flags, icon and
' the UI type and typinfo pair. Count here is Long, unlike the Integer counts of the other
' collections.
Imports System.Drawing

Public Interface IPACTwareMenu

  ReadOnly Property Count() As Long
  Function Item(ByVal index As Object) As IPACTwareMenuItem

End Interface

Public Interface IPACTwareMenuItem

  ReadOnly Property Caption() As String
  ReadOnly Property Parent() As IPACTwareMenuItem
  ReadOnly Property Enabled() As Boolean
  ReadOnly Property Checked() As Boolean
  ReadOnly Property Icon() As Icon
  ReadOnly Property UiTypInfo() As String
  ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType

End Interface
