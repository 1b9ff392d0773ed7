' Declares a node's diagnosis with a settable state and timestamp, plus FDT request calls keyed by
' an invokeId string that CancelRequest later refers to.
Imports System.Drawing
Public Interface IPACTwareProjectNodeDiagnosis
    ' Properties
    Property State() As PACTwareEnumProjectNodeDiagnosisState

    ReadOnly Property Icon() As Icon

    Property TimeStamp() As Date

    ReadOnly Property StateText() As String

End Interface

Public Interface IPACTwareProjectNodeDiagnosisFdt
    Function ReadRequest(ByVal itemSelectionList As String, ByVal invokeId As String) As Boolean

    Function CancelRequest(ByVal invokeId As String) As Boolean

    Function ItemListRequest(ByVal invokeId As String) As Boolean

End Interface
