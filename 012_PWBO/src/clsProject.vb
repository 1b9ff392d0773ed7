Public Class clsProject
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareProject4, _
               PWID.IPACTwareProject3, _
               PWID.IPACTwareDeviceEvents, _
               PWID.IPACTwareDeviceEvents2, _
               PWID.IPACTwareProjectNodeEvents, _
               PWID.IPACTwareDatabaseEvents, _
               PWID.IPACTwareProjectNodeIntEvents, _
               PWID.IPACTwareProjectNodeIntEvents2

    ''' <summary>
    ''' Concrete node collection. Nodes enter it only through OnCreateNode and leave it through
    ''' NodeDestroyed.
    ''' </summary>
    Private m_ProjectCollectionInt As clsProjectNodeCollection
    ''' <summary>
    ''' The same object as m_ProjectCollectionInt, seen through the public interface. It is returned
    ''' by Collection and used for every lookup by id or index.
    ''' </summary>
    Private m_ProjectCollection As PWID.IPACTwareProjectNodeCollection
    ''' <summary>
    ''' Pending add requests as "parent|catalogue|refid" strings. An entry is added just before a
    ''' device CreateNode call, and removed either by the matching OnCreateNode or by the failure
    ''' path in AddProjectNode.
    ''' </summary>
    Private m_AddRefIdCol As PWUtil3.clsCollection
    ''' <summary>
    ''' Caller refids keyed by node id. RemoveNode and RemoveAllNodes fill it before a removal
    ''' helper runs; NodeDestroyed reads each entry and drops it so the refid can be reported in the
    ''' remove events.
    ''' </summary>
    Private m_DelRefIdCol As PWUtil3.clsCollection
    Private m_ProjectName As String
    ''' <summary>
    ''' Sinks registered through AddEventSink, keyed by their descriptor id. The transaction start
    ''' and end notifications are sent only to members of this list.
    ''' </summary>
    Private m_CallbackCol As PWUtil3.clsCollection
    ''' <summary>
    ''' Sinks registered through AddEventSink3, keyed by descriptor id. They receive the
    ''' three-argument and success-flag variants of the events.
    ''' </summary>
    Private m_CallbackCol3 As PWUtil3.clsCollection
    ''' <summary>
    ''' Backing value of Changed. Every write except the initial False in New goes through
    ''' SetChangeFlag so sinks hear each transition.
    ''' </summary>
    Private m_Changed As Boolean
    ''' <summary>
    ''' True after a structural edit (add, remove, move, create) since the last load or save.
    ''' OnLoadData and OnSaveData reset it, and SaveProjectNode refuses to clear m_Changed while it
    ''' is set.
    ''' </summary>
    Private m_ProjectChanged As Boolean

#Region " PWBO functions "
    ''' <summary>
    ''' Finishes the removal of a node that the device reports as deleted. It looks up the caller's
    ''' refid, fires remove events to both sink lists, detaches this object from the node, drops the
    ''' node from the collection and the plant, and optionally disposes it. When no refid was stored
    ''' the events and the plant receive an empty refid.
    ''' </summary>
    Friend Sub NodeDestroyed(ByVal node As PWID.IPACTwareProjectNode, ByVal disposeflag As Boolean)
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        Dim delrefid As String
        ' get refid!
        delrefid = CStr(m_DelRefIdCol.Item(node.Id, ""))
        ' we are using when called from clsprojectremovenodehelper!
        If Not (delrefid = "") Then
            ' The entry is dropped once read, so a later removal of a node with the same id cannot
            ' report this refid again.
            m_DelRefIdCol.Remove(node.Id)
        End If
        ' Events fire while the node is still in the collection; it is taken out only after both
        ' sink lists have been told.
        If Not (node Is Nothing) Then
            ' Fire the events
            For i = 1 To m_CallbackCol.Count
                ' Older sinks get the refid and node id only.
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                sink.OnRemoveProjectNode(delrefid, node.Id)
            Next i
            ' Version-3 sinks always receive True as the success argument, because this method
            ' runs only for successful deletes.
            For i = 1 To m_CallbackCol3.Count
                sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                sink3.OnRemoveProjectNode(delrefid, node.Id, True)
            Next i

            ' Remove eventsinks and remove the node from the collection!
            Call node.RemoveEventSink(CType(Me, PWID.IPACTwareProjectNodeEvents))
            ' Both detach calls undo the two AddEventSink calls that OnCreateNode made on the node
            ' when it was added.
            Call CType(node, PWID.IPACTwareProjectNodeInt).RemoveEventSink(CType(Me, PWID.IPACTwareProjectNodeIntEvents))
            Call m_ProjectCollectionInt.Remove(node)
        End If

        ' The plant is told with the same refid, outside the node check above.
        Call CType(modGlobalVariables.PWBO3.Plant, clsPlant).RemoveProjectNode(delrefid, node)

        ' OnDeleteNode passes False, so nodes deleted through device callbacks are not disposed
        ' here. Exceptions from Dispose are swallowed so removal still completes.
        If (disposeflag) Then
            If TypeOf node Is IDisposable Then
                Try
                    CType(node, IDisposable).Dispose()
                Catch ex As Exception
                End Try
            End If

            ' Forces a full garbage collection right after disposing the node.
            System.GC.Collect()

        End If

    End Sub
    ''' <summary>
    ''' Removes every node of the global project in one helper run, with deletepermanent False. All
    ''' nodes share one fresh GUID as their refid, so every remove event of this batch carries the
    ''' same refid. Returns the helper's result.
    ''' </summary>
    Friend Function RemoveAllNodes() As Boolean
        Dim i As Int32
        Dim node As PWID.IPACTwareProjectNode
        Dim rc As Boolean
        Dim id As String
        Dim col As PWUtil3.clsCollection

        rc = False
        col = New PWUtil3.clsCollection
        ' One GUID for the whole batch, stored under each node id before the helper starts so
        ' NodeDestroyed can find it.
        id = PWUtil3.clsGuid.GetGuid
        ' Walks from the last index down to the first. Example: nodes at indexes 1, 2 and 3 are
        ' copied in the order 3, 2, 1.
        For i = PWBO.Project.Collection.Count To 1 Step -1
            node = PWBO.Project.Collection.Item(i)
            m_DelRefIdCol.Add(id, node.Id)
            'Copy it to local collection before start removing.
            col.Add(node)
        Next i


        ' The helper receives the snapshot, not the live collection, so removals during its run
        ' don't shift the nodes still to be processed.
        rc = clsProjectRemoveNodeHelper.Start(col, id, False)
        ' On failure every stored refid of the batch is dropped so no stale entry is left for a
        ' later removal.
        If Not rc Then
            For i = 1 To col.Count
                m_DelRefIdCol.Remove(CType(col.Item(i), PWID.IPACTwareProjectNode).Id)
            Next i
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Removes one node through the removal helper, passing the caller's refid and the
    ''' permanent-delete choice. The refid is stored by node id first so the callback can report it.
    ''' Returns the helper's result.
    ''' </summary>
    Friend Function RemoveNode(ByVal prjnode As PWID.IPACTwareProjectNode, ByVal refid As String, _
                               ByVal deletepermanent As Boolean) As Boolean
        Dim rc As Boolean
        Dim col As PWUtil3.clsCollection

        rc = False
        col = New PWUtil3.clsCollection

        '
        ' Store refid in m_DelRefIdCol. It will be used when the remove 
        ' callback comes back.
        m_DelRefIdCol.Add(refid, prjnode.Id)

        ' The helper takes a collection even for a single node.
        col.Add(prjnode)
        rc = clsProjectRemoveNodeHelper.Start(col, refid, deletepermanent)
        ' A failed start leaves no entry behind, so a later removal of the same node won't report
        ' this refid.
        If Not rc Then m_DelRefIdCol.Remove(prjnode.Id)


        Return rc

    End Function


#End Region

#Region " PWBO Events "
    ''' <summary>
    ''' Setting a new name notifies both sink lists; setting the current name again fires nothing.
    ''' </summary>
    Friend WriteOnly Property ProjectName() As String
        Set(ByVal Value As String)
            Dim i As Int64
            Dim sink As PWID.IPACTwareProjectEvents
            Dim sink3 As PWID.IPACTwareProjectEvents3

            If m_ProjectName <> Value Then
                m_ProjectName = Value
                For i = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                    sink.OnProjectNameChanged(m_ProjectName)
                Next i
                For i = 1 To m_CallbackCol3.Count
                    sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                    sink3.OnProjectNameChanged(m_ProjectName)
                Next i
            End If

        End Set
    End Property

    ''' <summary>
    ''' Notifies sinks only on a real transition. Example: SetChangeFlag(True) twice in a row fires
    ''' OnChanged once, and a following SetChangeFlag(False) fires it again.
    ''' </summary>
    Friend Sub SetChangeFlag(ByVal flag As Boolean)
        Dim i As Int64
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3

        If flag <> m_Changed Then
            m_Changed = flag
            For i = 1 To m_CallbackCol.Count
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                sink.OnChanged(m_Changed)
            Next i
            For i = 1 To m_CallbackCol3.Count
                sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                sink3.OnChanged(m_Changed)
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Reads ChangeState of each node in index order; nothing is stored or returned.
    ''' </summary>
    Friend Sub TriggerChange()
        Dim i As Int32
        Dim tmpNode As PWID.IPACTwareProjectNode
        Dim tmpstate As PWID.PACTwareEnumNodeChangeState
        For i = 1 To m_ProjectCollection.Count
            tmpNode = m_ProjectCollection.Item(i)
            tmpstate = tmpNode.ChangeState
        Next i
    End Sub
    ''' <summary>
    ''' Appends all descendants of clipboardnode to clipcol. A node's direct children are added
    ''' before any of its grandchildren, so every node is in the list after its parent. Example:
    ''' after adding A, a tree A(B(D), C) yields A, B, C, D. The paste loop in AddProjectNode
    ''' depends on this parent-first order.
    ''' </summary>
    Private Sub AddToClipCol(ByVal clipcol As PWUtil3.clsCollection, ByVal clipboardnode As PWID.IPACTwareProjectNode)
        Dim i As Int32
        For i = 1 To clipboardnode.Childs.Count
            clipcol.Add(clipboardnode.Childs.Item(i))
        Next i
        ' Recursion happens only after all direct children are listed, which keeps siblings
        ' together ahead of deeper levels.
        For i = 1 To clipboardnode.Childs.Count
            AddToClipCol(clipcol, clipboardnode.Childs.Item(i))
        Next i
    End Sub
    ''' <summary>
    ''' Decides whether parentnod can hold a node of the catalogue entry catalognod. With a parent,
    ''' the result is True as soon as any protocol id in the parent's supported list equals any id
    ''' in the catalogue's required list. Example: parent supports P1 and P2 and the catalogue
    ''' requires P2, so the result is True. An empty required list or an empty supported list gives
    ''' False.
    ''' </summary>
    Private Function IsValidParent( _
                          ByVal catalognod As PWID.IPACTwareCatalogueNode, _
                         ByVal parentnod As PWID.IPACTwareProjectNode)
        Dim i, j As Long
        Dim isvalid As Boolean
        Dim col1, col2 As PWID.IPACTwareProtocolCollection

        isvalid = False
        col1 = Nothing
        col2 = Nothing

        ' Without a parent, the node goes at the root, which is allowed only when the catalogue
        ' requires no protocol.
        If parentnod Is Nothing Then
            '
            ' Reason  : When catalogue is 3 level deep and the 2 levels can not be
            '           seen in the project.
            '
            isvalid = (catalognod.RequiredProtocols.Count = 0)
        Else
            col1 = catalognod.RequiredProtocols
            col2 = parentnod.CatalogueObject.SupportedProtocols
            isvalid = False
            ' Outer loop over the parent's supported protocols, inner loop over the required ones;
            ' the flag check after the inner loop ends the outer loop on the first match.
            For i = 1 To col2.Count
                For j = 1 To col1.Count
                    If col2.Item(i).Id = col1.Item(j).Id Then
                        isvalid = True
                        Exit For
                    End If
                Next j
                If isvalid Then
                    Exit For
                End If
            Next i
        End If
        Return isvalid
    End Function

    ''' <summary>
    ''' Asks every sink whether the node may be disconnected. Older sinks are asked first in list
    ''' order and polling stops at the first False; version-3 sinks are asked only if all older ones
    ''' agreed. Null entries are skipped, and with no sinks the answer is True.
    ''' </summary>
    Friend Function DisconnectNodeValid(ByVal node As PWID.IPACTwareProjectNode) As Boolean
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        Dim nodeid As String
        Dim rc As Boolean

        rc = False
        rc = True
        ' Debug
        nodeid = node.Id
        ' end debug

        For i = 1 To m_CallbackCol.Count
            sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
            If Not (sink Is Nothing) Then
                rc = sink.DisconnectNodeValid(nodeid)
                If Not rc Then
                    Exit For
                End If
            End If
        Next i
        ' A veto from an older sink skips the version-3 poll entirely.
        If rc Then
            For i = 1 To m_CallbackCol3.Count
                sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                If Not (sink3 Is Nothing) Then
                    rc = sink3.DisconnectNodeValid(nodeid)
                    If Not rc Then
                        Exit For
                    End If
                End If
            Next i
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Same veto poll as DisconnectNodeValid, for a removal, with the caller's refid passed to each
    ''' sink. With no sinks the answer is True.
    ''' </summary>
    Friend Function RemoveProjectNodeValid(ByVal refid As String, ByVal node As PWID.IPACTwareProjectNode) As Boolean
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        Dim nodeid As String
        Dim rc As Boolean

        rc = False
        rc = True
        ' Debug
        nodeid = node.Id
        ' end debug

        For i = 1 To m_CallbackCol.Count
            sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
            If Not (sink Is Nothing) Then
                ' Polling stops at the first sink that returns False.
                rc = sink.RemoveProjectNodeValid(refid, nodeid)
                If Not rc Then
                    Exit For
                End If
            End If
        Next i
        ' Version-3 sinks are asked only if every older sink agreed.
        If rc Then
            For i = 1 To m_CallbackCol3.Count
                sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                If Not (sink3 Is Nothing) Then
                    rc = sink3.RemoveProjectNodeValid(refid, nodeid)
                    If Not rc Then
                        Exit For
                    End If
                End If
            Next i
        End If
        Return rc
    End Function


    ''' <summary>
    ''' Relays a connect result for one node.
    ''' </summary>
    Friend Sub DoOnConnectNode(ByVal nodeid As String, ByVal success As Boolean)
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3

        ' Older sinks hear only successful connects; their interface has no success argument.
        If success Then
            For i = 1 To m_CallbackCol.Count
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                sink.OnConnectNode(nodeid)
            Next i
        End If
        ' Version-3 sinks receive every outcome together with the success flag.
        For i = 1 To m_CallbackCol3.Count
            sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
            sink3.OnConnectNode(nodeid, success)
        Next i

    End Sub
    ''' <summary>
    ''' Relays a disconnect result with the same split: older sinks only on success, version-3 sinks
    ''' always with the flag.
    ''' </summary>
    Friend Sub DoOnDisconnectNode(ByVal nodeid As String, ByVal success As Boolean)
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3


        If success Then
            For i = 1 To m_CallbackCol.Count
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                sink.OnDisconnectNode(nodeid)
            Next i
        End If
        For i = 1 To m_CallbackCol3.Count
            sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
            sink3.OnDisconnectNode(nodeid, success)
        Next i

    End Sub
    ''' <summary>
    ''' Relays a download result; both sink lists receive the id and success flag, including
    ''' failures.
    ''' </summary>
    Friend Sub DoOnDownloadNode(ByVal id As String, ByVal success As Boolean)
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        For i = 1 To m_CallbackCol.Count
            sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
            sink.OnDownloadNode(id, success)
        Next i
        For i = 1 To m_CallbackCol3.Count
            sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
            sink3.OnDownloadNode(id, success)
        Next i
    End Sub

    ''' <summary>
    ''' Relays an upload result to both sink lists with the success flag, including failures.
    ''' </summary>
    Friend Sub DoOnUploadNode(ByVal id As String, ByVal success As Boolean)
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3

        For i = 1 To m_CallbackCol.Count
            sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
            sink.OnUploadNode(id, success)
        Next i
        For i = 1 To m_CallbackCol3.Count
            sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
            sink3.OnUploadNode(id, success)
        Next i

    End Sub

    ''' <summary>
    ''' Reports the outcome of an add to the sinks. It is called from OnCreateNode and from the
    ''' CreateNode failure path in AddProjectNode, where nodeid is empty and success is False.
    ''' </summary>
    Private Sub DoOnAddProjectNodeCallback(ByVal refid As String, ByVal nodeid As String, _
                                  ByVal success As Boolean)

        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3

        'This is only fired when the node is added succesful.
        If success Then
            For i = 1 To m_CallbackCol.Count
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                sink.OnAddProjectNode(refid, nodeid)
            Next i
        End If

        ' Version-3 sinks hear failures too, with refid and success so they can match the outcome
        ' to their own request.
        For i = 1 To m_CallbackCol3.Count
            sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
            sink3.OnAddProjectNode(refid, nodeid, success)
        Next i

    End Sub
    ''' <summary>
    ''' Opens a transaction by handing a new GUID to every sink in m_CallbackCol that also
    ''' implements the transaction events. Returns that GUID, which the caller must pass to
    ''' DoTransactionEnd, or an empty string when the callback list no longer exists.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim invokeid As String
        Dim obj As Object
        invokeid = ""
        ' After Dispose sets the list to Nothing, no GUID is made and an empty id is returned.
        If Not m_CallbackCol Is Nothing Then
            invokeid = PWUtil3.clsGuid.GetGuid
            ' Version-3 sinks are not scanned here, so a sink registered only through
            ' AddEventSink3 never sees transactions.
            For Each obj In m_CallbackCol
                If TypeOf obj Is PWID.IPACTwareTransactionEvents Then
                    CType(obj, PWID.IPACTwareTransactionEvents).OnTransactionStart(invokeid)
                End If
            Next
        End If
        Return invokeid
    End Function
    ''' <summary>
    ''' Closes the transaction opened by DoTransactionStart, sending the same id and the result to
    ''' the same subset of sinks.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        Dim obj As Object
        If Not m_CallbackCol Is Nothing Then
            For Each obj In m_CallbackCol
                If TypeOf obj Is PWID.IPACTwareTransactionEvents Then
                    CType(obj, PWID.IPACTwareTransactionEvents).OnTransactionEnd(invokeid, success)
                End If
            Next
        End If
    End Sub

