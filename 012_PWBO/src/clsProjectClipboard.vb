' Two classes live here. clsProjectClipboard is a project whose flat node collection holds a
' copied tree of clipboard wrappers. Its AddProjectNode replaces the whole contents, sending
' remove and add events to both sink lists and selecting the first copy. clsProjectConnectHelper
' connects one node and its unconnected ancestors, or the project's unconnected nodes, one at a
' time under a progress action. Start creates the helper, the progress START callback builds a
' queue and connects the first node, and each node's OnConnect event posts ConnectNextNode, which
' takes the next node until the chain ends and the helper disposes itself.
Option Strict Off
Option Explicit On

Imports PWID
Imports PWUtil3

''' <summary>
''' Most project operations here only trace and return a fixed result. The real work is keeping the
''' clipboard copy and telling the registered sinks about it.
''' </summary>
Public Class clsProjectClipboard
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareProject4
    Implements PWID.IPACTwareProjectInt
    Implements PWID.IPACTwareProject3

#Region "Member & Properties"

    ''' <summary>
    ''' Typed view of the same instance as m_ProjectCollection, assigned in New. Add and Remove go
    ''' through it, while lookups and Collection use the interface view.
    ''' </summary>
    Private m_ProjectCollectionInt As clsProjectNodeCollection
    Private m_ProjectCollection As PWID.IPACTwareProjectNodeCollection
    Private m_ProjectName As String

    ''' <summary>
    ''' Sinks for IPACTwareProjectEvents, keyed by each sink's IPACTwareDescriptor id so that one
    ''' sink cannot be registered twice.
    ''' </summary>
    Private m_CallbackCol As New clsCollection
    ''' <summary>
    ''' Sinks for IPACTwareProjectEvents3, keyed the same way. The third argument of their events is
    ''' always True here.
    ''' </summary>
    Private m_CallbackCol3 As New clsCollection
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True when the parent's catalogue object supports at least one protocol whose Id
    ''' equals a protocol the catalogue node requires. Example: required {A}, supported {B, A}: the
    ''' outer loop reaches A, the inner loop matches, and both loops exit with True. If the parent
    ''' has no supported protocols, the result is False.
    ''' </summary>
    Private Function IsValidParent(ByVal catalognod As PWID.IPACTwareCatalogueNode, ByVal parentnod As PWID.IPACTwareProjectNode)

        'InstanceCount +1
        Dim RequiredProtocol As Long
        Dim Supportedprotocol As Long

        Dim result As Boolean = False

        Dim reqprotocols As PWID.IPACTwareProtocolCollection = Nothing
        Dim spprotocols As PWID.IPACTwareProtocolCollection = Nothing

        ' At root level there is no parent to offer a protocol, so the node is valid only if it
        ' requires none.
        If parentnod Is Nothing Then
            result = catalognod.RequiredProtocols.Count = 0
        Else
            reqprotocols = catalognod.RequiredProtocols
            spprotocols = parentnod.CatalogueObject.SupportedProtocols

            result = False

            ' Both collections are 1-based, and the index is passed as Object to Item.
            For Supportedprotocol = 1 To spprotocols.Count
                For RequiredProtocol = 1 To reqprotocols.Count
                    If spprotocols.Item(CObj(Supportedprotocol)).Id = reqprotocols.Item(CObj(RequiredProtocol)).Id Then
                        result = True
                        Exit For
                    End If
                Next
                ' The inner Exit For leaves only the inner loop, so this check ends the outer loop
                ' on the first match.
                If result = True Then
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Wraps node in a clipboard wrapper linked to clipparent, adds it to the flat collection,
    ''' fires one add event per sink, then recurses into the children with the new wrapper as their
    ''' parent. Parents are therefore added and announced before their children. Example: root R
    ''' with children C1 and C2 gives the collection [R, C1, C2] and events in that order.
    ''' </summary>
    Private Sub AddClipboardNode(ByVal node As PWID.IPACTwareProjectNode, ByVal clipparent As PWID.IPACTwareProjectNode)
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        Dim sinkcount As Integer
        Dim refid As String
        Dim id As String

        Dim newnod As New clsProjectNodeClipboard(node, clipparent)

        ' A fresh GUID per node serves as the reference id. The same value goes to every sink in
        ' both lists for this node.
        refid = PWUtil3.clsGuid.GetGuid
        id = DirectCast(newnod, PWID.IPACTwareDescriptor).id

        ' The collection stays flat, so the hierarchy exists only through each wrapper's
        ' clipparent link.
        m_ProjectCollectionInt.Add(DirectCast(newnod, PWID.IPACTwareProjectNode))

        'FireEvent
        For sinkcount = 1 To m_CallbackCol.Count
            sink = DirectCast(m_CallbackCol.Item(CObj(sinkcount)), PWID.IPACTwareProjectEvents)
            sink.OnAddProjectNode(refid, id)
        Next

        For sinkcount = 1 To m_CallbackCol3.Count
            sink3 = DirectCast(m_CallbackCol3.Item(CObj(sinkcount)), PWID.IPACTwareProjectEvents3)
            sink3.OnAddProjectNode(refid, id, True)
        Next

        ' Recursion depth equals the depth of the copied tree.
        For sinkcount = 1 To node.Childs.Count
            AddClipboardNode(node.Childs.Item(CObj(sinkcount)), newnod)
        Next

    End Sub

