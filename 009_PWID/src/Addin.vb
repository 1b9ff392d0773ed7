' Declares add-in kind values and read-only protocol contracts; a protocol collection gives Count
' and Item lookup by an Object index.
Imports Microsoft.Win32
Public Enum PACTwareEnumAddinTyp
    ID_ADDIN_GENERAL = 0
    ID_ADDIN_PROJECT = 1
    ID_ADDIN_CATALOGUE = 2
End Enum
Public Interface IPACTwareProtocol
    ' Properties
    ReadOnly Property Id() As String

    ReadOnly Property Name() As String

End Interface
Public Interface IPACTwareProtocolCollection
    ' Properties
    ReadOnly Property Count() As Integer

    Function Item(ByVal index As Object) As IPACTwareProtocol
End Interface
