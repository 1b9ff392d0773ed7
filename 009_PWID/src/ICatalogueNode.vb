' Describes entries of the device catalogue and the read-only metadata attached to them: vendor,
' type id, protocols, icon, dataset formats, variants and documents. A catalogue node reaches its
' IPACTwareDevice through DeviceObject and keeps persistent strings keyed by an
' IPACTwareDescriptor. It reports visibility and changes to sinks that receive that descriptor.
' The collection interfaces all share one shape, Count plus an Item that takes an Object index.
' System.Drawing is imported for the Icon and Bitmap property types.
Imports System.Drawing

Public Interface IPACTwareCatalogueNode

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean

  ' Properties
  ReadOnly Property Name() As String
  ReadOnly Property Description() As String
  ReadOnly Property Vendor() As String
  ReadOnly Property DeviceTypeid() As String
  ReadOnly Property Group() As String
  ReadOnly Property SupportedProtocols() As IPACTwareProtocolCollection
  ReadOnly Property RequiredProtocols() As IPACTwareProtocolCollection
  ReadOnly Property Icon() As Icon
  ''' <summary>
  ''' Language and Visible are the only settable properties of a catalogue node; every other
  ''' property is read-only through this interface.
  ''' </summary>
  Property Language() As Integer
  ReadOnly Property DeviceObject() As IPACTwareDevice
  Property Visible() As Boolean
  ReadOnly Property PrivateNode() As Boolean

  ' Methods
  Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean
  Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String
  Function UseCaseSupported(ByVal usecase As PACTwareEnumDeviceUseCase) As Boolean

End Interface

''' <summary>
''' Item takes its index As Object, so numbers and strings both compile without an overload; which
''' forms are accepted is decided by each implementer.
''' </summary>
Public Interface IPACTwareCatalogueNodeCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareCatalogueNode

End Interface

''' <summary>
''' Both callbacks receive an IPACTwareDescriptor rather than the catalogue node itself, so a sink
''' that watches several nodes tells them apart by descriptor.
''' </summary>
Public Interface IPACTwareCatalogueNodeEvents

  Sub OnVisible(ByVal descriptor As IPACTwareDescriptor, ByVal flag As Boolean)
  Sub OnChange(ByVal descriptor As IPACTwareDescriptor)

End Interface

''' <summary>
''' Nothing links this interface to IPACTwareCatalogueNode by inheritance, so holding one reference
''' gives no typed access to the other, and code that needs both works with two interface types.
''' </summary>
Public Interface IPACTwareCatalogueNodeInfo

  ReadOnly Property ClassificationDomain() As String
  ReadOnly Property Classifications() As IPACTwareClassificationCollection
  ''' <summary>
  ''' CurrentDatasetFormat is a single format, while DataSetFormats is a collection of the same
  ''' element type, so the current one can be compared against the entries listed there.
  ''' </summary>
  ReadOnly Property CurrentDatasetFormat() As IPACTwareDatasetFormat
  ReadOnly Property DataSetFormats() As IPACTwareDatasetFormatCollection
  ReadOnly Property DeviceBitmap() As Bitmap
  ReadOnly Property Documents() As IPACTwareDocumentCollection
  ReadOnly Property ProgId() As String
  ReadOnly Property SpecVersion() As String
  ReadOnly Property DeviceVariants() As IPACTwareDeviceVariantCollection

End Interface

Public Interface IPACTwareClassification

  ReadOnly Property Classification() As String

End Interface

Public Interface IPACTwareClassificationCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareClassification

End Interface

Public Interface IPACTwareDatasetFormat

  ReadOnly Property Id() As String
  ReadOnly Property Description() As String
  ReadOnly Property FullySupported() As Boolean

End Interface

Public Interface IPACTwareDatasetFormatCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareDatasetFormat

End Interface

Public Interface IPACTwareDeviceVariant

  ReadOnly Property Name() As String
  ReadOnly Property Info() As String
  ReadOnly Property OrderCode() As String

End Interface

Public Interface IPACTwareDeviceVariantCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareDeviceVariant

End Interface

Public Interface IPACTwareDocument

  ReadOnly Property Label() As String
  ReadOnly Property Help() As String
  ReadOnly Property Classification() As PACTwareEnumDocumentClassification
  ''' <summary>
  ''' LanguageId is Long, a 64-bit integer in Visual Basic, while the Language properties elsewhere
  ''' are Integer; passing one to the other needs an explicit narrowing conversion under Option
  ''' Strict.
  ''' </summary>
  ReadOnly Property LanguageId() As Long
  ReadOnly Property File() As String
  ReadOnly Property Url() As String
  ReadOnly Property Exe() As String
  ReadOnly Property ExeParameter() As String

End Interface

Public Interface IPACTwareDocumentCollection

  ReadOnly Property Count() As Integer
  Function Item(ByVal index As Object) As IPACTwareDocument

End Interface
