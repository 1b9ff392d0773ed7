''' <summary>
''' Declares persistence contracts on three sides. The public database holds persistent descriptors
''' and locks data between a source and a destination descriptor. The internal side is initialised
''' with a kernel and saves or loads whole data sets by name, or single project nodes. Per-object
''' persistent data is exposed as strings. LockData and UnLockData take the same descriptor pair,
''' and IPACTwareDatabaseEvents has callbacks for save, load, lock and unlock. OnUnLockData is the
''' one callback there that returns a value.
''' </summary>
Public Interface IPACTwareDatabase

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareDatabaseEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareDatabaseEvents) As Boolean

  ' Methods
  Function AddPersistentObject(ByVal data As IPACTwareDescriptor) As Boolean
  Function RemovePersistentObject(ByVal data As IPACTwareDescriptor) As Boolean
  Function LockData(ByVal srcobj As IPACTwareDescriptor, ByVal destobj As IPACTwareDescriptor) As Boolean
  Function UnLockData(ByVal srcobj As IPACTwareDescriptor, ByVal destobj As IPACTwareDescriptor) As Boolean

End Interface

Public Interface IPACTwareDatabaseEvents

  Sub OnSaveData(ByVal name As String)
  Sub OnLoadData(ByVal name As String)
  Sub OnLockData(ByVal ThisObject As IPACTwareDescriptor)
  Function OnUnLockData(ByVal ThisObject As IPACTwareDescriptor) As Boolean

End Interface

Public Interface IPACTwareDatabaseInt

  Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean
  Sub Terminate()
  Property Language() As Integer
  Function SaveSingleProjectNode(ByVal node As IPACTwareProjectNode) As Boolean
  Function SaveData(ByVal name As String) As Boolean
  Function LoadData(ByVal name As String) As Boolean

End Interface

Public Interface IPACTwarePersistentData

  ReadOnly Property Changed() As Boolean
  Function LockData() As Boolean
  Function UnlockData() As Boolean
  Function GetData() As String
  Sub SetData(ByVal data As String)
  ReadOnly Property ParentNode() As IPACTwareDescriptor

End Interface

Public Interface IPACTwarePersistentDataInfo

  ReadOnly Property DataSetFormat() As IPACTwareDatasetFormat
  ''' <summary>
  ''' DevicePersistentData is a Byte array, while every other data member here passes the data as
  ''' String.
  ''' </summary>
  ReadOnly Property DevicePersistentData() As Byte()
  Function GetData(ByVal resetchangeflag As Boolean) As String

End Interface
