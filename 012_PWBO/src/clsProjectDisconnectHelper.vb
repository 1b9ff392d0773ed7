' Disconnects either one project node with its subtree or every connected node of the project, one
' node at a time, behind a clsProgressAction window. Disconnect first checks whether any node is
' connected and able to connect, and only then starts the progress action. The START callback
' builds the queue in m_Col, and the STOPVALID callback decides whether the user may stop. Each
' disconnect runs asynchronously: DisconnectNextNode registers this object as event sink and calls
' Disconnect on the node, and OnDisConnect posts the result back to DisconnectNextNode on the GUI
' thread, which then takes the next node. The run ends on a failure, on cancel or when the queue
' is empty, and then this object disposes itself.
Option Strict On
Option Explicit On 

Imports PWID

Friend Class clsProjectDisconnectHelper
    Inherits PWUtil3.clsPWBase
    Implements IPACTwareProjectNodeIntEvents, IPACTwareProjectNodeIntEvents2

    ''' <summary>
    ''' Empty means the whole project; otherwise this is the id of the one node whose subtree is
    ''' disconnected.
    ''' </summary>
    Private m_NodeId As String
    Private m_Verbose As Boolean
    Private m_Progress As clsProgressAction = Nothing
    ''' <summary>
    ''' True from the START callback until the run ends; while True, a stop request asks the user
    ''' first.
    ''' </summary>
    Private m_Active As Boolean = False
    ''' <summary>
    ''' Queue of nodes still to disconnect, always read from index 1 and filled by
    ''' AddToDisconnectCol.
    ''' </summary>
    Private m_Col As Collection = Nothing
    ''' <summary>
    ''' Set when the user confirms stopping, or when the run ends with nodes still queued;
    ''' Disconnect returns False once it is set.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' Node whose disconnect is running; only its OnDisconnect event is acted on, and it holds this
    ''' object as event sink until DisconnectNextNode removes it.
    ''' </summary>
    Private m_CurrentNode As IPACTwareProjectNode = Nothing

    ''' <summary>
    ''' Target for BeginInvoke, so the next step runs on the GUI thread rather than on the thread
    ''' that raised the event.
    ''' </summary>
    Private Delegate Sub DelegateDisconnectNextNode(ByVal success As Boolean)
    Private m_DisconnectNextNodeDlgt As DelegateDisconnectNextNode = Nothing

    ''' <summary>
    ''' Builds a helper for one run and returns the result of Disconnect.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, ByVal verbose As Boolean) As Boolean
        Dim ret As Boolean = False
        Dim DDCH As clsProjectDisconnectHelper = Nothing
        DDCH = New clsProjectDisconnectHelper(nodeid, verbose)
        ret = DDCH.Disconnect
        Return ret
    End Function

    Private Sub New(ByVal nodeid As String, ByVal verbose As Boolean)
        MyBase.New()
        m_NodeId = nodeid
        m_Verbose = verbose
    End Sub

    ''' <summary>
    ''' Disposes the progress action and drops queue, current node and delegate; DisconnectNextNode
    ''' calls this when the run ends, after which IsDisposed makes later events do nothing.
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

            m_DisconnectNextNodeDlgt = Nothing
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Returns True without opening a progress window when nothing needs disconnecting. With an
    ''' empty id that means no project node is connected (online or offline) and supports
    ''' ID_CONNECT; with an id it means that node is not. Otherwise the result is whether the
    ''' progress action started. In either case a set m_Cancel turns the result to False.
    ''' </summary>
    Private Function Disconnect() As Boolean
        Dim ret As Boolean = False
        Dim i As Integer
        Dim cCurrentProjectNode As IPACTwareProjectNode
        Dim pcollNodes As IPACTwareProjectNodeCollection

        pcollNodes = PWBO.Project.Collection

        If m_NodeId = "" Then
            ret = True
            ' The loop stops at the first node that needs disconnecting, since one is enough to
            ' start the run.
            For i = 1 To pcollNodes.Count
                cCurrentProjectNode = pcollNodes.Item(i)
                If (cCurrentProjectNode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or cCurrentProjectNode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) _
                    And cCurrentProjectNode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                    ret = False
                    Exit For
                End If
            Next
        Else
            cCurrentProjectNode = pcollNodes.Item(m_NodeId)
            ret = True
            If (cCurrentProjectNode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or cCurrentProjectNode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) _
                And cCurrentProjectNode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                ret = False
            End If
        End If
        If ret = False Then
            m_Progress = New clsProgressAction(AddressOf DisconnectCallback, Me, MainLanguage.GetString(TypeName(Me), NameOf(Disconnect), "Verbindung trennen"), True, m_Verbose)
            If m_Progress.Start = True Then
                ret = True
            End If
        End If

        ret = ret And (m_Cancel = False)
        Return ret
    End Function

    ''' <summary>
    ''' Walks the tree depth first and inserts each connected node that supports ID_CONNECT at the
    ''' front of m_Col, so nodes found later come out first. A connected root A with a connected
    ''' child B gives the queue B, A, so the child is disconnected before its parent. Nodes without
    ''' ID_CONNECT are passed through to their children, while a node that supports it but is not
    ''' connected ends the walk on that branch.
    ''' </summary>
    Private Sub AddToDisconnectCol(ByVal node As IPACTwareProjectNode)
        Dim i As Long
        If node.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or node.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Or node.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) = False Then
            If node.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                ' Add with a Before index needs an existing item at that index, so the first node
                ' is added plainly.
                If m_Col.Count = 0 Then
                    m_Col.Add(node)
                Else
                    m_Col.Add(node, , 1)
                End If
            End If
            For i = 1 To node.Childs.Count
                AddToDisconnectCol(node.Childs.Item(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a stop request may close the run. While the run is active, message 215 is
    ''' shown: Yes allows the stop and sets m_Cancel so no further node starts. Cancel allows the
    ''' stop only if the current node accepts Cancel. No, or Cancel with no current node, refuses.
    ''' When the run is not active, the stop is always allowed.
    ''' </summary>
    Private Function DisConnectCallbackStopValid() As Boolean
        Dim ret As Boolean = False
        If m_Active = True Then
            Select Case ShowMessage(215, (PACTwareEnumMessageTypes.ID_MSG_YESNOCANCEL Or PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2), , )
                Case PACTwareEnumMessageReturn.ID_MSGRC_YES
                    ret = True
                    m_Cancel = True
                Case PACTwareEnumMessageReturn.ID_MSGRC_CANCEL
                    If m_CurrentNode Is Nothing = False Then
                        If DirectCast(m_CurrentNode, IPACTwareProjectNodeInt).Cancel Then
                            ret = True
                        End If
                    End If
            End Select
        Else
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Queues the nodes and starts the first disconnect. With an empty id only root nodes (no
    ''' parents) start a walk, because AddToDisconnectCol reaches the others through their parents.
    ''' Returns False when the queue stays empty.
    ''' </summary>
    Private Function DisConnectCallbackStart() As Boolean
        Dim ret As Boolean = False
        Dim i As Integer
        Dim cProjektnode As IPACTwareProjectNode
        Dim cStartProjektnode As IPACTwareProjectNode
        Dim iProgressValue As Long
        Dim pcollNodes As IPACTwareProjectNodeCollection

        m_Active = True
        m_Col = New Collection
        m_DisconnectNextNodeDlgt = New DelegateDisconnectNextNode(AddressOf DisconnectNextNode)
        pcollNodes = PWBO.Project.Collection

        If m_NodeId = "" Then
            ret = True
            For i = 1 To pcollNodes.Count
                cStartProjektnode = pcollNodes.Item(i)
                If cStartProjektnode.Parents.Count = 0 Then
                    AddToDisconnectCol(cStartProjektnode)
                End If
            Next
        Else
            cProjektnode = pcollNodes.Item(m_NodeId)
            AddToDisconnectCol(cProjektnode)
        End If
        If m_Col.Count > 0 Then
            ' Two steps beyond the nodes: with 3 queued nodes Max is 5, the bar starts at 1 and
            ' reaches 4 as the third node begins.
            m_Progress.Max = m_Col.Count + 2
            iProgressValue = 1
            m_Progress.SetState(iProgressValue, "")
            DisconnectNextNode(True)
            ret = True
        Else
            ret = False
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Routes the progress action's callbacks; any other state returns False.
    ''' </summary>
    Private Function DisconnectCallback(state As clsProgressAction.CALLBACK_TYPE, dataobject As Object) As Boolean
        Dim ret As Boolean = False
        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                ret = DisConnectCallbackStopValid()

            Case clsProgressAction.CALLBACK_TYPE.START
                ret = DisConnectCallbackStart()
        End Select
        Return ret
    End Function

#Region "Connect"
    ''' <summary>
    ''' Completion event from the node being disconnected. Events for other ids are ignored, and the
    ''' matching one hands its success flag to DisconnectNextNode through BeginInvoke on the GUI
    ''' thread invoker.
    ''' </summary>
    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnDisconnect
        Try
            modDebug.TraceIn()
            If IsDisposed = False Then
                If nodeid = DirectCast(m_CurrentNode, IPACTwareDescriptor).id Then
                    DirectCast(PWPOGuiInvoke, IPACTwareGUIThreadInvoker).BeginInvoke(m_DisconnectNextNodeDlgt, New Object() {success})
                End If
            End If
            modDebug.TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Advances the queue, first detaching from the node just finished. If that node succeeded
    ''' (True also starts the run), the next node is taken from the front and checked with
    ''' DisconnectNodeValid. It then gets this object as event sink before Disconnect is called, so
    ''' its completion event is not missed, and it is counted on the progress bar. A failed node, a
    ''' failed check, cancel or an empty queue leaves success False, which ends the run.
    ''' </summary>
    Private Sub DisconnectNextNode(ByVal success As Boolean)
        If IsDisposed = False Then
            If m_CurrentNode Is Nothing = False Then
                DirectCast(m_CurrentNode, IPACTwareProjectNodeInt).RemoveEventSink(Me)
                m_CurrentNode = Nothing
            End If
            If success = True Then
                success = False
                If (m_Cancel = False) And (m_Col.Count > 0) Then
                    m_CurrentNode = DirectCast(m_Col.Item(1), IPACTwareProjectNode)
                    m_Col.Remove(1)
                    success = DirectCast(PWBO.Project, clsProject).DisconnectNodeValid(m_CurrentNode)
                    If success = True Then
                        DirectCast(m_CurrentNode, IPACTwareProjectNodeInt).AddEventSink(Me)
                        m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)
                        DirectCast(m_CurrentNode, IPACTwareProjectNodeInt).Disconnect()
                    End If
                End If
            End If
            If success = False Then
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

#End Region
#Region "unused"
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnConnect
    End Sub

    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnDownload
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnUpload
    End Sub


    ''' <summary>
    ''' Events without a success flag count as successful.
    ''' </summary>
    Public Sub OnDisConnect(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnDisconnect
        OnDisConnect(nodeid, True)
    End Sub

    Public Sub OnConnect(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnConnect
    End Sub


    Public Sub OnDownload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnDownload

    End Sub


    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnEndProjectDownload
    End Sub


    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements IPACTwareProjectNodeIntEvents.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnUpload
    End Sub

#End Region

End Class
