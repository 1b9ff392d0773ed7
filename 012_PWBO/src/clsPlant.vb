' Maintains a tree of plant nodes held in one flat collection, with parent/child links and a
' sibling order given by each node's Previous pointer. Public entry points check that every
' referenced node belongs to this plant and then hand off to internal routines. Those routines ask
' each registered sink for a veto, update the collection, the child lists and the Previous chain,
' notify the sinks and raise the change flag. Adding is queued to the GUI thread through
' BeginInvoke, while moving and removing run synchronously. The class registers itself with PWDB
' on construction so that database load and save events reach it.
Option Strict Off
Option Explicit On

Imports PWID
Imports PWUtil3

Public Class clsPlant
    Inherits clsPWBase
    Implements IPACTwarePlant3
    Implements IPACTwarePlantInt3
    Implements IPACTwareDatabaseEvents

    ''' <summary>
    ''' Holds the same object as m_PlantCollection (both are set in New); this typed reference is
    ''' used for Add and Remove, and the interface reference is used for reading.
    ''' </summary>
    Private m_PlantCollectionInt As clsPlantNodeCollection
    Private m_PlantCollection As IPACTwarePlantNodeCollection3
    ''' <summary>
    ''' Sinks are keyed by their descriptor id. The plant-event loops cast every entry to the plant
    ''' events interface, so every sink is expected to implement it; transaction events go only to
    ''' sinks that pass the TypeOf check.
    ''' </summary>
    Private m_CallbackCol As clsCollection

    ''' <summary>
    ''' SetChangeFlag notifies sinks only when this value actually changes, so repeated True or
    ''' False calls stay silent.
    ''' </summary>
    Private m_Changed As Boolean = False


#Region "Delegates"
    ''' <summary>
    ''' Matches AddPlantNodeInt so the add can be marshalled onto the GUI thread with BeginInvoke.
    ''' </summary>
    Delegate Sub AddPlantNodeDelegate(ByVal refid As String, ByVal node As clsPlantNode, ByVal previous As clsPlantNode, ByVal caption As String, ByVal icon As Icon, ByVal projnod As IPACTwareProjectNode)
    Delegate Function MovePlantNodeDelegate(ByVal refid As String, ByVal parent As clsPlantNode, ByVal previous As clsPlantNode, ByVal node As clsPlantNode) As Boolean
    Delegate Function RemovePlantNodeDelegate(ByVal refid As String, ByVal node As clsPlantNode) As Boolean

