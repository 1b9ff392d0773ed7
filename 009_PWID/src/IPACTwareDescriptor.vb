''' <summary>
''' Declares the identity that descriptor-based objects share: a string id, a version and an object
''' type.
''' </summary>
Public Interface IPACTwareDescriptor

  ReadOnly Property id() As String
  ReadOnly Property version() As String
  ReadOnly Property typ() As PACTwareEnumObjectTyp

End Interface
