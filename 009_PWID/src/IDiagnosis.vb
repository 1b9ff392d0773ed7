''' <summary>
''' Declares diagnosis polling. IPACTwareDiagnosis starts an update over a set of project nodes,
''' once or cyclically with a minimum cycle time, can cancel it, and reports progress through .NET
''' events rather than sink interfaces. IPACTwareDiagnosisData holds the collected state behind a
''' current and a history view and is initialised with a kernel and a GUI-thread invoker.
''' IPACTwareDiagnosisKernel is initialised with a single node. IPACTwareGUIThreadInvoker has the
''' same BeginInvoke and Invoke shape as ISynchronizeInvoke.
''' </summary>
Public Interface IPACTwareDiagnosis

  Function CancelDiagnosisUpdate() As Boolean
  ReadOnly Property PWDiagnosisData() As IPACTwareDiagnosisData
  ReadOnly Property IsActive() As Boolean
  Function StartDiagnosisUpdate(ByVal nodes As IPACTwareProjectNodeCollection, ByVal cyclicUpdate As Boolean, ByVal minCycleTime As Integer) As Boolean
  ''' <summary>
  ''' The two overloads differ only in taking a node collection or a plain array, so callers holding
  ''' either shape need no conversion.
  ''' </summary>
  Function StartDiagnosisUpdate(ByVal nodes As IPACTwareProjectNode(), ByVal cyclicUpdate As Boolean, ByVal minCycleTime As Integer) As Boolean

  ' Events
  Event OnDiagnosisUpdate As OnDiagnosisUpdateEventHandler
  Event OnDiagnosisUpdateFinished As OnDiagnosisUpdateFinishedEventHandler
  Event OnDiagnosisUpdateCancelled As OnDiagnosisUpdateCancelledEventHandler
  Event OnDiagnosisUpdateCycleFinished As OnDiagnosisUpdateCycleFinishedEventHandler

End Interface

Public Interface IPACTwareDiagnosisData

  Function Initialize(ByVal pwbo As IPACTwareKernel, ByVal guiThreadInvoker As IPACTwareGUIThreadInvoker) As Boolean
  ReadOnly Property CurrentStateDataView() As Object
  ReadOnly Property HistoryStateDataView() As Object
  Sub EnableGuiThreadAccess(ByVal control As Object)
  Sub DisableGuiThreadAccess()
  ''' <summary>
  ''' SetRowFilter takes the table name as a string, as Clear does, so both address the stored
  ''' tables by name.
  ''' </summary>
  Function SetRowFilter(ByVal tableName As String, ByVal conditionText As String, ByVal showOnlyLastState As Boolean) As Boolean
  Sub ExportToCsv(ByVal fullFileName As String, ByVal includeHeaderRow As Boolean)
  Sub ImportFromCsv(ByVal fullFileName As String)
  Sub Clear(ByVal tableName As String)

End Interface

Public Interface IPACTwareDiagnosisKernel

  Function Cancel() As Boolean
  Function Initialize(ByVal node As IPACTwareProjectNode, ByVal kernel As IPACTwareKernel) As Boolean
  Function UpdateDeviceDiagnosis() As Boolean
  Function Unload() As Boolean
  ''' <summary>
  ''' The single-node kernel uses the same OnDiagnosisUpdateEventHandler delegate type as
  ''' IPACTwareDiagnosis.OnDiagnosisUpdate, so one handler method can subscribe to both.
  ''' </summary>
  Event OnUpdateDeviceDiagnosisState As OnDiagnosisUpdateEventHandler

End Interface

Public Interface IPACTwareGUIThreadInvoker

  Function BeginInvoke(ByVal dlgt As System.Delegate) As IAsyncResult
  Function BeginInvoke(ByVal dlgt As System.Delegate, ByVal ParamArray args As Object()) As IAsyncResult
  Function Invoke(ByVal dlgt As System.Delegate) As Object
  Function Invoke(ByVal dlgt As System.Delegate, ByVal ParamArray args As Object()) As Object

End Interface