#End Region


    ''' <summary>
    ''' Opens a transaction bracket by sending one fresh GUID to each sink that supports transaction
    ''' events. It returns an empty string only when there is no sink collection, and callers use
    ''' that empty value to skip DoTransactionEnd. An exception from one sink is logged and the
    ''' remaining sinks are still called.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim strInvoke As String = ""

        If (Not m_CallbackCol Is Nothing) Then
            strInvoke = PWUtil3.clsGuid.GetGuid()
            Dim obj As Object
            For Each obj In m_CallbackCol
                If (TypeOf (obj) Is IPACTwareTransactionEvents) Then
                    Try
                        CType(obj, IPACTwareTransactionEvents).OnTransactionStart(strInvoke)
                    Catch exc As Exception
                        ShowData(1, "Error in callback IPACTwareTransactionEvents->OnTransactionStart. Error: " & exc.Message)
                    End Try
                End If
            Next
        End If

        Return strInvoke
    End Function

    ''' <summary>
    ''' Closes the bracket opened by DoTransactionStart; the caller must pass the same invoke id so
    ''' that sinks can pair the two calls.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        If (Not m_CallbackCol Is Nothing) Then
            Dim obj As Object
            For Each obj In m_CallbackCol
                If (TypeOf (obj) Is IPACTwareTransactionEvents) Then
                    Try
                        CType(obj, IPACTwareTransactionEvents).OnTransactionEnd(invokeid, success)
                    Catch exc As Exception
                        ShowData(1, "Error in callback IPACTwareTransactionEvents->OnTransactionEnd. Error: " & exc.Message)
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Detaches a project node from the plant. It scans backwards from Count to 1 so that removing
    ''' the item at idx does not shift items still to be visited. A matching node that has children,
    ''' or whose removal is vetoed, stays in the plant and only loses its ProjectNode reference.
    ''' </summary>
    Friend Sub RemoveProjectNode(ByVal refid As String, ByVal projnode As IPACTwareProjectNode)
        Dim plntnode As IPACTwarePlantNode3
        Dim idx As Integer = m_PlantCollection.Count
        Do Until idx < 1
            plntnode = m_PlantCollection.Item(idx)
            ' A Nothing entry ends the whole scan, not just this step.
            If plntnode Is Nothing Then
                Exit Do
            End If
            If plntnode.ProjectNode Is projnode Then
                Dim success As Boolean = True
                If ((Not plntnode.Children Is Nothing) AndAlso (plntnode.Children.Count > 0)) Then
                    success = False
                End If
                If (success) Then
                    success = RemoveSinglePlantNode(refid, CType(plntnode, clsPlantNode))
                End If
                If (Not success) Then
                    plntnode.ProjectNode = Nothing
                End If
            End If
            idx -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Removes nodes from last to first, giving each one a new GUID as refid. It stops at the first
    ''' veto and returns the result of the last attempt, so an empty collection yields False because
    ''' the loop never runs.
    ''' </summary>
    Friend Function RemoveAllNodes() As Boolean
        Dim success As Boolean = False
        Dim idx As Integer = m_PlantCollection.Count
        Do Until idx < 1
            success = RemoveSinglePlantNode(clsGuid.GetGuid(), CType(m_PlantCollection.Item(idx), clsPlantNode))

            If (Not success) Then
                Exit Do
            End If
            idx -= 1
        Loop

        Return success
    End Function

    ''' <summary>
    ''' Replays OnAddPlantNode with an empty refid for a node after a database load, making sure its
    ''' parent and previous sibling are announced first. Example: for C with parent A and previous
    ''' B, where none has been visited yet, the sinks see A, then B, then C. loadcol records each id
    ''' before recursing, so a node reached twice or through a cycle is announced once at most.
    ''' </summary>
    Public Sub DoLoadOnAddPlantNode(ByVal loadcol As clsCollection, ByVal plantnode As clsPlantNode)
        Dim objevent As IPACTwarePlantEvents3
        Dim strID As String = ""
        Dim strParentID As String = ""
        Dim strPreviousID As String = ""
        Dim success As Boolean
        Dim i As Integer

        strID = CType(plantnode, IPACTwareDescriptor).id
        ' Already visited, meaning it was announced or is being announced further up the
        ' recursion.
        success = CBool(loadcol.Item(strID, False))
        If (success) Then
            Exit Sub
        End If

        ' The announcement at the end happens only if this id was newly recorded.
        success = loadcol.Add(True, strID)

        If Not plantnode.Parent Is Nothing Then
            strParentID = CType(plantnode.Parent, IPACTwareDescriptor).id
            If (Not loadcol.Item(strParentID, False)) Then
                DoLoadOnAddPlantNode(loadcol, CType(plantnode.Parent, clsPlantNode))
            End If
        End If

        If Not plantnode.Previous Is Nothing Then
            strPreviousID = CType(plantnode.Previous, IPACTwareDescriptor).id
            ' A node that names itself as Previous is treated as having no previous sibling.
            If (strPreviousID = strID) Then
                strPreviousID = ""
            End If
            If (strPreviousID <> "") Then
                If (Not loadcol.Item(strPreviousID, False)) Then
                    DoLoadOnAddPlantNode(loadcol, CType(plantnode.Previous, clsPlantNode))
                End If
            End If
        End If

        If (success) Then
            For i = 1 To m_CallbackCol.Count
                objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)

                Try
                    objevent.OnAddPlantNode("", CType(plantnode, IPACTwarePlantNode3), True)
                Catch ex As Exception
                    ShowData(1, "Error in callback IPACTwarePlantEvents3->OnAddPlantNode. Error: " & ex.Message)
                End Try
            Next i
        End If
    End Sub

    '------------------------------------------------------------
    '- The real AddPlantNode call
    '------------------------------------------------------------
    Private Sub AddPlantNodeInt(ByVal refid As String, ByVal parent As clsPlantNode, ByVal previous As clsPlantNode, ByVal caption As String, ByVal icon As Icon, ByVal projnod As IPACTwareProjectNode)

        ' Runs on the GUI thread after AddPlantNode has queued it. The transaction is opened
        ' before the veto round, so it is closed even when a sink refuses the add, and it is
        ' always closed with True.
        Dim strInvoke As String = ""

        Try
            TraceIn()

            Dim objevent As IPACTwarePlantEvents3
            Dim node As IPACTwarePlantNode3
            Dim pnext As IPACTwarePlantNode3
            Dim i As Integer

            Dim success As Boolean = True

            strInvoke = DoTransactionStart()

            'First we ask the callback if a Node can be added
            For i = 1 To m_CallbackCol.Count
                objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)
                ' The fallback caption is the project node's tag name, or its caption when the tag
                ' is empty. It is computed inside the loop, so with no sinks registered a Nothing
                ' caption reaches the new node unchanged.
                If (caption Is Nothing) Then
                    caption = ""
                    If (Not projnod Is Nothing) Then
                        caption = projnod.Tagname
                        If (caption Is Nothing) Then caption = ""
                        If (caption = "") Then caption = projnod.Caption
                    End If
                End If

                Try
                    success = objevent.AddPlantNodeValid(refid, CType(parent, IPACTwarePlantNode3), CType(previous, IPACTwarePlantNode3), caption, icon, projnod)
                Catch ex As Exception
                    ShowData(1, "Error in callback IPACTwarePlantEvents3->AddPlantNodeValid. Error: " & ex.Message)
                    success = True  'If no accurete error catcher is implemented use the default behavior
                End Try
                If (Not success) Then
                    Exit For
                End If
            Next i

            If (success) Then
                node = New clsPlantNode(parent, previous, caption, icon, projnod)

                ' Splices the new node into the sibling chain. The node that currently follows
                ' previous is repointed to the new node. Example: with B.Previous = A and a new
                ' node N after A, N.Previous = A and B.Previous becomes N. Only the first match is
                ' relinked.
                If Not previous Is Nothing Then
                    For i = 1 To m_PlantCollection.Count
                        pnext = m_PlantCollection.Item(i)
                        If (pnext.Previous Is previous) Then
                            CType(pnext, clsPlantNode).SetPrevious(node) 'We'll send no event for this
                            Exit For
                        End If
                    Next
                End If

                ' The node is added after the splice scan, so it cannot match itself, since its
                ' own Previous is also previous.
                m_PlantCollectionInt.Add(node)

                'Now set the Node beeing added as a child in the parent collection
                If Not parent Is Nothing Then
                    parent.AddChild(node)
                End If

                For i = 1 To m_CallbackCol.Count
                    objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)

                    Try
                        ' success is True on this path, so every sink is told that the add
                        ' succeeded.
                        objevent.OnAddPlantNode(refid, node, success)
                    Catch ex As Exception
                        ShowData(1, "Error in callback IPACTwarePlantEvents3->OnAddPlantNode. Error: " & ex.Message)
                        success = True 'If no accurete error catcher is implemented use the default behavior
                    End Try
                Next i
            End If

            If (success) Then
                SetChangeFlag(True)
            End If

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        If (strInvoke <> "") Then DoTransactionEnd(strInvoke, True)
    End Sub

    ''' <summary>
    ''' Removes a subtree depth first: children go from last to first, each with a new GUID, and the
    ''' caller's refid is used only for the top node. A veto anywhere stops the walk, so the node
    ''' and any children not yet reached stay in place and False is returned.
    ''' </summary>
    Friend Function RemovePlantNodeWithChildren(ByVal refid As String, ByVal node As clsPlantNode) As Boolean
        Dim success As Boolean = False

        Try
            TraceIn()

            success = True
            ' Children is read without a Nothing check, so every node passed here must have a
            ' child collection.
            Dim idx As Integer = node.Children.Count
            Do Until idx < 1
                success = RemovePlantNodeWithChildren(clsGuid.GetGuid(), CType(node.Children.Item(idx), clsPlantNode))

                If Not success Then
                    Exit Do
                End If
                idx -= 1
            Loop

            ' The global selection is cleared at every level, before the node itself is removed
            ' and even when removal is later vetoed.
            modGlobalVariables.PWBO3.SelectedPlantNode = Nothing

            If (success) Then
                success = RemoveSinglePlantNode(refid, node)
            End If

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Asks every sink for a veto first, and opens a transaction only when all of them accept. It
    ''' then unlinks the node from its parent, removes it from the collection and relinks its
    ''' follower. Sinks are told the outcome either way.
    ''' </summary>
    Private Function RemoveSinglePlantNode(ByVal refid As String, ByVal node As clsPlantNode) As Boolean
        Dim success As Boolean = False
        Dim strInvoke As String = ""

        Try
            TraceIn()
            Dim psetnext As clsPlantNode
            Dim objevent As IPACTwarePlantEvents3
            Dim pstr As IPACTwarePlantNode3

            Dim i As Integer
            success = True
            For i = 1 To m_CallbackCol.Count
                objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)
                Try
                    success = objevent.RemovePlantNodeValid(refid, node)
                Catch exc As Exception
                    ShowData(1, "Error in callback IPACTwarePlantEvents3->RemovePlantNodeValid. Error: " & exc.Message)
                    success = True 'If no accurete error catcher is implemented use the default behavior
                End Try
                If (Not success) Then
                    Exit For
                End If
            Next i

            If (success) Then
                strInvoke = DoTransactionStart()
                Dim pparent As IPACTwarePlantNode3 = node.Parent

                If (Not pparent Is Nothing) Then
                    CType(pparent, clsPlantNode).RemoveChild(node)
                End If

                'Let's remove the washup process first as we use the collection
                'to find out if our node has a previous node.
                m_PlantCollectionInt.Remove(node)

                'Here we try to find out if the previous of the node is set
                'as previous of another.
                Dim idx As Integer
                ' Whichever node pointed at the removed node inherits that node's Previous.
                ' Example: A <- N <- B becomes A <- B.
                For idx = 1 To m_PlantCollection.Count
                    pstr = m_PlantCollection.Item(idx)
                    If (pstr.Previous Is node) Then
                        psetnext = CType(pstr, clsPlantNode)
                        psetnext.SetPrevious(node.Previous)
                        Exit For
                    End If
                Next
            Else
                ' The user sees a critical message naming the vetoed node.
                Call ShowMessage(220, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, , node.Caption)
            End If

            If (success) Then
                SetChangeFlag(True)
            End If

            ' After a veto success is False, so only the first sink receives OnRemovePlantNode
            ' before the loop exits.
            For i = 1 To m_CallbackCol.Count
                objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)

                Try
                    objevent.OnRemovePlantNode(refid, node, success)
                Catch exc As Exception
                    ShowData(1, "Error in callback IPACTwarePlantEvents3->OnRemovePlantNode. Error: " & exc.Message)
                End Try
                If (Not success) Then
                    Exit For
                End If
            Next i

            ' A vetoed node stays in the plant, so it is disposed only once it is removed.
            If (success) Then CType(node, IDisposable).Dispose()
            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        ' Only an accepted removal opened a transaction, so a vetoed removal has nothing to close
        ' here.
        If (strInvoke <> "") Then DoTransactionEnd(strInvoke, True)

        Return success
    End Function

    '------------------------------------------------------------
    '- The real MovePlantNode call
    '------------------------------------------------------------
    Friend Function MovePlantNodeInt(ByVal refid As String, ByVal newparent As clsPlantNode, ByVal newprevious As clsPlantNode, ByVal node As clsPlantNode) As Boolean
        ' Moves without asking sinks for a veto. It unhooks the node from its old place in the
        ' Previous chain, reparents it if needed, and then splices it in after newprevious. The
        ' result is True unless an exception occurs.
        Dim success As Boolean = False

        Try
            TraceIn()
            Dim objevent As IPACTwarePlantEvents3
            Dim plnt As clsPlantNode
            Dim oldparent As clsPlantNode = node.Parent
            Dim oldposplant As clsPlantNode
            Dim newposplant As clsPlantNode
            Dim i As Integer

            'Let's find the sibling that comes after the position we are moving the node from
            oldposplant = Nothing
            ' The node that follows the moved node at its old position takes over the moved node's
            ' Previous, which closes the gap.
            For i = 1 To m_PlantCollection.Count
                plnt = m_PlantCollection.Item(i)
                If (plnt.Previous Is node) Then
                    oldposplant = plnt
                    Exit For
                End If
            Next
            If Not oldposplant Is Nothing Then
                If (oldposplant Is node.Previous) Then
                    oldposplant.SetPrevious(Nothing)   'This shouldn't happen!!
                Else
                    oldposplant.SetPrevious(node.Previous)
                End If
            End If

            'Let's link in the parent children collection
            If node.Parent Is newparent Then
                'Same parent
                'Change position does not change the children collection cause of tree.
            Else
                'Different parent
                If Not node.Parent Is Nothing Then
                    CType(node.Parent, clsPlantNode).RemoveChild(node)
                End If
                ' SetParent also runs with Nothing, which makes the node a root.
                node.SetParent(CType(newparent, clsPlantNode))
                If Not newparent Is Nothing Then
                    newparent.AddChild(node)
                End If
            End If

            'Let's find the sibling that comes after the position we are moving the node to
            newposplant = Nothing
            ' Finds the sibling under the new parent that currently follows newprevious, skipping
            ' the moved node itself. Example: under P with X.Previous = A, moving N after A gives
            ' N.Previous = A and X.Previous = N. With newprevious Nothing, the current first child
            ' takes N as its Previous.
            For i = 1 To m_PlantCollection.Count
                plnt = m_PlantCollection.Item(i)
                If (plnt Is node) Then
                ElseIf ((plnt.Parent Is node.Parent) AndAlso (plnt.Previous Is newprevious)) Then
                    newposplant = plnt
                    Exit For
                End If
            Next

            node.SetPrevious(newprevious)
            If Not newposplant Is Nothing Then
                newposplant.SetPrevious(node)
            End If

            ' success is fixed at True here, so sinks always receive a successful move and the
            ' change flag is always raised.
            success = True
            If (success) Then
                SetChangeFlag(True)
            End If
            For i = 1 To m_CallbackCol.Count
                objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)

                Try
                    objevent.OnMovePlantNode(refid, node, success)
                Catch exc As Exception
                    ShowData(1, "Error in callback IPACTwarePlantEvents3->OnRemovePlantNode. Error: " & exc.Message)
                End Try

                If (Not success) Then
                    Exit For
                End If
            Next i

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function

    'VB6: 6/5/2000 Change Flag Management
    Friend Sub SetChangeFlag(ByVal flag As Boolean)
        ' Sink exceptions are not caught in this loop, so a failing OnChanged reaches the caller's
        ' Try block and skips the sinks after it.
        If (flag = m_Changed) Then Exit Sub

        m_Changed = flag

        Dim objevent As IPACTwarePlantEvents3
        Dim i As Long

        For i = 1& To m_CallbackCol.Count
            objevent = CType(m_CallbackCol.Item(i), IPACTwarePlantEvents3)
            objevent.OnChanged(m_Changed)
        Next i
    End Sub

