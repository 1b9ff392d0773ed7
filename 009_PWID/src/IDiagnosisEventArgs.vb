''' <summary>
''' Declares the argument shapes for the diagnosis events. The per-node update carries one node with
''' its state, success flag and timestamp. The finished, cancelled and cycle-finished arguments
''' carry the whole node collection, and cycle-finished also reports both the initial and the
''' actually required cycle time.
''' </summary>
Public Interface IOnDiagnosisUpdateCancelledEventArgs

  ReadOnly Property Nodes() As IPACTwareProjectNodeCollection

End Interface

Public Interface IOnDiagnosisUpdateCycleFinishedEventArgs

  ReadOnly Property Nodes() As IPACTwareProjectNodeCollection
  ReadOnly Property CycleTimeReallyRequired() As Integer
  ReadOnly Property InitialCycleTime() As Integer
  ReadOnly Property Success() As Boolean

End Interface

Public Interface IOnDiagnosisUpdateEventArgs

  ReadOnly Property Node() As IPACTwareProjectNodeDiagnosis
  ReadOnly Property Success() As Boolean
  ReadOnly Property State() As PACTwareEnumProjectNodeDiagnosisState
  ReadOnly Property TimeStamp() As DateTime

End Interface

Public Interface IOnDiagnosisUpdateFinishedEventArgs

  ReadOnly Property Nodes() As IPACTwareProjectNodeCollection
  ReadOnly Property Success() As Boolean

End Interface