#End Region

#Region " IPACTwareProject "
    ''' <summary>
    ''' Registers a sink for the older event set. The sink must also be an IPACTwareDescriptor,
    ''' because its id is the key. A second registration with the same id yields False and a debug
    ''' message.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareProjectEvents) As Boolean Implements PWID.IPACTwareProject4.AddEventSink
        Dim rc As Boolean
        Dim this As PWID.IPACTwareDescriptor
        rc = True
        Try
            modDebug.TraceIn()
            ' The descriptor id is what RemoveEventSink uses later to find the sink again.
            this = CType(sink, PWID.IPACTwareDescriptor)
            Try
                ' A duplicate key counts as failure whether Add returns False or throws.
                rc = m_CallbackCol.Add(sink, this.id)
            Catch ex As Exception
                rc = False
            End Try
            If Not rc Then
                modDebug.ShowData(1, "Eventsink already defined! (" & this.id & ")")
            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Unregisters a sink by its descriptor id. The result is True on every path, so callers cannot
    ''' learn from it whether the sink was registered.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectEvents) As Boolean Implements PWID.IPACTwareProject4.RemoveEventSink
        Dim rc As Boolean
        Dim this As PWID.IPACTwareDescriptor
        rc = True
        Try
            modDebug.TraceIn()
            this = CType(sink, PWID.IPACTwareDescriptor)
            Try
                ' Remove's own result is ignored and its exceptions are swallowed.
                m_CallbackCol.Remove(this.id)
                rc = True
            Catch ex As Exception

            End Try
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Adds a node to the project, either a new one from the catalogue (catalogueid set) or a copy
    ''' of a clipboard node and its subtree (catalogueid empty, clipboardid set). It resolves the
    ''' parent and source, checks protocol compatibility, lets every sink veto, then creates the
    ''' nodes; a refused add shows message 201. Success sets m_Changed and m_ProjectChanged. Nodes
    ''' created through CreateNode are added to the collection later, in OnCreateNode.
    ''' </summary>
    Public Function AddProjectNode(ByVal parentid As String, _
                                   ByVal clipboardid As String, _
                                   ByVal catalogueid As String, _
                                   ByVal refid As String) As Boolean Implements PWID.IPACTwareProject4.AddProjectNode
        Dim rc As Boolean
        Dim cursor As Windows.Forms.Cursor
        Dim catalognod As PWID.IPACTwareCatalogueNode
        Dim i As Int32
        Dim ErrorMsgStr As String
        Dim parentnod As PWID.IPACTwareProjectNode
        Dim childnod As PWID.IPACTwareProjectNode
        Dim addsink As PWID.IPACTwareProjectEvents
        Dim addsink3 As PWID.IPACTwareProjectEvents3
        Dim j As Int32
        Dim ClipNode As PWID.IPACTwareProjectNode
        Dim ClipBoardCol As PWUtil3.clsCollection
        Dim ClipBoardParentCol As PWUtil3.clsCollection
        Dim nodeidstr As String
        Dim refidstr As String
        Dim tmpcol1 As PWID.IPACTwareProtocolCollection
        Dim tmpcol2 As PWID.IPACTwareProtocolCollection
        Dim intnr1 As Int32
        Dim childcnt As Int32

        Dim catalogueidcopy As String
        Dim createparentid As String

        rc = True
        ' The current cursor is saved so the wait cursor can be reverted on every exit path.
        cursor = Windows.Forms.Cursor.Current

        Try

            modDebug.TraceIn()
            ClipNode = Nothing
            parentnod = Nothing
            catalognod = Nothing
            ErrorMsgStr = ""
            tmpcol1 = Nothing
            tmpcol2 = Nothing

            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

            ' An empty parentid means a root add, and parentnod stays Nothing.
            If Not parentid = "" Then
                Try
                    parentnod = m_ProjectCollection.Item(parentid)
                    rc = Not parentnod Is Nothing
                Catch ex As Exception
                    rc = False
                End Try
            End If
            If rc Then
                ' Catalogue mode: the requested parent may be replaced by a visible ancestor that
                ' accepts the catalogue's required protocols.
                If Not catalogueid = "" Then
                    Try
                        catalognod = modGlobalVariables.PWBO.Catalogue.Item(catalogueid)
                        rc = Not catalognod Is Nothing
                    Catch ex As Exception
                        rc = False
                    End Try
                    If rc Then

                        'be sure that the parent node can be seen in project (visible)!
                        childcnt = 0
                        ' Tests the requested parent first. If it doesn't fit, the walk climbs
                        ' through ancestors, skipping invisible ones without counting them, and
                        ' tests the first visible ancestor, or the root (Nothing), as the second
                        ' and final candidate. Example: parent P rejects, its parent Q is
                        ' invisible, Q's parent R is visible and accepts, so the node goes under
                        ' R. If R also rejects, rc ends False.
                        Do
                            ' On the first pass childcnt is 0, so the requested parent is tested
                            ' even when it is not visible.
                            rc = (childcnt = 0)
                            If Not rc Then
                                ' Reaching the root counts as a visible candidate, tested by
                                ' IsValidParent with Nothing.
                                rc = (parentnod Is Nothing)
                                If Not rc Then
                                    rc = parentnod.Visible
                                End If
                            End If
                            If rc Then

                                childcnt += 1
                            End If
                            If rc Then
                                rc = CBool(IsValidParent(catalognod, parentnod))
                                If rc Then
                                    Exit Do
                                End If
                            End If
                            ' A rejected root candidate ends the walk with rc False.
                            If parentnod Is Nothing Then
                                Exit Do
                            End If
                            Try
                                ' Climbs to the first parent only; a failed lookup is treated as
                                ' reaching the root.
                                parentnod = parentnod.Parents.Item(1)
                            Catch
                                parentnod = Nothing
                            End Try
                        Loop While childcnt < 2
                    End If
                ElseIf Not clipboardid = "" Then
                    ' Paste mode: the source is a node in the clipboard collection, and no
                    ' ancestor walk is done.
                    Try
                        ClipNode = modGlobalVariables.PWBO.Clipboard.Collection.Item(clipboardid)
                        rc = Not ClipNode Is Nothing
                    Catch ex As Exception
                        rc = False
                    End Try

                    If rc Then
                    ' The clipboard node's catalogue entry stands in for catalognod, so the veto
                    ' poll and messages below work the same as in catalogue mode.
                    catalognod = ClipNode.CatalogueObject

                    If parentid = "" Then
                        '
                        ' Root node!!
                        '
                        rc = catalognod.RequiredProtocols.Count = 0
                    Else
                        '
                        ' Check if plugin for the parent may contain it!
                        ' 

                        tmpcol1 = catalognod.RequiredProtocols
                        tmpcol2 = parentnod.CatalogueObject.SupportedProtocols
                        rc = False
                        ' Same any-to-any protocol id match as IsValidParent, applied only to the
                        ' requested parent.
                        For intnr1 = 1 To tmpcol2.Count
                            For j = 1 To tmpcol1.Count
                                If tmpcol2.Item(intnr1).Id = tmpcol1.Item(j).Id Then
                                    rc = True
                                    Exit For
                                End If
                            Next j
                            If rc Then
                                Exit For
                            End If
                        Next intnr1
                    End If
                    End If
                End If
            End If
            ' Every sink may veto. Older sinks are asked first and stop at the first False;
            ' version-3 sinks are asked only if all older ones agreed. Sinks receive the requested
            ' parentid, not the parent chosen by the walk.
            If rc Then
                catalogueidcopy = CType(catalognod, PWID.IPACTwareDescriptor).id
                For i = 1 To m_CallbackCol.Count
                    addsink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                    rc = addsink.AddProjectNodeValid(refid, parentid, catalogueidcopy)
                    If Not rc Then
                        Exit For
                    End If
                Next i
                If rc Then
                    For i = 1 To m_CallbackCol3.Count
                        addsink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                        rc = addsink3.AddProjectNodeValid(refid, parentid, catalogueidcopy)
                        If Not rc Then
                            Exit For
                        End If
                    Next i
                End If
            End If
            If rc Then
                If catalogueid = "" AndAlso Not clipboardid = "" Then
                    'Paste
                    ClipBoardParentCol = New PWUtil3.clsCollection
                    ' Maps each clipboard node id to the id of the project node created from it,
                    ' so that children can find their new parent.
                    ClipBoardCol = New PWUtil3.clsCollection
                    ClipBoardCol.Add(ClipNode)

                    ' The clipboard root goes first, then its descendants in parent-first order,
                    ' which guarantees each child's parent is already mapped when the child is
                    ' created.
                    AddToClipCol(ClipBoardCol, ClipNode)

                    ' Creation order follows ClipBoardCol, so the map's insertion order is parent
                    ' before child.
                    For i = 1 To ClipBoardCol.Count
                        ClipNode = CType(ClipBoardCol.Item(i), PWID.IPACTwareProjectNode)

                        If i = 1 Then
                            'Parent should always be there,but because we now work with collections
                            'we need to store the parent/child relations within each call. That is the reason
                            'why we must use the CreateNodeFromClipboardBlob (a new addProjectNode() which
                            'ClipboardBlob will first the enw node to the parentnode and then add the created 
                            'node and the clipboard data to the project node. After this the AddProjectNode() can
                            'be called. This is needed because we don't have a globals object anymore.
                            
                            'But set parent and child relationship to store it in the project !!
                            nodeidstr = CType(ClipNode.CatalogueObject.DeviceObject, PWID.IPACTwareDeviceInt).CreateNodeFromClipboardBlob(CType(parentnod, PWID.IPACTwareDescriptor), CType(ClipNode, PWID.IPACTwarePersistentData).GetData)

                        Else
                            ' The child's new parent is the project node created from its first
                            ' clipboard parent, looked up by id through the map.
                            parentnod = modGlobalVariables.PWBO.Project.GetProjectNode(CStr(ClipBoardParentCol.Item(CType(ClipNode.Parents.Item(1), PWID.IPACTwareDescriptor).id)))

                            ' Devices that implement IPACTwareDeviceInt2 get the three-argument
                            ' call with False; the others use the two-argument call. The first
                            ' node always uses the IPACTwareDeviceInt call.
                            If Not TypeOf ClipNode.CatalogueObject.DeviceObject Is PWID.IPACTwareDeviceInt2 Then
                                nodeidstr = CType(ClipNode.CatalogueObject.DeviceObject, PWID.IPACTwareDeviceInt).CreateNodeFromClipboardBlob(CType(parentnod, PWID.IPACTwareDescriptor), CType(ClipNode, PWID.IPACTwarePersistentData).GetData)
                            Else
                                nodeidstr = CType(ClipNode.CatalogueObject.DeviceObject, PWID.IPACTwareDeviceInt2).CreateNodeFromClipboardBlob(CType(parentnod, PWID.IPACTwareDescriptor), CType(ClipNode, PWID.IPACTwarePersistentData).GetData, False)
                            End If

                        End If
                        ' An empty id means the device did not create the node. Creation then
                        ' stops and message 201 names the catalogue entry; nodes already created
                        ' stay in the map and still go through the load step below.
                        If Not (nodeidstr = "") Then
                            ClipBoardParentCol.Add(nodeidstr, CType(ClipNode, PWID.IPACTwareDescriptor).id)
                        Else
                            ShowMessage(201, 64, 0, ClipNode.CatalogueObject.Name)
                            Exit For
                        End If
                    Next i

                    'If new items are generated we should download!!
                    For i = 1 To ClipBoardParentCol.Count
                        ' The map is read by index here, which gives the new node ids in creation
                        ' order.
                        childnod = modGlobalVariables.PWBO.Project.GetProjectNode(CStr(ClipBoardParentCol.Item(i)))
                        If Not (childnod Is Nothing) Then
                            ' Each new node is force-loaded; the first failure stops the loop and
                            ' turns rc False.
                            rc = childnod.ForceLoad
                            If Not rc Then
                                Exit For
                            End If
                        End If
                    Next i
                    ' A failed load rolls back the whole paste.
                    If Not rc Then
                        ' remove all nodes already created because of error!
                        For i = ClipBoardParentCol.Count To 1 Step -1
                            ' Removal goes in reverse creation order, so children are removed
                            ' before their parents. Example: A, B and C became n1, n2 and n3, so
                            ' the removal order is n3, n2, n1.
                            RemoveProjectNode(CStr(ClipBoardParentCol.Item(i)), refid)
                        Next i
                    End If
                Else
                    ' The key is built from the parent chosen by the walk above, which is the
                    ' parent OnCreateNode receives. It is stored before CreateNode because
                    ' OnCreateNode can run during that call and must find it. Example: parent "P1", catalogue "C7",
                    ' refid "R3" gives "P1|C7|R3", and a root node gives "|C7|R3".
                    createparentid = ""
                    If Not parentnod Is Nothing Then
                        createparentid = parentnod.id
                    End If
                    refidstr = createparentid & "|" & catalogueidcopy & "|" & refid
                    m_AddRefIdCol.Add(refidstr)
                    ' ClipNode is always Nothing on this branch, because it is set only in paste
                    ' mode. The device's create callback may arrive during this call and consume
                    ' the pending key.
                    rc = catalognod.DeviceObject.CreateNode(parentnod, ClipNode, catalognod)
                    If Not rc Then
                        ' Scans from the newest pending key to the oldest and cancels the first
                        ' one with the same parent and catalogue. With "P1|C7|R3" and then
                        ' "P1|C7|R4" pending, the R4 entry is the one removed.
                        For i = m_AddRefIdCol.Count To 1 Step -1
                            refidstr = CStr(m_AddRefIdCol.Item(i))
                            ' The three NextString calls on the same string are read as the
                            ' parent, catalogue and refid fields, in that order.
                            If createparentid = PWUtil3.clsStringUtil.NextString(refidstr, "|", "", False) Then
                                If catalogueidcopy = PWUtil3.clsStringUtil.NextString(refidstr, "|", "", False) Then
                                    m_AddRefIdCol.Remove(i)
                                    ' The third field is the caller's refid, reported as a failed
                                    ' add with an empty node id.
                                    Me.DoOnAddProjectNodeCallback(PWUtil3.clsStringUtil.NextString(refidstr, "|", "", False), "", False)
                                    Exit For
                                End If
                            End If
                        Next i
                    End If
                End If
            Else

                ' When no catalogue node was resolved, the message gets a placeholder name.
                If catalognod Is Nothing Then

                    ErrorMsgStr = "<UNKOWN>"
                Else
                    ErrorMsgStr = catalognod.Name
                End If
                ShowMessage(201, 64, 0, ErrorMsgStr)
            End If
            ' Both flags are set only on overall success; a paste that was rolled back leaves them
            ' unchanged.
            If rc Then
                SetChangeFlag(True)
                m_ProjectChanged = True
            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        ' Restored after the Try block, so the cursor is reverted even after an exception.
        Windows.Forms.Cursor.Current = cursor

        Return rc
    End Function


    ''' <summary>
    ''' Live collection shared with the rest of this class; callers see adds and removals as they
    ''' happen.
    ''' </summary>
    Public ReadOnly Property Collection() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProject4.Collection
        Get
            Return m_ProjectCollection
        End Get
    End Property
    ''' <summary>
    ''' Same as the three-argument overload with verbose True.
    ''' </summary>
    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject4.ConnectNode
        Return ConnectNode(id, childsflag, True)
    End Function

    ''' <summary>
    ''' Delegates to the connect helper. Exceptions are logged and the result is then False.
    ''' </summary>
    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.ConnectNode
        Dim rc As Boolean
        rc = False
        Try
            modDebug.TraceIn()
            rc = clsProjectConnectHelper.Start(id, childsflag, verbose)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Delegates to the disconnect helper. Exceptions are logged and the result is then False.
    ''' </summary>
    Public Function DisconnectNode(ByVal id As String, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.DisconnectNode
        Dim rc As Boolean
        rc = False
        Try
            modDebug.TraceIn()
            rc = clsProjectDisconnectHelper.Start(id, verbose)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Same as the two-argument overload with verbose True.
    ''' </summary>
    Public Function DisconnectNode(ByVal id As String) As Boolean Implements PWID.IPACTwareProject4.DisconnectNode
        Return DisconnectNode(id, True)
    End Function
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwareProject4.Changed
        Get
            Return m_Changed
        End Get
    End Property
    ''' <summary>
    ''' Same as the three-argument overload with verbose True.
    ''' </summary>
    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject4.DownloadNode
        Return DownloadNode(id, childsflag, True)
    End Function

    ''' <summary>
    ''' Delegates to the download helper. Exceptions are logged and the result is then False.
    ''' </summary>
    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.DownloadNode
        Dim rc As Boolean
        rc = False
        Try
            modDebug.TraceIn()
            rc = clsProjectDownloadHelper.Start(id, childsflag, verbose)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Looks up a node by id. Lookup errors are swallowed, so an unknown id yields Nothing instead
    ''' of an exception.
    ''' </summary>
    Public Function GetProjectNode(ByVal id As String) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProject4.GetProjectNode
        Dim node As PWID.IPACTwareProjectNode
        Dim ex2 As Exception
        node = Nothing
        Try
            modDebug.TraceIn()
            Try
                node = m_ProjectCollection.Item(id)
            Catch ex2
            End Try
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return node
    End Function

    Public Function GetProjectNodeByTag(ByVal Tagname As String) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProject4.GetProjectNodeByTag
        Dim result As PWID.IPACTwareProjectNode
        result = Nothing
        Try
            modDebug.TraceIn()
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' This method locks a project, when locked no changes are allowed.
    ''' </summary>
    ''' <returns>TRUE when project locked</returns>
    ''' <remarks>This method blocks the user interface of the host to prevent the user from doing anything 
    ''' that will change the project until the Unlockproject  () method is called. This feature is used by 
    ''' plug-ins that provide export tools. Nested calls to the LockProject() method are not allowed. All calls 
    ''' have to be balanced with the same number of calls to the UnLockProject() method .
    '''  The project is most likely locked by the host because the plug-in requests it. Therefore, unlocking the
    '''  host project should only be done by the plug-in. When a plug-in does not call UnlockProject(), it may
    '''  block the entire user interface of the host application. If the plug-in crashes after it has called
    '''  LockProject(), then the user is forced to close the host
    ''' </remarks>
    Public Function LockProject() As Boolean Implements PWID.IPACTwareProject4.LockProject
        Dim result As Boolean
        result = False
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return result
    End Function

    Public ReadOnly Property Name() As String Implements PWID.IPACTwareProject4.Name
        Get
            Return m_ProjectName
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

    ''' <summary>
    ''' Removes one node permanently inside a transaction. A successful start of the removal marks
    ''' the project as changed, and a helper failure shows message 203. The remove events themselves
    ''' come later through NodeDestroyed.
    ''' </summary>
    Public Function RemoveProjectNode(ByVal id As String, ByVal refid As String) As Boolean Implements PWID.IPACTwareProject4.RemoveProjectNode
        Dim rc As Boolean
        Dim prjnode As PWID.IPACTwareProjectNode
        Dim tid As String

        rc = True
        Try
            modDebug.TraceIn()


            ' Begin of transaction
            tid = DoTransactionStart()
            ' The transaction is already open, so sinks see its start even when the id is not
            ' found.
            prjnode = m_ProjectCollection.Item(id)
            ' An id that is not in the project removes nothing.
            rc = Not prjnode Is Nothing

            If rc Then

                ' True asks for a permanent delete. RemoveNode stores refid so the remove callback
                ' can report it.
                rc = RemoveNode(prjnode, refid, True)
                If Not rc Then

                    ShowMessage(203, 64, 0, "")
                End If
            End If

            ' The flags record the accepted request here, not the callback, so they are set even
            ' before the node is actually gone.
            If rc Then
                SetChangeFlag(True)
                m_ProjectChanged = True
            End If

            'End of transaction
            Me.DoTransactionEnd(tid, True)


            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Unblocks the user interface of the host. It is necessary for all plug-ins to call UnLockProject() for 
    ''' each LockProject() call. For every LockProject() call you must call the UnLockProject() method on 
    ''' the plug-in before closing.
    ''' </summary>
    ''' <returns>TRUE when project unlocked</returns>
    ''' <remarks>Nested calls to the LockProject() method are not allowed. Every call to the LockProject() 
    ''' method must be balanced with the same number of calls to the UnLockProject() method.
    ''' </remarks>
    Public Function UnLockProject() As Boolean Implements PWID.IPACTwareProject4.UnLockProject
        Dim result As Boolean

        result = True
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return result
    End Function

    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject4.UploadNode
        Return UploadNode(id, childsflag, True)
    End Function
    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.UploadNode
        Dim rc As Boolean
        rc = False
        Try
            modDebug.TraceIn()
            rc = clsProjectUploadHelper.Start(id, childsflag, verbose)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function


    ''' <summary>
    ''' Moves a node under a new parent through the node's device object, inside a transaction. The
    ''' node must exist, must not be connected online or offline, and the new parent must accept its
    ''' catalogue by IsValidParent. Flags and sink events follow later in OnMoveNode.
    ''' </summary>
    Public Function MoveProjectNode(ByVal id As String, ByVal newparentid As String) As Boolean Implements PWID.IPACTwareProject4.MoveProjectNode
        Dim rc As Boolean
        Dim catalogue As PWID.IPACTwareCatalogueNode
        Dim tID As String
        Dim node As PWID.IPACTwareProjectNode
        Dim parennode As PWID.IPACTwareProjectNode

        rc = False
        Try
            modDebug.TraceIn()

            node = m_ProjectCollection.Item(id)
            If Not node Is Nothing Then
                rc = True
            End If

            ' A connected node, whether online or offline, cannot be moved.
            If node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or _
               node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
                rc = False
            End If
            If rc Then
                ' If this lookup yields Nothing, IsValidParent treats it as the root, so the move
                ' is allowed only for a catalogue with no required protocols.
                parennode = Me.m_ProjectCollection.Item(newparentid)
                catalogue = node.CatalogueObject
                rc = IsValidParent(catalogue, parennode)
            End If
            If rc Then

                ' Begin of transaction
                tID = Me.DoTransactionStart()

                ' The transaction end carries the device's result.
                rc = catalogue.DeviceObject.MoveNode(node, parennode)

                ' End of transaction
                Me.DoTransactionEnd(tID, rc)

            End If

            modDebug.TraceOut()
        Catch ex As Exception
            rc = False
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Saves one node through the database and reports the result to the older sinks only. After a
    ''' successful save, and only if no structural edit is pending, the changed flag is cleared once
    ''' no node remains persistent-modified. Example: with A and B modified, saving A leaves the
    ''' flag set; saving B afterwards clears it.
    ''' </summary>
    Public Function SaveProjectNode(ByVal id As String) As Boolean Implements PWID.IPACTwareProject4.SaveProjectNode
        Dim rc As Boolean
        Dim haschange As Boolean
        Dim i As Int32
        Dim sink As PWID.IPACTwareProjectEvents
        Dim node As PWID.IPACTwareProjectNode

        rc = False
        Try
            modDebug.TraceIn()

            node = m_ProjectCollection.Item(id)
            If Not node Is Nothing Then
                ' An unknown id leaves rc False, and sinks are still told about the failed save.
                rc = CType(modGlobalVariables.PWDB, PWID.IPACTwareDatabaseInt).SaveSingleProjectNode(node)
            End If

            For i = 1 To m_CallbackCol.Count
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                sink.OnSaveProjectNode(id, rc)
            Next i


            ' A pending structural edit keeps m_Changed set, because saving single nodes does not
            ' persist it.
            If rc And Not m_ProjectChanged Then
                For i = 1 To m_ProjectCollection.Count

                    node = m_ProjectCollection.Item(i)
                    ' The scan stops at the first modified node. With an empty collection
                    ' haschange stays False and the flag is cleared.
                    haschange = False
                    If node.ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Then
                        haschange = True
                        Exit For
                    End If
                Next i
                If Not haschange Then
                    SetChangeFlag(False)
                End If
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function


    ''' <summary>
    ''' Raises only m_Changed. m_ProjectChanged is not touched, so a later successful
    ''' SaveProjectNode with no modified nodes can clear the flag again.
    ''' </summary>
    Public Function TriggerProjectChange() As Boolean Implements PWID.IPACTwareProject3.TriggerProjectChange
        Dim rc As Boolean
        rc = False
        Try
            modDebug.TraceIn()
            SetChangeFlag(True)
            rc = True
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function
#End Region

    ''' <summary>
    ''' Registers a version-3 sink keyed by its descriptor id. The result is False after Dispose has
    ''' cleared the list, or for a duplicate id.
    ''' </summary>
    Public Function AddEventSink3(ByVal sink As PWID.IPACTwareProjectEvents3) As Boolean Implements PWID.IPACTwareProject3.AddEventSink3
        Dim rc As Boolean
        Dim this As PWID.IPACTwareDescriptor
        rc = False
        Try
            modDebug.TraceIn()
            If Not m_CallbackCol3 Is Nothing Then
                this = CType(sink, PWID.IPACTwareDescriptor)
                rc = m_CallbackCol3.Add(sink, this.id)
                If Not rc Then
                    modDebug.ShowData(1, "Eventsink already defined! (" & this.id & ")")
                End If
            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Unregisters a version-3 sink by descriptor id and returns Remove's result, or False after
    ''' Dispose.
    ''' </summary>
    Public Function RemoveEventSink3(ByVal sink As PWID.IPACTwareProjectEvents3) As Boolean Implements PWID.IPACTwareProject3.RemoveEventSink3
        Dim rc As Boolean
        Dim this As PWID.IPACTwareDescriptor
        rc = False
        Try
            modDebug.TraceIn()
            If Not m_CallbackCol3 Is Nothing Then
                this = CType(sink, PWID.IPACTwareDescriptor)
                rc = m_CallbackCol3.Remove(this.id)
            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Device callback after a move. A missing new or old parent is reported as an empty id,
    ''' meaning the root.
    ''' </summary>
    Public Sub OnMoveNode(ByVal node As PWID.IPACTwareProjectNode, ByVal newparentnode As PWID.IPACTwareProjectNode, ByVal oldparentnode As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnMoveNode
        Dim i As Int32
        Dim newparentid, oldParentId As String
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        Try
            modDebug.TraceIn()
            If Not node Is Nothing Then

                If Not newparentnode Is Nothing Then
                    newparentid = newparentnode.Id
                Else
                    newparentid = ""
                End If
                If Not oldparentnode Is Nothing Then
                    oldParentId = oldparentnode.Id
                Else
                    oldParentId = ""
                End If
                ' Older sinks hear only successful moves.
                If success Then
                    For i = 1 To m_CallbackCol.Count
                        sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectEvents)
                        sink.OnMoveProjectNode(CType(node, PWID.IPACTwareDescriptor).id, newparentid, oldParentId)
                    Next i

                End If
                ' Version-3 sinks hear every outcome with the success flag.
                For i = 1 To m_CallbackCol3.Count
                    sink3 = CType(m_CallbackCol3.Item(i), PWID.IPACTwareProjectEvents3)
                    sink3.OnMoveProjectNode(CType(node, PWID.IPACTwareDescriptor).id, newparentid, oldParentId, success)
                Next i

                ' Only a successful move marks the project as changed, both in m_Changed and in
                ' the structural flag.
                If success Then
                    SetChangeFlag(True)
                    m_ProjectChanged = True
                End If
            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Device callback after a create. On success the node joins the collection; then the pending
    ''' add is matched by parent and catalogue to recover the caller's refid. Example: with
    ''' "P1|C7|R3" pending, a node of catalogue C7 created under P1 reports refid R3 and removes
    ''' that entry. When nothing matches, such as a node created by the device on its own, the refid
    ''' is empty.
    ''' </summary>
    Public Sub OnCreateNode(ByVal parent As PWID.IPACTwareProjectNode, ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnCreateNode
        Dim nodeid As String
        Dim i As Int32

        Dim catalogueid As String
        Dim parentid As String
        Dim nodeidcreated As String
        Dim refid As String
        Dim refidtmp As String


        Try
            modDebug.TraceIn()

            ' The node is in the collection before any sink is notified, so sinks can find it by
            ' id.
            If success Then
                m_ProjectCollectionInt.Add(node)
            End If

            'Store data temporarely and delete from param list
            parentid = ""
            If Not parent Is Nothing Then
                parentid = CType(parent, PWID.IPACTwareDescriptor).id
            End If
            ' A missing node counts as a failure, whatever the device reported.
            If Not node Is Nothing And success Then
                catalogueid = CType(node.CatalogueObject, PWID.IPACTwareDescriptor).id
                nodeidcreated = CType(node, PWID.IPACTwareDescriptor).id
            Else
                catalogueid = ""
                nodeidcreated = ""
                success = False
            End If
            refid = ""
            ' Pending keys are scanned oldest first and only the first match is consumed.
            For i = 1 To m_AddRefIdCol.Count
                refidtmp = CStr(m_AddRefIdCol.Item(i))
                If parentid = PWUtil3.clsStringUtil.NextString(refidtmp, "|", "", False) Then
                    nodeid = PWUtil3.clsStringUtil.NextString(refidtmp, "|", "", False)
                    ' On failure the catalogue id is empty, so the oldest pending key with that
                    ' parent is consumed whatever its catalogue.
                    If catalogueid = "" Or catalogueid = nodeid Then
                        refid = PWUtil3.clsStringUtil.NextString(refidtmp, "|", "", False)
                        m_AddRefIdCol.Remove(i)
                        Exit For
                    End If
                End If
            Next i
            DoOnAddProjectNodeCallback(refid, nodeidcreated, success)


            ' This object watches every node it adds; NodeDestroyed removes these same two sinks.
            If success Then
                node.AddEventSink(CType(Me, PWID.IPACTwareProjectNodeEvents))
                CType(node, PWID.IPACTwareProjectNodeInt).AddEventSink(CType(Me, PWID.IPACTwareProjectNodeIntEvents))
                m_ProjectChanged = True
                ' Any successful create sets the structural flag, but the visible changed flag
                ' rises only if the new node is already persistent-modified.
                If node.ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Then
                    SetChangeFlag(True)
                End If
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try


    End Sub



    ''' <summary>
    ''' Only successful deletes reach NodeDestroyed; the node is not disposed there.
    ''' </summary>
    Public Sub OnDeleteNode(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnDeleteNode
        Try
            modDebug.TraceIn()
            If success Then
                NodeDestroyed(node, False)
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub
    Public Sub OnGetCatalogueNodes(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnGetCatalogueNodes
    End Sub

    ''' <summary>
    ''' The older interface has no success argument, so every call counts as a successful move.
    ''' </summary>
    Public Sub OnMoveNode(ByVal node As PWID.IPACTwareProjectNode, ByVal newparentnode As PWID.IPACTwareProjectNode, ByVal oldparentnode As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareDeviceEvents.OnMoveNode
        Try
            modDebug.TraceIn()
            OnMoveNode(node, newparentnode, oldparentnode, True)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The older interface gives no parent, so the node's first parent is used, or Nothing for a
    ''' root node. A call with Nothing is ignored, and any pending add key stays in place.
    ''' </summary>
    Public Sub OnCreateNode(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareDeviceEvents.OnCreateNode
        Try
            modDebug.TraceIn()
            If Not node Is Nothing Then
                Dim parent_node As PWID.IPACTwareProjectNode
                If node.Parents.Count > 0 Then
                    parent_node = node.Parents.Item(1)
                Else
                    parent_node = Nothing
                End If
                OnCreateNode(parent_node, node, True)

            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The older interface has no success argument, so every call counts as a successful delete.
    ''' </summary>
    Public Sub OnDeleteNode(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareDeviceEvents.OnDeleteNode
        Try
            modDebug.TraceIn()

            OnDeleteNode(node, True)

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnGetCatalogueNodes(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection) Implements PWID.IPACTwareDeviceEvents.OnGetCatalogueNodes

    End Sub

    Public Sub OnVisible(ByVal descriptor As PWID.IPACTwareDescriptor, _
                         ByVal visible As Boolean) Implements PWID.IPACTwareProjectNodeEvents.OnVisible

    End Sub

    Public Sub OnCaption(ByVal descriptor As PWID.IPACTwareDescriptor, _
                         ByVal caption As String) Implements PWID.IPACTwareProjectNodeEvents.OnCaption
    End Sub


    ''' <summary>
    ''' Only the persistent-modified state raises the flag. Other states never clear it; clearing
    ''' happens through save and load.
    ''' </summary>
    Public Sub OnChangeState(ByVal descriptor As PWID.IPACTwareDescriptor, _
                             ByVal state As PWID.PACTwareEnumNodeChangeState) Implements PWID.IPACTwareProjectNodeEvents.OnChangeState
        Try
            modDebug.TraceIn()
            If state = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Then
                SetChangeFlag(True)

            End If
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnIcon(ByVal descriptor As PWID.IPACTwareDescriptor, _
                          ByVal icon As System.Drawing.Icon) Implements PWID.IPACTwareProjectNodeEvents.OnIcon

    End Sub

    Public Sub OnOnlineState(ByVal descriptior As PWID.IPACTwareDescriptor, _
                             ByVal state As PWID.PACTwareEnumNodeOnlineState) Implements PWID.IPACTwareProjectNodeEvents.OnOnlineState

    End Sub

    ''' <summary>
    ''' Database callback after a project load. It sets the name, which fires a name event only if
    ''' the name differs, and derives m_Changed from whether any loaded node is persistent-modified.
    ''' An empty project ends with the flag False.
    ''' </summary>
    Public Sub OnLoadData(ByVal name As String) Implements PWID.IPACTwareDatabaseEvents.OnLoadData
        Dim j As Int32
        Dim node As PWID.IPACTwareProjectNode
        Dim changedflag As Boolean
        Try
            modDebug.TraceIn()

            ' Set project
            ProjectName = name

            ' The scan stops at the first modified node, so changedflag is True exactly when at
            ' least one node is modified.
            changedflag = False
            For j = 1 To m_ProjectCollection.Count
                node = m_ProjectCollection.Item(j)
                changedflag = (node.ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED)
                If changedflag Then
                    Exit For
                End If
            Next j
            SetChangeFlag(changedflag)
            ' A freshly loaded project has no unsaved structural edits.
            m_ProjectChanged = False
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnLockData(ByVal ThisObject As PWID.IPACTwareDescriptor) Implements PWID.IPACTwareDatabaseEvents.OnLockData
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Database callback after a full save. It updates the name and clears both flags, because
    ''' everything is now persisted.
    ''' </summary>
    Public Sub OnSaveData(ByVal name As String) Implements PWID.IPACTwareDatabaseEvents.OnSaveData
        Try
            modDebug.TraceIn()
            ProjectName = name
            SetChangeFlag(False)
            m_ProjectChanged = False
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Function OnUnLockData(ByVal ThisObject As PWID.IPACTwareDescriptor) As Boolean Implements PWID.IPACTwareDatabaseEvents.OnUnLockData
        Dim result As Boolean
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The older node interface has no success argument, so this forwards as a success; the
    ''' disconnect, download and upload handlers below do the same.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect
        OnConnect(nodeid, True)
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect
        OnDisConnect(nodeid, True)
    End Sub
    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
        OnDownload(nodeid, True)
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnEndProjectDownload

    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnStartProjectDownload

    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnUpload
        OnUpload(nodeid, True)

    End Sub

    ''' <summary>
    ''' Node callback with a result; it forwards to DoOnConnectNode, which splits the event between
    ''' the two sink lists.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
        Try
            modDebug.TraceIn()
            DoOnConnectNode(nodeid, success)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisConnect
        Try
            modDebug.TraceIn()
            DoOnDisconnectNode(nodeid, success)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub
    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload
        Try
            modDebug.TraceIn()
            DoOnDownloadNode(nodeid, success)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub
    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnEndProjectDownload

    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnStartProjectDownload

    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
        Try
            modDebug.TraceIn()
            DoOnUploadNode(nodeid, success)
            modDebug.TraceOut()
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

#Region " Constructor / Destructor "
    ''' <summary>
    ''' Creates all collections before this object registers itself as a sink, so every handler
    ''' finds them in place. It then registers with each device object, using the richer events
    ''' interface when the device supports it, and with the database for load and save notices.
    ''' </summary>
    Public Sub New()
        Dim i As Int32
        Dim Device As PWID.IPACTwareDevice
        m_CallbackCol = New PWUtil3.clsCollection
        m_CallbackCol3 = New PWUtil3.clsCollection
        m_AddRefIdCol = New PWUtil3.clsCollection
        m_DelRefIdCol = New PWUtil3.clsCollection
        m_ProjectCollectionInt = New clsProjectNodeCollection
        m_ProjectCollection = CType(m_ProjectCollectionInt, PWID.IPACTwareProjectNodeCollection)
        m_Changed = False
        For i = 1 To modGlobalVariables.PWBOInt.DeviceObjects.Count
            Device = modGlobalVariables.PWBOInt.DeviceObjects.Item(i)
            ' Devices that implement IPACTwareDevice2 get the version-2 events interface with
            ' success flags; other devices get the older one.
            If TypeOf Device Is PWID.IPACTwareDevice2 Then
                Call CType(Device, PWID.IPACTwareDevice2).AddEventSink(CType(Me, PWID.IPACTwareDeviceEvents2))
            Else
                Call Device.AddEventSink(CType(Me, PWID.IPACTwareDeviceEvents))
            End If
        Next i
        Call modGlobalVariables.PWDB.AddEventSink(CType(Me, PWID.IPACTwareDatabaseEvents))
    End Sub

    ''' <summary>
    ''' Undoes the registrations made in New when disposing is True. If unregistering throws, the
    ''' error is logged, the result is False and the fields keep their collections. When disposing
    ''' is False, only the fields are cleared.
    ''' </summary>
    Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim result As Boolean
        Dim Device As PWID.IPACTwareDevice
        Dim i As Int32

        result = False
        If disposing Then

            Try


                ' Each guard skips its unregistration when the global object is already Nothing.
                If Not modGlobalVariables.PWBOInt Is Nothing Then

                    For i = 1 To modGlobalVariables.PWBOInt.DeviceObjects.Count
                        Device = PWBOInt.DeviceObjects.Item(i)
                        If TypeOf Device Is PWID.IPACTwareDevice2 Then
                            Call CType(Device, PWID.IPACTwareDevice2).RemoveEventSink(CType(Me, PWID.IPACTwareDeviceEvents2))
                        Else
                            Call Device.RemoveEventSink(CType(Me, PWID.IPACTwareDeviceEvents))
                        End If
                    Next i

                End If

                If Not modGlobalVariables.PWDB Is Nothing Then
                    Call modGlobalVariables.PWDB.RemoveEventSink(CType(Me, PWID.IPACTwareDatabaseEvents))

                End If
                result = True
            Catch ex As Exception
                modDebug.ShowExeption(ex)
            End Try
        Else

            result = True
        End If
        ' Clearing the lists makes AddEventSink3 and RemoveEventSink3 return False and
        ' DoTransactionStart return an empty id from then on.
        If result Then
            m_CallbackCol = Nothing
            m_CallbackCol3 = Nothing
            m_ProjectCollection = Nothing
            m_DelRefIdCol = Nothing
            m_AddRefIdCol = Nothing
        End If
        Return result
    End Function
#End Region
End Class
