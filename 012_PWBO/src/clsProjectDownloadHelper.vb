' Downloads one project node, its subtree, or the whole project, node by node behind a
' clsProgressAction window. Download checks that there is something to download and starts the
' progress action. Its START callback fills the queue m_Col and downloads the first node, and its
' STOPVALID callback asks the user before a running download is cancelled. For each node,
' DownloadNextNode offers to connect it if needed, registers this object as event sink, optionally
' opens a project download, and calls Download; OnDownload then posts the node's result back to
' DownloadNextNode on the GUI thread. The run ends on a failure, a refusal, cancel or an empty
' queue, which closes open project downloads and disposes this object.
Option Strict On
Option Explicit On 

Friend Class clsProjectDownloadHelper
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareProjectNodeIntEvents, PWID.IPACTwareProjectNodeIntEvents2

    Private m_NodeId As String
    ''' <summary>
    ''' True includes the children of the given node and opens a project download per node; it is
    ''' also passed on when a node has to be connected.
    ''' </summary>
    Private m_ChildFlag As Boolean
    Private m_Verbose As Boolean
    Private m_Progress As clsProgressAction
    Private m_Active As Boolean = False
    ''' <summary>
    ''' Queue of nodes still to download, always taken from index 1.
    ''' </summary>
    Private m_Col As Collection
    ''' <summary>
    ''' Nodes whose StartProjectDownload succeeded; each gets EndProjectDownload when the run ends.
    ''' </summary>
    Private m_ColEndDownload As Collection
    ''' <summary>
    ''' Set when the user confirms stopping or the run ends with nodes still queued; Download then
    ''' returns False.
    ''' </summary>
    Private m_Cancel As Boolean = False

    ''' <summary>
    ''' Node whose download is running; only its OnDownload event is acted on.
    ''' </summary>
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing


    Private Delegate Sub DelegateDownloadNextNode(ByVal success As Boolean)
    Private m_DownloadNextNodeDlgt As DelegateDownloadNextNode = Nothing


    ''' <summary>
    ''' Builds a helper for one run and returns the result of Download.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean) As Boolean
        Dim ret As Boolean = False
        Dim ddh As clsProjectDownloadHelper = Nothing
        ddh = New clsProjectDownloadHelper(nodeid, childflag, verbose)
        ret = ddh.Download()
        Return ret
    End Function


    Private Sub New(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean)
        MyBase.New()
        m_NodeId = nodeid
        m_ChildFlag = childflag
        m_Verbose = verbose

    End Sub

    ''' <summary>
    ''' Disposes the progress action and drops queue, current node and delegate; once
    ''' DownloadNextNode has called this, IsDisposed makes further events do nothing.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ret As Boolean = False
        If disposing = True Then
            Try
                If m_Progress Is Nothing = False Then
                    m_Progress.Dispose()
                End If
                ret = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            ret = True
        End If

        ret = True

        If ret = True Then
            m_Col = Nothing
            m_Progress = Nothing
            m_CurrentNode = Nothing

            m_DownloadNextNodeDlgt = Nothing
        End If
        Return ret
    End Function


    ''' <summary>
    ''' With an empty id, a run needs childflag True and at least one project node; with an id,
    ''' GetProjectNode must find the node. If so, the result is whether the progress action started,
    ''' turned to False if m_Cancel was set.
    ''' </summary>
    Private Function Download() As Boolean
        Dim ret As Boolean = False
        Dim pcollNodes As PWID.IPACTwareProjectNodeCollection
        Dim cProjektnode As PWID.IPACTwareProjectNode

        pcollNodes = PWBO.Project.Collection

        If m_NodeId = "" Then
            If m_ChildFlag = True Then
                If pcollNodes.Count > 0 Then
                    ret = True
                End If
            End If
        Else
            cProjektnode = PWBO.Project.GetProjectNode(m_NodeId)
            If cProjektnode Is Nothing = False Then
                ret = True
            End If
        End If

        If ret Then
            m_Progress = New clsProgressAction(AddressOf DownloadCallback, Me, MainLanguage.GetString(TypeName(Me), NameOf(Download), "Download"), False, m_Verbose)
            ret = m_Progress.Start
        End If
        ret = ret And (m_Cancel = False)

        Return ret
    End Function


    ''' <summary>
    ''' While the run is active, message 206 asks before stopping. Yes cancels the current node, if
    ''' there is one, sets m_Cancel so no further node starts, and allows the stop; No refuses it.
    ''' When the run is not active, the stop is always allowed.
    ''' </summary>
    Private Function DownloadCallbackStopValid() As Boolean
        Dim ret As Boolean = False
        Dim res As PWID.PACTwareEnumMessageReturn
        If m_Active = True Then
            res = ShowMessage(206, (PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2), , )
            If res = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                ret = True
            End If
            If ret Then
                If m_CurrentNode Is Nothing = False Then
                    Dim cCurrentNode As PWID.IPACTwareProjectNodeInt
                    cCurrentNode = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                    cCurrentNode.Cancel()
                End If
                m_Cancel = True
            End If
        Else
            ret = True
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Adds nodes in pre-order, each appended after its parent: root A with child B gives A, B, so
    ''' a parent downloads before its children. Every descendant is visited whether or not its
    ''' parent supports ID_DOWNLOAD, but only supporting nodes are queued.
    ''' </summary>
    Private Sub AddToDownloadCol(ByVal node As PWID.IPACTwareProjectNode)
        Dim i As Long
        If node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_DOWNLOAD) Then
            m_Col.Add(node)
        End If
        For i = 1 To node.Childs.Count
            AddToDownloadCol(node.Childs.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' With an empty id, every root node (no parents) starts a walk and the others are reached
    ''' through their parents. With an id, m_ChildFlag selects either the whole subtree or only that
    ''' node, which is then queued without the ID_DOWNLOAD check. Returns False on an empty queue.
    ''' </summary>
    Private Function DownloadCallbackStart() As Boolean
        Dim ret As Boolean = False
        Dim cProjektnode As PWID.IPACTwareProjectNode
        Dim cStartProjektnode As PWID.IPACTwareProjectNode
        Dim i As Integer
        Dim iProgressValue As Long
        Dim pcollNodes As PWID.IPACTwareProjectNodeCollection

        m_Active = True
        m_Col = New Collection
        m_ColEndDownload = New Collection

        m_DownloadNextNodeDlgt = New DelegateDownloadNextNode(AddressOf DownloadNextNode)
        pcollNodes = PWBO.Project.Collection
        If m_NodeId = "" Then
            ret = True
            For i = 1 To pcollNodes.Count
                cStartProjektnode = pcollNodes.Item(i)
                If cStartProjektnode.Parents.Count = 0 Then
                    AddToDownloadCol(cStartProjektnode)
                End If

            Next
        Else
            cProjektnode = pcollNodes.Item(m_NodeId)
            If m_ChildFlag Then
                AddToDownloadCol(cProjektnode)
            Else
                m_Col.Add(cProjektnode)
            End If
        End If
        If m_Col.Count > 0 Then
            ' Two steps beyond the nodes: with 4 queued nodes Max is 6, the bar starts at 1 and
            ' reaches 5 as the last node begins.
            m_Progress.Max = m_Col.Count + 2
            iProgressValue = 1
            m_Progress.SetState(iProgressValue, "")
            DownloadNextNode(True)
            ret = True
        Else
            ret = False
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Routes the progress action's callbacks; any other state returns False.
    ''' </summary>
    Private Function DownloadCallback(state As clsProgressAction.CALLBACK_TYPE, dataobject As Object) As Boolean
        Dim ret As Boolean = False
        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                ret = DownloadCallbackStopValid()

            Case clsProgressAction.CALLBACK_TYPE.START
                ret = DownloadCallbackStart()
        End Select
        Return ret
    End Function

#Region "Connect"
    ''' <summary>
    ''' Advances the queue after the previous node's result, first detaching from that node; True
    ''' also starts the run.
    ''' </summary>
    Private Sub DownloadNextNode(ByVal success As Boolean)
        Dim cCurrentNode As PWID.IPACTwareProjectNodeInt
        Dim res As PWID.PACTwareEnumMessageReturn
        Dim msgid As Short

        If IsDisposed = False Then
            If m_CurrentNode Is Nothing = False Then
                cCurrentNode = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                cCurrentNode.RemoveEventSink(Me)
                m_CurrentNode = Nothing
            End If
            If success = True Then
                success = False
                If (m_Cancel = False) And (m_Col.Count > 0) Then
                    m_CurrentNode = DirectCast(m_Col.Item(1), PWID.IPACTwareProjectNode)
                    m_Col.Remove(1)
                    cCurrentNode = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                    m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)
                    ' A node that is neither connected online nor offline is offered for
                    ' connecting with message 205 and its caption; No leaves success False and
                    ' ends the run.
                    If (m_CurrentNode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And (m_CurrentNode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) Then
                        msgid = 205
                        res = ShowMessage(msgid, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO, , m_CurrentNode.Caption)

                        If res = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                            ' ConnectNode gets m_ChildFlag as its second argument.
                            success = PWBO.Project.ConnectNode(DirectCast(m_CurrentNode, PWID.IPACTwareDescriptor).id, m_ChildFlag)
                        End If
                    Else
                        success = True

                    End If

                    If success Then
                        ' Registered before Download so the node's completion event reaches
                        ' OnDownload.
                        cCurrentNode.AddEventSink(Me)
                        If m_ChildFlag Then
                            ' A project download is opened only with m_ChildFlag, and it is
                            ' recorded for closing only when the start succeeds.
                            success = cCurrentNode.StartProjectDownload
                            If success Then
                                m_ColEndDownload.Add(m_CurrentNode)
                            End If
                        Else
                            success = True
                        End If
                        If success Then
                            ' A node that cannot start its download sends no event; the run ends here.
                            success = cCurrentNode.Download()
                        End If
                        ' Detaches a node whose start or download failed, because the run then
                        ' ends below in this same call rather than through an event.
                        If Not success Then cCurrentNode.RemoveEventSink(Me)
                    End If
                End If
            End If
            If success = False Then
                ' The run ends here, also once the queue is empty, whether or not the last
                ' download succeeded. Project downloads still open end in reverse order of their
                ' start, so the node started last ends first.
                Dim i As Integer
                For i = m_ColEndDownload.Count To 1 Step -1
                    cCurrentNode = DirectCast(m_ColEndDownload(i), PWID.IPACTwareProjectNodeInt)
                    cCurrentNode.EndProjectDownload()
                Next
                m_ColEndDownload = New Collection
                m_Active = False
                ' Nodes still queued mean the run stopped early, so it is recorded as cancelled.
                If m_Col.Count > 0 Then
                    m_Cancel = True
                End If
                m_Progress.UnloadWindow()
                Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Completion event. Only the current node's id is acted on, and its success flag is posted to
    ''' DownloadNextNode through BeginInvoke on the GUI thread invoker.
    ''' </summary>
    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload
        Try
            modDebug.TraceIn()
            If IsDisposed = False Then
                If nodeid = DirectCast(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                    DirectCast(PWPOGuiInvoke, PWID.IPACTwareGUIThreadInvoker).BeginInvoke(m_DownloadNextNodeDlgt, New Object() {success})

                End If
            End If
            modDebug.TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Sub

#End Region

#Region "unused"
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisconnect
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
    End Sub


    ''' <summary>
    ''' Events without a success flag count as successful.
    ''' </summary>
    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
        OnDownload(nodeid, True)
    End Sub

    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisconnect
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnUpload
    End Sub


#End Region

End Class
