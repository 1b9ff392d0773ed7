Option Strict Off
Option Explicit On

Imports PWID
Imports PWUtil3

''' <summary>
''' Uploads project nodes one at a time under a progress window: the START callback fills the queue
''' m_Col, UploadNextNode takes the front node and starts its upload, and that node's OnUpload event
''' posts UploadNextNode again on the GUI thread until the queue is empty, a step fails or the user
''' stops.
''' </summary>
Friend Class clsProjectUploadHelper
	Inherits PWUtil3.clsPWBase
	Implements PWID.IPACTwareProjectNodeIntEvents
	Implements PWID.IPACTwareProjectNodeIntEvents2

    ''' <summary>
    ''' An empty id means the whole project; otherwise it is the key of a single node in the project
    ''' collection.
    ''' </summary>
    Private m_NodeId As String
	Private m_ChildFlag As Boolean
	Private m_Verbose As Boolean
	Private m_Progress As clsProgressAction
    ''' <summary>
    ''' True from the START callback until UploadNextNode ends the run; while it is set, stopping
    ''' needs the user's confirmation.
    ''' </summary>
    Private m_Active As Boolean = False
    ''' <summary>
    ''' Queue of nodes still to upload, taken from index 1 because a VB Collection is 1-based.
    ''' </summary>
    Private m_Col As Collection
    ''' <summary>
    ''' Set when the user confirms a stop or a run ends with nodes left, which makes Upload report
    ''' False.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' The node whose upload is in progress; this object is registered as its event sink only while
    ''' it is held here.
    ''' </summary>
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing
    Private m_UploadNextNodeDlgt As clsProjectUploadHelper.DelegateUploadNextNode = Nothing

    Private Delegate Sub DelegateUploadNextNode(ByVal success As Boolean)

    ''' <summary>
    ''' Builds a helper for one request and runs it; the result is True only when the progress run
    ''' started and was not cancelled.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean) As Boolean
        Dim Retval As Boolean = False

        Dim pObj As New clsProjectUploadHelper(nodeid, childflag, verbose)
        Retval = pObj.Upload()

        Return Retval
    End Function

    Private Sub New(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean)
        m_NodeId = nodeid
        m_ChildFlag = childflag
        m_Verbose = verbose
    End Sub
	
	''' <summary>
	''' On the disposing path the progress window is disposed first. Then the queue, progress and
	''' current-node references are dropped and True is reported.
	''' </summary>
	Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
		Dim Retval As Boolean = False
		If disposing Then
			Try
                If m_Progress IsNot Nothing Then
                    m_Progress.Dispose()
                End If
                Retval = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            Retval = True
		End If
        Retval = True
		If Retval Then
            m_Col = Nothing
            m_Progress = Nothing
            m_CurrentNode = Nothing
		End If
		Dispose = Retval
	End Function
	
    ''' <summary>
    ''' With an empty id, a run happens only when the child flag is set and the project has at least
    ''' one node, so an empty id with the flag False returns False and shows nothing. With an id,
    ''' the node must exist. In VB, = binds tighter than And, so the result is Retval And (m_Cancel
    ''' = False).
    ''' </summary>
    Private Function Upload() As Boolean
        Dim Retval As Boolean = False
        Dim pNode As PWID.IPACTwareProjectNode

        If (m_NodeId = "") Then
            If (m_ChildFlag = True) Then
                If PWBO.Project.Collection.Count > 0 Then
                    Retval = True
                End If
            End If
        Else
            pNode = PWBO.Project.GetProjectNode(m_NodeId)
            If pNode IsNot Nothing Then
                Retval = True
            End If
        End If
        If Retval Then
            m_Progress = New clsProgressAction(AddressOf UploadCallback, Me, MainLanguage.GetString(TypeName(Me), "Upload", "Upload"), False, m_Verbose)
            Retval = m_Progress.Start()
        End If
		Return Retval And m_Cancel = False
    End Function

    ''' <summary>
    ''' While a run is active, message 214 asks Yes/No with No as the default. Yes cancels the
    ''' current node and sets m_Cancel, so UploadNextNode takes no further node. Outside a run,
    ''' stopping is allowed without asking.
    ''' </summary>
    Private Function UploadCallbackStopValid() As Boolean
        Dim Retval As Boolean = False
        If m_Active Then
            Dim _result As PWID.PACTwareEnumMessageReturn = ShowMessage(214, (PACTwareEnumMessageTypes.ID_MSG_YESNO Or PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION Or PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2))
            If _result = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                Retval = True
            End If
            If Retval = True Then
                If m_CurrentNode IsNot Nothing Then
                    CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt).Cancel()
                End If
                m_Cancel = True
            End If
        Else
            Retval = True
        End If
        Return Retval
    End Function

    ''' <summary>
    ''' Depth-first walk that queues a parent before its children. The use-case test only filters
    ''' the node itself, so children are still visited, and a node reached through two parents is
    ''' queued twice.
    ''' </summary>
    Private Sub AddToUploadCol(ByVal node As PWID.IPACTwareProjectNode)
        If node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_UPLOAD) = True Then
            m_Col.Add(node)
        End If
        For i As Long = 1 To node.Childs.Count
            AddToUploadCol(node.Childs.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' A whole-project run walks only root nodes, those with no parents, because AddToUploadCol
    ''' reaches the rest. A single node without the child flag is queued without the upload use-case
    ''' check.
    ''' </summary>
    Private Function UploadCallbackStart() As Boolean
        Dim nextNode As PWID.IPACTwareProjectNode
        Dim currentNode As PWID.IPACTwareProjectNode
        Dim i As Integer
        Dim col As PWID.IPACTwareProjectNodeCollection
        Dim Retval As Boolean = False

        m_Active = True
        m_Col = New Collection
        m_UploadNextNodeDlgt = New clsProjectUploadHelper.DelegateUploadNextNode(AddressOf UploadNextNode)

        col = PWBO.Project.Collection
        If (m_NodeId = "") Then
            Retval = True
            For i = 1 To col.Count()
                currentNode = col.Item(i)
                If (currentNode.Parents.Count = 0) Then
                    Call AddToUploadCol(currentNode)
                End If
            Next
        Else
            nextNode = col.Item(m_NodeId)
            If (m_ChildFlag = True) Then
                Call AddToUploadCol(nextNode)
            Else
                m_Col.Add(nextNode)
            End If
        End If
        If m_Col.Count > 0 Then
            ' Max is the count plus two. For example, 3 queued nodes give Max 5; the state starts
            ' at 1 and each node adds one, so the value reaches 4.
            m_Progress.Max = m_Col.Count + 2
            m_Progress.SetState(1, "")
            UploadNextNode(True)
            Retval = True
        Else
            Retval = False
        End If
        Return Retval
    End Function

    ''' <summary>
    ''' Only STOPVALID and START are handled; any other callback type returns False.
    ''' </summary>
    Private Function UploadCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        Dim Retval As Boolean = False
        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                Retval = UploadCallbackStopValid()
            Case clsProgressAction.CALLBACK_TYPE.START
                Retval = UploadCallbackStart()
        End Select
        Return Retval
    End Function

    ''' <summary>
    ''' Runs first from UploadCallbackStart with True, then once per OnUpload with that node's
    ''' result. The previous node's sink is always detached before the next node is chosen.
    ''' </summary>
    Private Sub UploadNextNode(ByVal success As Boolean)
        Dim prjnode_int As PWID.IPACTwareProjectNodeInt

        If Not IsDisposed Then

            If m_CurrentNode IsNot Nothing Then
                prjnode_int = m_CurrentNode
                prjnode_int.RemoveEventSink(Me)
                m_CurrentNode = Nothing
            End If

            If success Then
                ' Reset so that an empty queue or a cancel also falls through to the shutdown
                ' below; a normally finished run leaves m_Cancel False.
                success = False
                If m_Cancel = False And m_Col.Count > 0 Then
                    m_CurrentNode = m_Col(1)
                    m_Col.Remove(1)
                    prjnode_int = m_CurrentNode
                    m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.caption)

                    ' A node that is neither connected online nor connected offline needs the
                    ' user's Yes to message 205 and a successful connect; No ends the run.
                    If m_CurrentNode.OnlineState <> PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE And Not m_CurrentNode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
                        Dim ans As PWID.PACTwareEnumMessageReturn = ShowMessage(205, (PACTwareEnumMessageTypes.ID_MSG_YESNO Or PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION), 0, m_CurrentNode.caption)
                        If ans = PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                            success = PWBO.Project.ConnectNode(m_CurrentNode.id, m_ChildFlag)
                        End If
                    Else
                        success = True
                    End If

                    If success Then
                        ' The sink is attached before Upload is called so that a completion event
                        ' raised during the call is not missed.
                        prjnode_int.AddEventSink(Me)
                        If success Then
                            ' A node that cannot start its upload sends no event; the run ends here.
                            success = prjnode_int.Upload()
                        End If
                        If Not success Then prjnode_int.RemoveEventSink(Me)
                    End If

                End If
            End If
            ' Shutdown path for a failure, a cancel and the normal end alike. Nodes still queued
            ' mark the run cancelled before the window is closed and the helper is disposed.
            If success = False Then
                m_Active = False
                If m_Col.Count > 0 Then
                    m_Cancel = True
                End If
                m_Progress.UnloadWindow()
                Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Events for other nodes, or events that arrive after disposal, are ignored. BeginInvoke posts
    ''' the next step to the GUI thread instead of running it inside the node's event call.
    ''' </summary>
    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
        Try
            TraceIn()
            If Not IsDisposed AndAlso nodeid = m_CurrentNode.id Then
                modGlobalVariables.PWPOGuiInvoke.BeginInvoke(m_UploadNextNodeDlgt, success)
            End If
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

#Region "Do nothing interface callback implmentation"

    ''' <summary>
    ''' These events are accepted as the interfaces require but do not affect the upload sequence.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect

    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisConnect

    End Sub

    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload

    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnEndProjectDownload

    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnStartProjectDownload

    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnTerminateApplication

    End Sub

    ''' <summary>
    ''' The single-argument download event is forwarded to the two-argument handler with success
    ''' True.
    ''' </summary>
    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
        OnDownload(nodeid, True)
    End Sub

    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect

    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect

    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnEndProjectDownload

    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnStartProjectDownload

    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnTerminateApplication

    End Sub

    ''' <summary>
    ''' Nodes that raise the single-argument upload event are treated as having uploaded
    ''' successfully.
    ''' </summary>
    Public Sub OnUpload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnUpload
        OnUpload(nodeid, True)
    End Sub

#End Region

End Class
