''' <summary>
''' Declares the add-in contracts: an add-in kernel that Initialise hands a UI kernel, builds menus
''' per menu type and project node, and starts or ends user interfaces. StartApplication yields a
''' String, which TerminateApplication and OnTerminateApplication take back as refid. Every other
''' IPACTwareAddinKernelEvents callback names the add-in it concerns.
''' </summary>
Public Interface IPACTwareAddinCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal descriptorId As String) As IPACTwareDescriptor

End Interface

Public Interface IPACTwareAddinKernel

  Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean
  Function Unload() As Boolean
  ReadOnly Property Typ() As PACTwareEnumAddinTyp
  Property Language() As Integer
  Function GetMenu(ByVal typ As PACTwareEnumMenuTyp, ByVal node As IPACTwareProjectNode) As IPACTwareMenu
  Function StartApplication(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
  Function TerminateApplication(ByVal refid As String) As Boolean

End Interface

Public Interface IPACTwareAddinKernelEvents

  Sub OnUnload(ByVal addin As IPACTwareAddinKernel)
  Sub OnChanged(ByVal addin As IPACTwareAddinKernel)
  Sub OnTerminateApplication(ByVal refid As String)
  Sub OnMenuChanged(ByVal addin As IPACTwareAddinKernel, ByVal typ As PACTwareEnumMenuTyp)

End Interface