#Region "PACTware Specific Methods"

    ''' <summary>
    ''' The sink must also implement the descriptor interface, because its id is the collection key.
    ''' A duplicate id makes Add return False or throw; either case is logged and returns False.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As IPACTwarePlantEvents3) As Boolean Implements IPACTwarePlant3.AddEventSink
        Dim success As Boolean = True

        Try
            TraceIn()

            Dim descriptor As IPACTwareDescriptor
            descriptor = CType(sink, IPACTwareDescriptor)

            Try
                success = m_CallbackCol.Add(sink, descriptor.id)
            Catch exc As Exception
                success = False
            End Try

            If Not success Then
                ShowData(1, "Eventsink already defined! (" & descriptor.id & ")")
            End If

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Always returns True; a failed Remove, for example one with an unknown id, is swallowed.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As IPACTwarePlantEvents3) As Boolean Implements IPACTwarePlant3.RemoveEventSink
        Dim success As Boolean = True

        Try
            TraceIn()

            Dim descriptor As IPACTwareDescriptor
            descriptor = CType(sink, IPACTwareDescriptor)

            Try
                m_CallbackCol.Remove(descriptor.id)
                success = True
            Catch exc As Exception
            End Try

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function


    ''' <summary>
    ''' Validates the arguments: parent must be in this plant; previous must be in the plant and,
    ''' unless it is the parent itself, among the parent's children; projnode must be in the project
    ''' collection. On success a new GUID is written to refid and the real add is queued. True
    ''' therefore means queued, not added, and a sink can still veto later; refid lets the caller
    ''' match the eventual OnAddPlantNode.
    ''' </summary>
    Public Function AddPlantNode(ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, ByVal caption As String, ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode, ByRef refid As String) As Boolean Implements IPACTwarePlant3.AddPlantNode
        Dim success As Boolean = False

        Try
            TraceIn()

            If (parent Is Nothing) Then
                success = True
            Else
                ' A lookup that returns Nothing is treated as the node not belonging to this
                ' plant.
                success = (Not m_PlantCollection.Item(CType(parent, IPACTwareDescriptor).id) Is Nothing)
            End If

            If (success) And (Not previous Is Nothing) Then
                success = (Not m_PlantCollection.Item(CType(previous, IPACTwareDescriptor).id) Is Nothing)
                If (success) And (Not parent Is Nothing) And (Not parent Is previous) Then
                    success = (Not parent.Children.Item(CType(previous, IPACTwareDescriptor).id) Is Nothing)
                End If
            End If

            If (success) And (Not projnode Is Nothing) Then
                If (modGlobalVariables.PWBO.Project().Collection.Item(CType(projnode, IPACTwareDescriptor).id) Is Nothing) Then
                    success = False
                End If
            End If

            If (success) Then
                refid = clsGuid.GetGuid()

                Dim crossdel As New clsPlant.AddPlantNodeDelegate(AddressOf AddPlantNodeInt)
                'The following is a asynchronous callback, queued to the GUI thread.
                Dim bCancel As Boolean = (PWPOGuiInvoke.BeginInvoke(crossdel, refid, CType(parent, clsPlantNode), CType(previous, clsPlantNode), caption, icon, projnode) Is Nothing)
                If bCancel Then success = False

            End If

            If (success) Then
                ' The flag is raised as soon as the add is queued, before AddPlantNodeInt has run
                ' or been vetoed.
                SetChangeFlag(True)
            End If

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Returns the live internal collection, so callers see later adds, moves and removals.
    ''' </summary>
    Public ReadOnly Property Collection() As IPACTwarePlantNodeCollection3 Implements IPACTwarePlant3.Collection
        Get
            Return m_PlantCollection
        End Get
    End Property

    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePlant3.Changed
        Get
            Return m_Changed
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing when the lookup throws; the exception is logged.
    ''' </summary>
    Public Function GetPlantNode(ByVal id As String) As IPACTwarePlantNode3 Implements IPACTwarePlant3.GetPlantNode
        Dim plntnode As IPACTwarePlantNode3 = Nothing

        Try
            TraceIn()

            plntnode = CType(m_PlantCollection.Item(id), IPACTwarePlantNode3)

            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return plntnode
    End Function


    ''' <summary>
    ''' node and newparent must belong to this plant, and newprevious, if given, must belong to it
    ''' and already be a child of newparent. refid is passed through as given and not generated
    ''' here. The Boolean result is returned boxed as Object.
    ''' </summary>
    Public Function MovePlantNode(ByVal newparent As IPACTwarePlantNode3, ByVal newprevious As IPACTwarePlantNode3, ByVal node As IPACTwarePlantNode3, ByRef refid As String) As Object Implements IPACTwarePlant3.MovePlantNode
        Dim success As Boolean = False

        Try
            TraceIn()

            success = (Not m_PlantCollection.Item(CType(node, IPACTwareDescriptor).id) Is Nothing)

            If (success) And (Not newparent Is Nothing) Then
                success = (Not m_PlantCollection.Item(CType(newparent, IPACTwareDescriptor).id) Is Nothing)
            End If

            If (success) And (Not newprevious Is Nothing) Then
                success = (Not m_PlantCollection.Item(CType(newprevious, IPACTwareDescriptor).id) Is Nothing)
                If (success) Then
                    success = (newprevious.Parent Is newparent)
                End If
            End If

            If (success) Then
                success = MovePlantNodeInt(refid, CType(newparent, clsPlantNode), CType(newprevious, clsPlantNode), CType(node, clsPlantNode))
            End If

            If (success) Then
                SetChangeFlag(True)
            End If
            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function

    Public Sub ReleasePlantNode(ByVal id As String) Implements IPACTwarePlant3.ReleasePlantNode

        Try
            TraceIn()


            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

    End Sub

    ''' <summary>
    ''' The node must belong to this plant; the node and its whole subtree are removed. The caller's
    ''' refid is used for the node itself.
    ''' </summary>
    Public Function RemovePlantNode(ByVal node As IPACTwarePlantNode3, ByRef refid As String) As Boolean Implements IPACTwarePlant3.RemovePlantNode
        Dim success As Boolean = False

        Try
            TraceIn()

            success = (Not m_PlantCollection.Item(CType(node, IPACTwareDescriptor).id) Is Nothing)
            If (success) Then
                success = RemovePlantNodeWithChildren(refid, CType(node, clsPlantNode))
            End If

            If (success) Then
                SetChangeFlag(True)
            End If
            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Rebuilds a node from serialized data and adds it directly to the collection, with no veto,
    ''' events or change flag. Child lists are rebuilt later by OnLoadData.
    ''' </summary>
    Public Function CreatePlantNodeFromBlob(ByVal data As String) As Boolean Implements IPACTwarePlantInt3.CreatePlantNodeFromBlob
        Dim success As Boolean = False

        Try
            TraceIn()

            Dim plntnode As New clsPlantNode
            CType(plntnode, IPACTwarePersistentData).SetData((data))
            m_PlantCollectionInt.Add(plntnode)
            success = True
            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try

        Return success
    End Function


    ''' <summary>
    ''' Runs after a database load in two passes. The first adds each node to its parent's child
    ''' collection, because blob-created nodes are only in the flat collection. The second announces
    ''' every node to the sinks with parents and previous siblings first. The flag is cleared at the
    ''' end, since the loaded state matches storage.
    ''' </summary>
    Public Sub OnLoadData(ByVal name As String) Implements IPACTwareDatabaseEvents.OnLoadData

        Try
            TraceIn()
            Dim loadcol As New clsCollection
            Dim i As Integer
            Dim plntnode As IPACTwarePlantNode3

            For i = 1 To m_PlantCollection.Count
                plntnode = m_PlantCollection.Item(i)
                If Not plntnode.Parent Is Nothing Then
                    CType(plntnode.Parent.Children, clsPlantNodeCollection).Add(plntnode)
                End If
            Next

            For i = 1 To m_PlantCollection.Count
                plntnode = m_PlantCollection.Item(i)
                DoLoadOnAddPlantNode(loadcol, CType(plntnode, clsPlantNode))
            Next

            SetChangeFlag(False)
            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try
    End Sub


    Public Sub OnLockData(ByVal [ThisObject] As IPACTwareDescriptor) Implements IPACTwareDatabaseEvents.OnLockData
    End Sub


    ''' <summary>
    ''' After a save the in-memory plant matches storage, so the change flag is cleared.
    ''' </summary>
    Public Sub OnSaveData(ByVal name As String) Implements IPACTwareDatabaseEvents.OnSaveData

        Try
            TraceIn()
            SetChangeFlag(False)
            TraceOut()

        Catch exc As Exception
            ShowExeption(exc)
        End Try
    End Sub

    Public Function OnUnLockData(ByVal [ThisObject] As IPACTwareDescriptor) As Boolean Implements IPACTwareDatabaseEvents.OnUnLockData
    End Function

#End Region


    ''' <summary>
    ''' Both collection fields point at one object. Registering with PWDB is what delivers
    ''' OnLoadData and OnSaveData.
    ''' </summary>
    Public Sub New()
        m_CallbackCol = New clsCollection
        m_PlantCollectionInt = New clsPlantNodeCollection
        m_PlantCollection = m_PlantCollectionInt
        m_Changed = False

        Call PWDB.AddEventSink(Me)
    End Sub

    ''' <summary>
    ''' When disposing, the class unregisters from PWDB first. The fields are cleared only if that
    ''' succeeded or when called without disposing; otherwise False is returned and the collections
    ''' are kept.
    ''' </summary>
    Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim success As Boolean = False

        If (disposing = True) Then
            Try
                If (Not PWDB Is Nothing) Then
                    Call PWDB.RemoveEventSink(Me)
                End If
                success = True

            Catch exc As Exception
                ShowExeption(exc)
            End Try
        Else
            success = True
        End If

        If (success) Then
            m_CallbackCol = Nothing
            m_PlantCollection = Nothing
            m_PlantCollectionInt = Nothing
        End If

        Dispose = success

    End Function

End Class