#End Region

#Region "Public Methods and Properties Implementation"

    ''' <summary>
    ''' The sink must also implement IPACTwareDescriptor, because its id is the collection key. A
    ''' duplicate key, whether reported by Add returning False or by an exception, yields False and
    ''' an info message.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareProjectEvents) As Boolean Implements PWID.IPACTwareProject4.AddEventSink
        Dim result As Boolean = True

        Try
            modDebug.TraceIn()


            Dim sinkob As PWID.IPACTwareDescriptor = DirectCast(sink, PWID.IPACTwareDescriptor)
            ' The inner Try turns a failed Add into False, so the duplicate message is still
            ' shown.
            Try
                result = m_CallbackCol.Add(sink, sinkob.id)
            Catch ex As Exception
                result = False
            End Try

            If result = False Then
                ShowData(PROT_INFO, "Eventsink already defined! (" & sinkob.id & ")")
            End If

            modDebug.TraceOut()


        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes the sink by the same descriptor id key that AddEventSink used. An unknown id is
    ''' swallowed without a trace message.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectEvents) As Boolean Implements PWID.IPACTwareProject4.RemoveEventSink
        Dim result As Boolean = True

        Try
            modDebug.TraceIn()

            Dim sinkob As PWID.IPACTwareDescriptor = DirectCast(sink, PWID.IPACTwareDescriptor)

            Try
                m_CallbackCol.Remove(sinkob.id)
                result = True
            Catch ex As System.Exception
                'Do not write a tracepoint
            End Try

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITHIN STR114
    Public Function AddProjectNode(ByVal parentid As String, ByVal clipboardid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean Implements PWID.IPACTwareProject4.AddProjectNode

    End Function

    ''' <summary>
    ''' Exposes the flat collection of clipboard wrappers, including copied children.
    ''' </summary>
    Public ReadOnly Property Collection() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProject4.Collection
        Get
            Return m_ProjectCollection
        End Get
    End Property

    'WITHIN STR121
    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject4.ConnectNode
        Dim result As Boolean = False

        Try
            'ANT I +1
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITHIN STR122
    Public Function DisconnectNode(ByVal id As String) As Boolean Implements PWID.IPACTwareProject4.DisconnectNode
        Dim result As Boolean = True

        Try
            'ANT  I +1
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The clipboard reports no pending changes.
    ''' </summary>
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwareProject4.Changed
        Get
            Return False
        End Get
    End Property

    'WITHIN STR116
    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject4.DownloadNode
        Dim result As Boolean = False

        Try
            'ANT I +1
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITIN STR112
    Public Function GetProjectNode(ByVal id As String) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProject4.GetProjectNode
        Dim basenode As PWID.IPACTwareProjectNode = Nothing

        Try
            'INT
            modDebug.TraceIn()

            Try
                basenode = m_ProjectCollection.Item(CObj(id))
            Catch ex As Exception
            End Try

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return basenode
    End Function

    'WITHIN STR113
    Public Function GetProjectNodeByTag(ByVal Tagname As String) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProject4.GetProjectNodeByTag
        Dim basenode As PWID.IPACTwareProjectNode = Nothing

        Try
            'INT
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return basenode
    End Function

    'WITHIN STR?
    Public Function LockProject() As Boolean Implements PWID.IPACTwareProject4.LockProject
        Dim result As Boolean = False

        Try
            'ANT G+1 
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' A fixed name marks this project as the clipboard.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements PWID.IPACTwareProject4.Name
        Get
            Return "<CLIPBOARD>"
        End Get
    End Property

    Public Sub ReleaseProjectNode(ByVal id As String) Implements PWID.IPACTwareProject4.ReleaseProjectNode

        Try
            modDebug.TraceIn()


            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

    End Sub

    'WITHIN STR111
    Public Function RemoveProjectNode(ByVal id As String, ByVal refid As String) As Boolean Implements PWID.IPACTwareProject4.RemoveProjectNode
        Dim result As Boolean = True

        Try
            'INT+1 
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITHIN ???
    Public Function UnLockProject() As Boolean Implements PWID.IPACTwareProject4.UnLockProject
        Dim result As Boolean = True

        Try
            'ANT G+1
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITHIN STR118
    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject4.UploadNode
        Dim result As Boolean = False

        Try
            'ANT I +1
            modDebug.TraceIn()


            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITHIN STR110
    Public Function MoveProjectNode(ByVal id As String, ByVal newparentid As String) As Boolean Implements PWID.IPACTwareProject4.MoveProjectNode
        Dim result As Boolean = False

        Try
            'ANT I+1 
            modDebug.TraceIn()


            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    'WITHIN ???
    Public Function SaveProjectNode(ByVal id As String) As Boolean Implements PWID.IPACTwareProject4.SaveProjectNode
        Dim result As Boolean = False

        Try
            modDebug.TraceIn()


            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The overloads with a verbose flag return fixed values and do not trace.
    ''' </summary>
    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.ConnectNode
        Return False
    End Function

    Public Function DisconnectNode(ByVal id As String, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.DisconnectNode
        Return False
    End Function

    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.DownloadNode
        Return False
    End Function

    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.UploadNode
        Return False
    End Function

    Public Function TriggerProjectChange() As Boolean Implements PWID.IPACTwareProject3.TriggerProjectChange
        Return True
    End Function

#End Region

#Region "Implements PWID.IPACTwareProject3"

    ''' <summary>
    ''' Adds an eventsink. Most likely this is the Projectexplorer.
    ''' </summary>
    ''' <param name="sink">The eventsink. You may use addressof within Vb</param>
    ''' <returns>False if the eventsink was already added.</returns>
    ''' <remarks>Adding the same eventsink twice will fail!</remarks>
    Function AddEventSink3(ByVal sink As PWID.IPACTwareProjectEvents3) As Boolean Implements PWID.IPACTwareProject3.AddEventSink3
        Dim result As Boolean = False

        Try
            'ANT  +1

            modDebug.TraceIn()

            ' The sink list is Nothing after Dispose, in which case registration returns False.
            If Not m_CallbackCol3 Is Nothing Then
                Dim sinkob As PWID.IPACTwareDescriptor = DirectCast(sink, PWID.IPACTwareDescriptor)
                result = m_CallbackCol3.Add(sink, sinkob.id)
                If result = False Then
                    ShowData(PROT_INFO, "Eventsink already defined! (" & sinkob.id & ")")
                End If
            End If

            modDebug.TraceOut()

        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes an eventsink.
    ''' </summary>
    ''' <param name="sink">The eventsink. You may use addressof</param>
    Function RemoveEventSink3(ByVal sink As PWID.IPACTwareProjectEvents3) As Boolean Implements PWID.IPACTwareProject3.RemoveEventSink3
        Dim result As Boolean = False

        Try
            'ANT
            modDebug.TraceIn()

            If Not m_CallbackCol3 Is Nothing Then
                Dim sinkob As PWID.IPACTwareDescriptor = DirectCast(sink, PWID.IPACTwareDescriptor)
                ' The result of Remove is returned as it is.
                result = m_CallbackCol3.Remove(sinkob.id)
            End If

            'ANT
            modDebug.TraceOut()

        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

        Return result
    End Function

#End Region

#Region "Implements PWID.IPACTwareProjectInt"

    ''' <summary>
    ''' Replaces the clipboard contents with a copy of node's tree. Passing Nothing only clears the
    ''' clipboard. Returns True unless an exception is caught along the way.
    ''' </summary>
    Public Function AddProjectNode(ByVal node As IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareProjectInt.AddProjectNode
        Dim result As Boolean = False
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        Dim idx As Integer
        Dim scidx As Integer

        Try
            'inc inst
            modDebug.TraceIn()

            'Remove FromITEMS   
            For idx = m_ProjectCollection.Count To 1 Step -1
                'fire event

                For scidx = 1 To m_CallbackCol.Count
                    sink = DirectCast(m_CallbackCol.Item(CObj(scidx)), PWID.IPACTwareProjectEvents)

                    ' GetGuid is called once per sink call here, so each sink receives a different
                    ' reference id for the same removal. Adding differs: one refid is shared per
                    ' node.
                    sink.OnRemoveProjectNode(PWUtil3.clsGuid.GetGuid, DirectCast(m_ProjectCollection.Item(CObj(idx)), PWID.IPACTwareDescriptor).id)
                Next
                For scidx = 1 To m_CallbackCol3.Count
                    sink3 = DirectCast(m_CallbackCol3.Item(CObj(scidx)), PWID.IPACTwareProjectEvents3)

                    sink3.OnRemoveProjectNode(PWUtil3.clsGuid.GetGuid, DirectCast(m_ProjectCollection.Item(CObj(idx)), PWID.IPACTwareDescriptor).id, True)
                Next

                ' Events are sent before removal, so sinks can still resolve the node's id.
                m_ProjectCollectionInt.Remove(m_ProjectCollection.Item(CObj(idx)))
            Next

            If Not node Is Nothing Then
                AddClipboardNode(node, Nothing)
            End If

            ' Because parents are added before children, item 1 is the copy of the root node that
            ' was passed in.
            If m_ProjectCollection.Count > 0 Then
                PWBO.SelectedClipboardNode = m_ProjectCollection.Item(CObj(1))
            Else
                PWBO.SelectedClipboardNode = Nothing
            End If
            result = True

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try


        Return result
    End Function

#End Region

#Region "Class New / Dispose"

    ''' <summary>
    ''' Both collection fields point at one instance, so nodes added through the typed field appear
    ''' in Collection.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_ProjectCollectionInt = New clsProjectNodeCollection

        m_ProjectCollection = m_ProjectCollectionInt

    End Sub

    ''' <summary>
    ''' Drops the sink lists and the collection view, and returns True whatever disposing is.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim result As Boolean = False
        Dim succeed As Boolean = False

        succeed = True

        If succeed Then
            'LANG set to nothing
            m_CallbackCol = Nothing
            m_CallbackCol3 = Nothing
            m_ProjectCollection = Nothing
        End If

        Return succeed
    End Function

#End Region

End Class

''' <summary>
''' A one-shot object per connect request that must outlive Start, because it reacts to node events.
''' It ends its own life by calling Dispose in ConnectNextNode.
''' </summary>
Class clsProjectConnectHelper
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareProjectNodeIntEvents
    Implements PWID.IPACTwareProjectNodeIntEvents2

    ''' <summary>
    ''' An empty string means the connect covers the project collection instead of one node.
    ''' </summary>
    Private m_NodeId As String
    Private m_ChildFlag As Boolean
    Private m_Verbose As Boolean
    Private m_Progress As clsProgressAction
    ''' <summary>
    ''' True between the START callback and the end of the chain. While it is set, stopping asks the
    ''' user first.
    ''' </summary>
    Private m_Active As Boolean = False
    ''' <summary>
    ''' The queue of nodes to connect, with the front item next. For a single node, ancestors are
    ''' inserted ahead of the target.
    ''' </summary>
    Private m_Col As Collection
    ''' <summary>
    ''' Set when the user confirms a stop, or when the chain ends with nodes still queued. Connect
    ''' and ConnectNextNode read it.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' The node whose connect is in progress. The helper is registered as its event sink until the
    ''' result arrives.
    ''' </summary>
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing
    Private Delegate Sub DelegateConnectNextNode(ByVal success As Boolean)
    ''' <summary>
    ''' Created in ConnectCallbackStart so that OnConnect can post ConnectNextNode with BeginInvoke.
    ''' </summary>
    Private m_ConnectNextNodeDlgt As DelegateConnectNextNode = Nothing

    ''' <summary>
    ''' Returns True when nothing needs connecting, or when the progress action started and no
    ''' cancel was recorded.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean) As Boolean
        Dim helper As clsProjectConnectHelper
        Dim result As Boolean = False

        helper = Nothing

        helper = New clsProjectConnectHelper(nodeid, childflag, verbose)

        result = helper.Connect

        Return result
    End Function

    ''' <summary>
    ''' Private, so helpers come only from Start.
    ''' </summary>
    Private Sub New(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean)
        m_NodeId = nodeid
        m_ChildFlag = childflag
        m_Verbose = verbose
    End Sub

    ''' <summary>
    ''' Disposes the progress action only when disposing. succeed is set True on every path, so the
    ''' references are always cleared, and late events then find an empty helper.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim result As Boolean = False
        Dim succeed As Boolean = False

        If disposing Then
            Try
                If Not m_Progress Is Nothing Then
                    m_Progress.Dispose()
                End If
                succeed = True
            Catch ex As Exception
                modDebug.ShowExeption(ex)
            End Try
        Else
            succeed = True
        End If

        succeed = True

        If succeed Then
            'LANG set to nothing
            m_Col = Nothing
            m_Progress = Nothing
            m_CurrentNode = Nothing
            m_ConnectNextNodeDlgt = Nothing
        End If

        result = succeed
        Return result
    End Function

    ''' <summary>
    ''' Decides whether any work exists before opening a progress window. result stays True when
    ''' every checked node is already connected offline or online, or lacks the connect use case.
    ''' Example: with three nodes where the second has no connection and supports connect, the loop
    ''' sets False at index 2 and the progress action is started.
    ''' </summary>
    Private Function Connect() As Boolean
        Dim idx As Integer
        Dim node As PWID.IPACTwareProjectNode
        Dim projnode As PWID.IPACTwareProjectNode
        Dim projcollection As PWID.IPACTwareProjectNodeCollection
        Dim result As Boolean = False

        projcollection = PWBO.Project.Collection

        If m_NodeId = "" Then ''all root nodesloop
            result = True
            For idx = 1 To projcollection.Count
                projnode = projcollection.Item(idx)

                'ANT+1
                If Not projnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE And
                    Not projnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE And
                    (projnode.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) = True) Then
                    result = False
                    Exit For
                End If
            Next
        Else
            node = projcollection.Item(CObj(m_NodeId))
            result = True
            If Not node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE And
                    Not node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE And
                    node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                result = False
            End If
        End If

        If result = False Then
            ' The caption is looked up through MainLanguage with a built-in default. The progress
            ' action calls back into ConnectCallback for STOPVALID and START.
            m_Progress = New clsProgressAction(AddressOf ConnectCallback, Me, MainLanguage.GetString(TypeName(Me), "Connect", "Verbindung aufbauen"), True, m_Verbose)
            If m_Progress.Start Then
                result = True
            End If
        End If

        ' A cancel recorded by the time this returns turns a success into False.
        Return result And Not m_Cancel
    End Function

    ''' <summary>
    ''' Decides whether the progress action may stop. During an active chain the user is asked
    ''' through ShowMessage with fixed message values. Only one specific return value allows the
    ''' stop, and that also sets m_Cancel, which ConnectNextNode checks before it takes the next
    ''' node.
    ''' </summary>
    Private Function ConnectCallbackStopValid() As Boolean
        Dim result As Boolean = False

        If m_Active Then
            Dim dialogstrflag As Short
            Dim dialogtype As PWID.PACTwareEnumMessageTypes
            Dim dialogsubstr As Long
            Dim dialogstr As String
            Dim dialogres As PWID.PACTwareEnumMessageReturn

            dialogstrflag = 204
            dialogtype = CType(292, PWID.PACTwareEnumMessageTypes)
            dialogsubstr = 0
            dialogstr = ""
            dialogres = ShowMessage(dialogstrflag, dialogtype, dialogsubstr, dialogstr)
            If dialogres = CType(6, PWID.PACTwareEnumMessageReturn) Then
                result = True
            End If

            If result Then
                m_Cancel = True
            End If
        Else
            'Can be stopped
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds the connect queue and starts the first connect. It returns False when the queue is
    ''' empty.
    ''' </summary>
    Private Function ConnectCallbackStart() As Boolean
        Dim idx As Integer
        Dim node As PWID.IPACTwareProjectNode
        Dim cnode As PWID.IPACTwareProjectNode
        Dim succeed As Long
        Dim projcollection As PWID.IPACTwareProjectNodeCollection
        Dim result As Boolean = False

        m_Active = True

        m_Col = New Collection

        m_ConnectNextNodeDlgt = New DelegateConnectNextNode(AddressOf ConnectNextNode)

        projcollection = PWBO.Project.Collection

        If m_NodeId = "" Then ''all root nodesloop
            result = True
            For idx = 1 To projcollection.Count
                cnode = projcollection.Item(idx)

                ' AndAlso requires the connect use case, so the "Or Not supported" term can never
                ' help. The test reduces to "not connected and supports connect". Example: an
                ' ONLINE node that supports connect gives (False Or False) AndAlso True, so it is
                ' skipped.
                If (Not (cnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) And
                    Not (cnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) Or
                    Not cnode.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT)) AndAlso
                    cnode.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                    m_Col.Add(cnode)
                End If
            Next
        Else
            node = projcollection.Item(CObj(m_NodeId))
            ' The target is queued whatever its state. ConnectNextNode later skips it if it is not
            ' NOCONNECTION or UNKNOWN.
            m_Col.Add(node)

            ' Climbs through the first parent only. The climb stops at the first ancestor that
            ' supports connect and is already connected offline or online. Ancestors without the
            ' use case are passed over but do not stop it. Example: target T, parent P with no
            ' connection, grandparent G online: [T] becomes [P, T], and the climb stops at G.
            While node.Parents.Count <> 0
                cnode = node.Parents.Item(1)
                node = cnode
                If Not (Not (cnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) And
                    Not (cnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) Or
                    Not cnode.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT)) Then
                    Exit While
                End If
                If cnode.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                    ' Inserting before index 1 puts higher ancestors first, so parents connect
                    ' before their children.
                    m_Col.Add(cnode, , 1)
                End If
            End While

        End If

        If m_Col.Count > 0 Then
            ' Two extra steps beyond the node count. Example: 2 queued nodes give Max 4, the state
            ' starts at 1, and each connect attempt raises it by one.
            m_Progress.Max = m_Col.Count + 2

            succeed = 1
            m_Progress.SetState(succeed, "")

            ' The first connect starts inside the START callback. Later ones are driven by
            ' OnConnect.
            ConnectNextNode(True)

            result = True
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Callback types other than STOPVALID and START return False.
    ''' </summary>
    Private Function ConnectCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        Dim result As Boolean = False

        Select Case state

            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                result = ConnectCallbackStopValid()
            Case clsProgressAction.CALLBACK_TYPE.START
                result = ConnectCallbackStart()
            Case Else
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Advances the connect chain by one node. Nodes are popped from the front of m_Col, and those
    ''' not DISCONNECTED or UNKNOWN are skipped. A failed connect, a cancel or an empty list ends
    ''' the chain: the progress window closes and the helper disposes itself. A last node that was
    ''' connected already with a parent is then reported as connected.
    ''' </summary>
    Private Sub ConnectNextNode(ByVal success As Boolean)
        Dim iprojnodeint As PWID.IPACTwareProjectNodeInt
        Dim connected As String = ""

        If Not IsDisposed() Then

            ' Detaches from the previous node before moving on, so that its later events no longer
            ' reach this helper.
            If Not m_CurrentNode Is Nothing Then 'last op
                iprojnodeint = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                iprojnodeint.RemoveEventSink(Me)
                m_CurrentNode = Nothing
            End If

            If success Then
                success = False

                If Not m_Cancel And (m_Col.Count > 0) Then
                    While m_Col.Count > 0
                        m_CurrentNode = m_Col.Item(1)
                        m_Col.Remove(1)
                        ' Only nodes with no connection or an unknown state are connected. Others
                        ' are dropped from the queue without a step on the progress bar.
                        If (m_CurrentNode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION) Or (m_CurrentNode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN) Then
                            iprojnodeint = m_CurrentNode
                            iprojnodeint.AddEventSink(Me)
                            With m_Progress
                                .SetState(.CurrentValue + 1, m_CurrentNode.Caption)
                            End With
                            ' False means the connect did not start, and the chain ends below.
                            ' True means waiting for OnConnect, which calls this method again.
                            success = iprojnodeint.Connect
                            If success = False Then
                                iprojnodeint.RemoveEventSink(Me)
                                m_CurrentNode = Nothing
                            End If
                            Exit While
                        ElseIf m_Col.Count = 0 Then
                            ' The last node, connected already with a parent, is reported once the
                            ' chain has ended.
                            connected = DirectCast(m_CurrentNode, PWID.IPACTwareDescriptor).id
                        End If
                    End While
                End If
            End If

            ' Reached after a failed connect, a cancel, or an empty queue.
            If success = False Then 'last op

                m_Active = False

                ' Nodes still queued mean the chain was cut short, which is recorded as a cancel.
                If m_Col.Count > 0 Then
                    m_Cancel = True
                End If

                m_Progress.UnloadWindow()

                ' connected is a local variable, so it survives Dispose clearing the fields.
                Dispose()
                If connected <> "" Then CType(PWBO.Project, clsProject).DoOnConnectNode(connected, True)
            End If
        End If

    End Sub

#Region "Implements IPACTwareProjectNodeIntEvents"

    ''' <summary>
    ''' Ignores events after Dispose and events for any node but the current one. The next step is
    ''' posted with BeginInvoke instead of being called, so it runs after this event handler
    ''' returns.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
        Try
            modDebug.TraceIn()

            If Not Me.IsDisposed() Then
                If nodeid = DirectCast(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                    '0.8.3
                    PWPOGuiInvoke.BeginInvoke(m_ConnectNextNodeDlgt, success)
                    '0.8.3 end
                End If
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The connect chain reacts only to OnConnect. The other node events of both interfaces do
    ''' nothing.
    ''' </summary>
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

    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
    End Sub

#End Region

#Region "Implements IPACTwareProjectNodeIntEvents2"

    ''' <summary>
    ''' The older event carries no success flag and is treated as a successful connect.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect
        OnConnect(nodeid, True)
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect
    End Sub

    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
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
