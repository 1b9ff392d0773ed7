' Declares a node of the project tree that carries descriptor identity plus parents, children,
' naming, dates, states and its catalogue origin. Parents is a collection, so the type allows more
' than one parent. Persistent data is keyed by descriptor, as on catalogue nodes.
Imports System.Drawing

Public Interface IPACTwareProjectNode
  Inherits IPACTwareDescriptor

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareProjectNodeEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareProjectNodeEvents) As Boolean

  ' Properties
  ReadOnly Property Parents() As IPACTwareProjectNodeCollection
  ReadOnly Property Childs() As IPACTwareProjectNodeCollection
  ReadOnly Property Caption() As String
  ReadOnly Property Tagname() As String
  ReadOnly Property CreationDate() As DateTime
  ReadOnly Property ChangeDate() As DateTime
  ReadOnly Property Comment() As String
  ''' <summary>
  ''' Typ differs from the inherited typ only in case, and Visual Basic ignores case, so this
  ''' declaration shadows it: through an IPACTwareProjectNode reference Typ yields
  ''' PACTwareEnumProjectNodeTyp, and only a cast to IPACTwareDescriptor reaches the other one.
  ''' </summary>
  ReadOnly Property Typ() As PACTwareEnumProjectNodeTyp
  ReadOnly Property Icon() As Icon
  Property Visible() As Boolean
  ReadOnly Property ChangeState() As PACTwareEnumNodeChangeState
  ReadOnly Property OnlineState() As PACTwareEnumNodeOnlineState
  ReadOnly Property CatalogueObject() As IPACTwareCatalogueNode
  ReadOnly Property ObjectPointer() As Object
  ReadOnly Property Loaded() As Boolean

  ' Methods
  Function GetPrintStream(ByVal type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
  Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean
  Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String
  Function ForceLoad() As Boolean

  ' PW 4.0
  ' Connection to ObjectCallback
  Function AddObjectCallbackObserver(sink As Object) As Boolean
  Function RemoveObjectCallbackObserver(sink As Object) As Boolean

End Interface
