''' <summary>
''' Declares the project as a tree of IPACTwareProjectNode objects addressed by string id. Nodes are
''' looked up, added, removed, moved, connected, disconnected, downloaded, uploaded and saved by id,
''' and each such request returns Boolean. AddProjectNode and RemoveProjectNode take a
''' caller-supplied refid, which the matching Valid functions and callbacks carry back.
''' IPACTwareProject4 extends the base interface with verbose overloads, while IPACTwareProject3,
''' IPACTwareProjectEvents3 and IPACTwareProjectInt stand alone. IPACTwareProjectEvents3 adds
''' success flags to the add, remove, connect, disconnect and move callbacks.
''' </summary>
Public Interface IPACTwareProject

  ' Connection to Eventsink
  Function AddEventSink(ByVal sink As IPACTwareProjectEvents) As Boolean
  Function RemoveEventSink(ByVal sink As IPACTwareProjectEvents) As Boolean

  ' Methods
  Function LockProject() As Boolean
  Function UnLockProject() As Boolean
  Function GetProjectNode(ByVal id As String) As IPACTwareProjectNode
  ''' <summary>
  ''' Both lookups return IPACTwareProjectNode. This one matches on the string a node exposes as
  ''' Tagname, while ReleaseProjectNode accepts only the id form.
  ''' </summary>
  Function GetProjectNodeByTag(ByVal Tagname As String) As IPACTwareProjectNode
  Sub ReleaseProjectNode(ByVal id As String)
  ''' <summary>
  ''' Parent, clipboard source and catalogue source are all named by string id, plus refid.
  ''' AddProjectNodeValid receives refid, parentid and catalogueid but no clipboard id.
  ''' </summary>
  Function AddProjectNode(ByVal parentid As String, ByVal clipboardid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean
  Function RemoveProjectNode(ByVal id As String, ByVal refid As String) As Boolean
  Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean
  ''' <summary>
  ''' DisconnectNode alone among these four takes no childsflag, so a disconnect request carries no
  ''' per-call choice about child nodes.
  ''' </summary>
  Function DisconnectNode(ByVal id As String) As Boolean
  Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean
  Function UploadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean

  ' Properties
  ReadOnly Property Name() As String
  ReadOnly Property Collection() As IPACTwareProjectNodeCollection
  ReadOnly Property Changed() As Boolean

  ''' <summary>
  ''' The matching callbacks report the old parent id for a move and a success flag for a save.
  ''' </summary>
  Function MoveProjectNode(ByVal id As String, ByVal newparentid As String) As Boolean
  Function SaveProjectNode(ByVal id As String) As Boolean

End Interface

Public Interface IPACTwareProject3

  Function AddEventSink3(ByVal sink As IPACTwareProjectEvents3) As Boolean
  Function RemoveEventSink3(ByVal sink As IPACTwareProjectEvents3) As Boolean
  ''' <summary>
  ''' IPACTwareProject3 does not inherit IPACTwareProject, so a caller holding only this interface
  ''' reaches none of the node methods.
  ''' </summary>
  Function TriggerProjectChange() As Boolean

End Interface

Public Interface IPACTwareProject4
  Inherits IPACTwareProject

  ''' <summary>
  ''' Overloads is needed because these members share their names with the inherited ones; the
  ''' verbose flag is the only difference, and the shorter forms stay callable through this
  ''' interface.
  ''' </summary>
  Overloads Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean
  Overloads Function DisconnectNode(ByVal id As String, ByVal verbose As Boolean) As Boolean
  Overloads Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean
  Overloads Function UploadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean

End Interface

Public Interface IPACTwareProjectEvents

  ''' <summary>
  ''' The Valid functions are the only members of this sink that return a value, so the sink gives a
  ''' Boolean answer on add, remove and disconnect requests.
  ''' </summary>
  Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean
  Sub OnAddProjectNode(ByVal refid As String, ByVal id As String)
  Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean
  Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String)
  Sub OnConnectNode(ByVal id As String)
  Sub OnDisconnectNode(ByVal id As String)
  Function DisconnectNodeValid(ByVal id As String) As Boolean
  Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean)
  Sub OnUploadNode(ByVal id As String, ByVal success As Boolean)
  Sub OnProjectNameChanged(ByVal name As String)
  Sub OnChanged(ByVal changed As Boolean)
  Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean)
  Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String)

End Interface

''' <summary>
''' Not derived from IPACTwareProjectEvents, so a sink that wants both versions implements both, and
''' members with identical signatures, such as OnDownloadNode, can share one method through a single
''' Implements clause.
''' </summary>
Public Interface IPACTwareProjectEvents3

  Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean
  Sub OnAddProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean)
  Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean
  Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean)
  Sub OnConnectNode(ByVal id As String, ByVal success As Boolean)
  Sub OnDisconnectNode(ByVal id As String, ByVal success As Boolean)
  Function DisconnectNodeValid(ByVal id As String) As Boolean
  Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean)
  Sub OnUploadNode(ByVal id As String, ByVal success As Boolean)
  Sub OnProjectNameChanged(ByVal name As String)
  Sub OnChanged(ByVal changed As Boolean)
  Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean)
  Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String, ByVal success As Boolean)

End Interface

''' <summary>
''' Takes a whole IPACTwareProjectNode object instead of the string ids that
''' IPACTwareProject.AddProjectNode uses.
''' </summary>
Public Interface IPACTwareProjectInt

  Function AddProjectNode(ByVal node As IPACTwareProjectNode) As Boolean

End Interface
