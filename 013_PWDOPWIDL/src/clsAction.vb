' Runs queued actions that create or delete project-tree nodes, each of which pairs a project node
' with a COM DTM object. AddAction appends a clsActionData to a 1-based Collection and then calls
' DoAction at once. DoAction takes the oldest entry and hands it to CreateNode, CreateNodeFromBlob
' or DeleteNode according to its ActionType. The create paths build or obtain the DTM, merge
' ParData parameters from ResXml, wrap the DTM in a clsProjectNode, link it into the parent's
' topology and DTM tree, report through the PWDO create callback and select the new node. Deletion
' asks the parent for consent, detaches and releases the DTM, may recurse into child nodes and
' reports through the delete callback. RemoveUnusedDtms, LoadNewChildDtms and UpdateChildDtms keep
' child nodes matched with the parent DTM's ChildDTMs.
Imports System.Threading
Imports PWID
Imports PACTwareDTM
Imports PWUtil3

Public Class clsAction
    Private m_Timer As System.Threading.Timer
    ''' <summary>
    ''' FIFO queue of pending clsActionData; the VB Collection is 1-based, so Item(1) is always the
    ''' oldest entry.
    ''' </summary>
    Private m_ActionCol As Collection

    ''' <summary>
    ''' Takes the oldest queued action, runs it and returns the handler's result. A missing or empty
    ''' queue returns False. An ActionType that matches no Case returns True, because bRetVal is set
    ''' before the Select.
    ''' </summary>
    Private Shared Function DoAction(ByVal state As Object) As Boolean
        Dim clsact As clsAction
        Dim actionData As clsActionData
        Dim bRetVal As Boolean

        clsact = state
        bRetVal = False

        If clsact.m_ActionCol Is Nothing Then
            Exit Function
        End If
        If clsact.m_ActionCol.Count = 0 Then
            Exit Function
        End If

        actionData = clsact.m_ActionCol.Item(1)
        ' The entry is removed before dispatch, so the action is used up even when its handler
        ' fails.
        clsact.m_ActionCol.Remove(1)
        bRetVal = True

        Select Case actionData.ActionType
            Case clsActionData.PWIDL_ACTION_ITEM.ID_CREATE_NODE
                bRetVal = CreateNode(clsact, actionData)

            Case clsActionData.PWIDL_ACTION_ITEM.ID_DELETE_NODE
                bRetVal = DeleteNode(clsact, actionData)

            Case clsActionData.PWIDL_ACTION_ITEM.ID_CREATE_NODE_FROMBLOB
                bRetVal = CreateNodeFromBlob(clsact, actionData)

        End Select

        DoAction = bRetVal
    End Function

    ''' <summary>
    ''' Rebuilds a node from saved data. Dates, comment, ParData&lt;name&gt; parameter values and
    ''' DataId&lt;n&gt;/Data&lt;n&gt; records come from ResXml, and a fresh DTM is created from the
    ''' catalogue class name and attached below actiondata.ParentNode. Returns True on success, or
    ''' False after the error handler has reported a failed create.
    ''' </summary>
    Private Shared Function CreateNodeFromBlob(ByVal action As clsAction, ByVal actiondata As clsActionData) As Boolean

        Dim id As String
        Dim bRetVal As Boolean
        Dim prjnode As clsProjectNode
        Dim ncre As Date
        Dim nch As Date
        Dim nco As String
        Dim dtm As PACTwareDTM.PACTwareConfigDTM
        Dim errnr As Integer
        Dim bok As Boolean
        Dim cataloguenode As clsCatalogueNode
        Dim entry As System.Collections.DictionaryEntry
        Dim residstr As String
        Dim framdata As PACTwareDTM.PACTwareParameter
        Dim parentdtm As PACTwareDTM.PACTwareConfigDTM
        Dim parentnode As IPACTwareProjectNode
        Dim pardataDTM As PACTwareDTM.PACTwareParameters
        Dim parentTopo As PWID.IPACTwareProjectNodeTopology

        bRetVal = False

        On Error GoTo ErrorHandler

        parentTopo = Nothing
        ' The parent may not implement the topology interface; the failed conversion is ignored
        ' and parentTopo stays Nothing, which later skips OnAddChild.
        On Error Resume Next
        parentTopo = actiondata.ParentNode
        On Error GoTo ErrorHandler

        parentdtm = Nothing
        parentnode = Nothing
        If actiondata.ParentNode Is Nothing = False Then
            parentdtm = actiondata.ParentNode.ObjectPointer
            parentnode = actiondata.ParentNode
        End If

        id = actiondata.Id
        cataloguenode = actiondata.CatalogueNode
        ' Missing entries fall back to the current time and to an empty comment.
        ncre = GetEntry(actiondata.ResXml, "CreationDate", Now)
        nch = GetEntry(actiondata.ResXml, "ChangeDate", Now)
        nco = GetEntry(actiondata.ResXml, "Comment", "")

        'create the new DTM..
        dtm = CreateObject(cataloguenode.Classname)
        With dtm
            .typename = cataloguenode.Nicname
            .SetDefaultParameters()
            .Language = MainLanguage.SelectedLCID And &HFF 'need to set the language because we maybe set a parameter into the new dtm (arg d.type)
            pardataDTM = .Parameter

            'We need to add all new parameters to the dtm
            'The others are taken from the default params
            For Each entry In actiondata.ResXml
                ' A key such as ParDataTag gives the parameter name Tag. An existing parameter
                ' with that name takes the stored value; otherwise a new one is added. Keys
                ' without the ParData prefix are ignored here.
                If Left(entry.Key, "ParData".Length) = "ParData" Then
                    bok = False
                    residstr = Mid(entry.Key, "ParData".Length + 1)
                    For Each framdata In pardataDTM
                        If residstr = framdata.name Then
                            framdata.value = entry.Value
                            bok = True
                            Exit For
                        End If
                    Next
                    If bok = False Then
                        pardataDTM.Add(residstr, entry.Value, True)
                    End If
                End If
            Next

            ' The modified collection is assigned back so the DTM receives the merged parameter
            ' set.
            .Parameter = pardataDTM
            ' Set again after the parameters are written back; only the low byte of the LCID is
            ' kept, e.g. &H0407 And &HFF gives &H07.
            .Language = MainLanguage.SelectedLCID And &HFF
        End With

        ' Events are detached while the node is built and its persistent data restored. They are
        ' reattached to PWIDLEvent only afterwards, so nothing reaches the event sink during this
        ' setup.
        dtm.DTMEvent = Nothing

        'Create the DTM projectnode
        prjnode = New clsProjectNode(dtm, actiondata.CatalogueNode, actiondata.ParentNode, id, ncre, nch, nco)
        ' The persistent records GetData wrote as DataId<n>/Data<n> come back with the node.
        For Each entry In actiondata.ResXml
            ' For a key DataId3 the matching payload is looked up under Data3, with an empty
            ' string when that entry is absent.
            If Left(entry.Key, "DataId".Length) = "DataId" Then prjnode.RestorePersistentData(entry.Value, GetEntry(actiondata.ResXml, "Data" & Mid(entry.Key, "DataId".Length + 1), ""))
        Next
        dtm.DTMEvent = PWIDLEvent

        'Add the node to the parent..
        If parentTopo Is Nothing = False Then
            parentTopo.OnAddChild(prjnode)
        End If
        ' The new DTM joins the parent DTM's children and is linked back through ParentDTM.
        ' ChildDTMs is then assigned to itself so that the parent's property setter runs with the
        ' updated list.
        If parentdtm Is Nothing = False Then
            'create Dtm in DTM Tree
            parentdtm.ChildDTMs.Add(dtm)
            dtm.ParentDTM = parentdtm
            parentdtm.ChildDTMs = parentdtm.ChildDTMs
        End If

        ' Success is reported before stale sibling nodes are pruned and before the new node
        ' becomes the selection.
        CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentnode, prjnode, True)

        'Remove all DTM in DTM tree if they are not linked to a node
        'A parent of another device object has no DTM tree.
        If TypeOf actiondata.ParentNode Is clsProjectNode Then
            ' Under a clsProjectNode parent, child nodes that no longer match any of the parent's
            ' child DTMs are disconnected and removed from the project.
            RemoveUnusedDtms(actiondata.ParentNode)
        End If
        PWBO.SelectedProjectNode = prjnode

        CreateNodeFromBlob = True
        Exit Function

ErrorHandler:
        errnr = Err.Number
        ' Errors 445 and 13 resume at the statement after the failing one. &H80041004 reports a
        ' failed create without logging it, and any other error is first logged to PWBOError. Both
        ' non-resuming branches return False.
        If (Err.Number <> 445) And (Err.Number <> 13) And (Err.Number <> &H80041004) Then
            PWBOError.Add(PWDO, Trim(Str(Err.Number)) & " - " & Err.Description)
            CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentnode, Nothing, False)
        ElseIf Err.Number = &H80041004 Then
            CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentnode, Nothing, False)
        Else
            Resume Next
        End If
        CreateNodeFromBlob = False
    End Function

    ''' <summary>
    ''' Creates a new DTM and project node below actiondata.ParentNode. Without ResXml and with a
    ''' parent DTM, the parent is asked to create the child itself; otherwise, or when that gives no
    ''' object after a resumed error, the class is instantiated and Create is called. ResXml, when
    ''' present, supplies dates, comment and ParData parameters. idstr becomes the node id; an empty
    ''' idstr, which is what DoAction passes, also turns the new DTM's own child DTMs into nodes.
    ''' </summary>
    Private Shared Function CreateNode(ByVal action As clsAction, ByVal actiondata As clsActionData, Optional ByVal idstr As String = "") As Boolean
        Dim bok As Boolean
        Dim bisolateentry As Boolean = True
        Dim prjnode As clsProjectNode
        Dim cre As Date
        Dim ch As Date
        Dim co As String
        Dim dtm As PACTwareDTM.PACTwareConfigDTM
        Dim errnr As Integer
        Dim bparentdtm As Boolean
        Dim cataloguenode As clsCatalogueNode
        Dim entry As System.Collections.DictionaryEntry
        Dim residstr As String
        Dim framdata As PACTwareDTM.PACTwareParameter
        Dim parentdtm As PACTwareDTM.PACTwareConfigDTM
        Dim parentdtmParameters As PACTwareDTM.PACTwareParameters
        Dim strnicname As String
        Dim strresclass As String
        Dim bframdata As Boolean
        Dim parentTopo As PWID.IPACTwareProjectNodeTopology

        ' True when ResXml is present, meaning the node is built from saved data; this turns off
        ' parent-side creation in the branch below.
        bparentdtm = IIf(actiondata.ResXml Is Nothing, False, True)
        cataloguenode = actiondata.CatalogueNode

        'check access
        parentTopo = Nothing
        On Error Resume Next
        parentTopo = actiondata.ParentNode
        On Error GoTo 0

        If parentTopo Is Nothing = False Then
            ' A veto returns False and reports the failed create.
            If parentTopo.AddChildValid(cataloguenode) = False Then
                CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentTopo, Nothing, False)
                Exit Function
            End If
        End If

        ' From here on, errors 445 and 13 resume in place but leave their number in errnr, which
        ' the checks after AddChild and Create read.
        On Error GoTo InErrorHandler
        ' bok stays True only when the DTM did not come from the parent's AddChild. At the end it
        ' decides whether the DTM still has to be added to the parent's ChildDTMs.
        bok = True
        parentdtm = Nothing
        If actiondata.ParentNode Is Nothing = False Then
            parentdtm = actiondata.ParentNode.ObjectPointer
        End If

        strnicname = cataloguenode.Nicname
        If cataloguenode.Classname <> "" Then
            dtm = Nothing

            'dtm is the parentdtm and if the object is no DragDrop-Copy then. create the sub dtm with a given name
            If Not parentdtm Is Nothing And Not bparentdtm Then
                'set opparameters 
                parentdtmParameters = Nothing
                ' A clipboard source supplies the parameters for the copy; without one, Nothing is
                ' passed to AddChild.
                If Not actiondata.ClipboardNode Is Nothing Then
                    parentdtmParameters = CType(actiondata.ClipboardNode.ObjectPointer, PACTwareDTM.PACTwareConfigDTM).Parameter
                End If

                'use the pointer DtmParmeters to handle null pointer in events
                'if the object is checked by the compiler then need to do many set references true
                errnr = 0
                dtm = parentdtm.AddChild(cataloguenode.Classname, cataloguenode.Nicname, parentdtmParameters)
                ' errnr is still zero only when AddChild raised no resumed error. In that case a
                ' Nothing result is a real refusal: message 1200 is shown and a failed create is
                ' reported.
                If errnr = 0 Then
                    If dtm Is Nothing Then
                        If bisolateentry = True Then
                            ShowMessage(1200, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, strnicname)
                        End If
                        CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentTopo, Nothing, False)
                        Exit Function
                    End If

                    ' The parent created this child, so it already holds it in its ChildDTMs.
                    bok = False
                End If
                If Not dtm Is Nothing Then
                    With dtm
                        strresclass = ""
                        strresclass = .LoadResString(200)
                        ' Resource 200 gives the class name the DTM reports. When it is non-empty
                        ' and differs from the catalogue class, strnicname is taken from resource
                        ' 201 instead.
                        If strresclass <> "" And strresclass <> cataloguenode.Classname Then
                            strnicname = .LoadResString(201)
                        End If
                    End With
                End If
            End If
            ' Reached when there is no parent DTM, when ResXml is present, or when AddChild failed
            ' with a resumed error.
            If dtm Is Nothing Then
                dtm = CreateObject(cataloguenode.Classname)
                If dtm Is Nothing Then
                    CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentTopo, Nothing, False)
                    Exit Function
                End If
                On Error GoTo InErrorHandler

                dtm.typename = cataloguenode.Nicname
                ' Neu erzeugen, sofern nicht in Create erzeugt
                errnr = 0
                ' A False result aborts only when Create raised no resumed error; the object is
                ' released before the failed create is reported.
                If dtm.Create(parentdtm) = False Then
                    If errnr = 0 Then
                        ReleaseComDtm(dtm)
                        dtm = Nothing
                        CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentTopo, Nothing, False)
                        Exit Function
                    End If
                End If

                If Not parentdtmParameters Is Nothing Then
                    With dtm
                        If .Parameter Is Nothing = True Then
                            .SetDefaultParameters()
                        End If
                        ' Parameters are copied by name; a name the new DTM does not know raises
                        ' an error that Resume Next skips.
                        On Error Resume Next
                        For Each framdata In parentdtmParameters
                            .Parameter.Item(framdata.name).value = framdata.value
                        Next

                        On Error GoTo InErrorHandler
                    End With
                End If
            End If


            With dtm
                If .Parameter Is Nothing = True Then
                    .SetDefaultParameters()
                End If
                If Not actiondata.ResXml Is Nothing Then
                    cre = GetEntry(actiondata.ResXml, "CreationDate", Now)
                    ch = GetEntry(actiondata.ResXml, "ChangeDate", Now)
                    co = GetEntry(actiondata.ResXml, "Comment", "")

                    'build new paramete collection from the data
                    parentdtmParameters = .Parameter
                    ' Same ParData merge as in CreateNodeFromBlob, applied directly to the DTM's
                    ' own parameter collection.
                    For Each entry In actiondata.ResXml
                        If Left(entry.Key, "ParData".Length) = "ParData" Then
                            bframdata = False
                            residstr = Mid(entry.Key, "ParData".Length + 1)
                            For Each framdata In parentdtmParameters
                                If residstr = framdata.name Then
                                    framdata.value = entry.Value
                                    bframdata = True
                                    Exit For
                                End If
                            Next
                            ' ggdf. Parameter hinzufügen
                            If Not bframdata Then
                                parentdtmParameters.Add(residstr, entry.Value, True)
                            End If
                        End If
                    Next
                Else
                    ' Without saved data the node gets the current time as both dates and an empty
                    ' comment.
                    cre = Now
                    ch = Now
                    co = ""
                End If
                ' Assigning Parameter to itself passes the merged collection through the DTM's
                ' setter.
                .Parameter = .Parameter
                .Language = MainLanguage.SelectedLCID And 255

                ' Only a DTM that did not come from parent.AddChild is appended here, so a child
                ' that AddChild already placed in the list is not added again.
                If bok And Not parentdtm Is Nothing Then
                    parentdtm.ChildDTMs.Add(dtm)
                End If
                ' Error handling is switched off, so later failures go to the caller instead of to
                ' InErrorHandler.
                On Error GoTo 0
            End With
        End If

        ' As in CreateNodeFromBlob, events are detached while the node is constructed and restored
        ' afterwards.
        dtm.DTMEvent = Nothing

        prjnode = New clsProjectNode(dtm, actiondata.CatalogueNode, actiondata.ParentNode, idstr, cre, ch, co)
        dtm.DTMEvent = PWIDLEvent

        If parentTopo Is Nothing = False Then
            parentTopo.OnAddChild(prjnode)
        End If

        CType(PWDO, clsPWDO).DoOnCreateNodeCallback(actiondata.ParentNode, prjnode, True)
        ' Only a node created with an empty id picks up the child DTMs that its DTM already
        ' contains.
        If idstr = "" Then
            LoadNewChildDtms(prjnode)
        End If

        'Remove all DTM in DTM tree if they are not linked to a node
        'A parent of another device object has no DTM tree.
        If TypeOf actiondata.ParentNode Is clsProjectNode Then
            RemoveUnusedDtms(actiondata.ParentNode)
        End If

        PWBO.SelectedProjectNode = prjnode

        CreateNode = True
        Exit Function
InErrorHandler:
        errnr = Err.Number
        ' Same error rules as CreateNodeFromBlob, but failures are reported against parentTopo,
        ' which is Nothing when the parent lacks the topology interface.
        If (Err.Number <> 445) And (Err.Number <> 13) And (Err.Number <> &H80041004) Then
            PWBOError.Add(PWDO, Trim(Str(Err.Number)) & " - " & Err.Description)
            CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentTopo, Nothing, False)
        ElseIf Err.Number = &H80041004 Then
            CType(PWDO, clsPWDO).DoOnCreateNodeCallback(parentTopo, Nothing, False)
        Else
            Resume Next
        End If
        CreateNode = False
    End Function

    ''' <summary>
    ''' Removes a project node and its DTM, returning False if the first parent vetoes. With a
    ''' parent DTM the child goes through RemoveChild. If that raises 445 or 13, the DTM lists are
    ''' cleared by hand and initialised child nodes are deleted recursively. Any other RemoveChild
    ''' error leaves the node in place and returns False. Otherwise the DTM gets the delete escape,
    ''' is unlinked, terminated and released, and the delete callback fires with True.
    ''' </summary>
    Private Shared Function DeleteNode(ByVal action As clsAction, ByVal actiondata As clsActionData) As Boolean
        Dim dtm As PACTwareDTM.PACTwareConfigDTM, parent As PACTwareDTM.PACTwareConfigDTM
        Dim descr As String
        Dim num As Long
        Dim src As String
        Dim ok As Boolean
        Dim idx As Integer
        Dim bordertnode As Boolean
        Dim parentTopoN As PWID.IPACTwareProjectNodeTopology
        Dim nodeTopoN As PWID.IPACTwareProjectNode
        Dim schildnode As PWID.IPACTwareProjectNodeCollection
        Dim childnode As PWID.IPACTwareProjectNode
        Dim newactiondata As clsActionData

        bordertnode = False
        DeleteNode = False
        nodeTopoN = actiondata.ProjectNode

        parentTopoN = Nothing
        On Error Resume Next
        ' A node without parents leaves parentTopoN as Nothing, which skips both the veto and the
        ' parent DTM handling.
        parentTopoN = nodeTopoN.Parents.Item(1)
        On Error GoTo 0
        If parentTopoN Is Nothing = False Then
            If parentTopoN.RemoveChildValid(nodeTopoN) = False Then
                Exit Function
            End If

            ' Only a clsProjectNode parent supplies a DTM; for any other parent, parent stays
            ' Nothing and the DTM tree is not touched.
            If TypeOf parentTopoN Is clsProjectNode Then parent = CType(parentTopoN, clsProjectNode).Dtm
        End If

        dtm = nodeTopoN.ObjectPointer
        On Error Resume Next
        ' Disconnect failures are ignored so that deletion goes on.
        dtm.DisConnect(dtm)
        On Error GoTo 0
        CType(nodeTopoN, clsProjectNode).CloseNodeWindows()
        If Not parent Is Nothing Then
            'remove the node from the parents dtm
            On Error Resume Next
            bordertnode = True
            ok = parent.RemoveChild(dtm)
            ' Error details are saved before On Error GoTo 0 clears Err.
            num = Err.Number
            src = Err.Source
            descr = Err.Description
            On Error GoTo 0
            If num <> 0 And num <> 445 And num <> 13 Then
                bordertnode = False
            ElseIf (num = 445) Or (num = 13) Then
                ' Counting down keeps the remaining indices valid while items are removed; with 3
                ' children, indices 3, 2 and 1 are removed in turn.
                For idx = dtm.ChildDTMs.Count To 1 Step -1
                    dtm.ChildDTMs.Remove(idx)
                Next
                parent.ChildDTMs.Remove(dtm)

                'All child node from nodeTopoN must be deleted because not supportet to drop in ProServe DTMs.
                schildnode = nodeTopoN.Childs
                ' Children are visited from the last index down, since recursive deletions may
                ' shrink Childs; only initialised project nodes are deleted.
                For idx = schildnode.Count To 1 Step -1
                    childnode = schildnode.Item(idx)
                    If CType(childnode, clsProjectNode).Initialised = True Then
                        newactiondata = New clsActionData(clsActionData.PWIDL_ACTION_ITEM.ID_DELETE_NODE, Nothing, Nothing, Nothing, childnode, "", Nothing)
                        DeleteNode(action, newactiondata)
                    End If
                Next idx

                bordertnode = True
                ok = True
            Else
                bordertnode = True
                ok = True
            End If
        Else
            bordertnode = True
            ok = True
        End If

        If bordertnode = True Then

            If ok = True Then
                On Error Resume Next
                ' Errors from the delete escape are ignored; the node is removed either way.
                dtm.Escape(dtm, "PACTWARE_DELETE_DTM", 0)
                On Error GoTo 0
            End If

            If parentTopoN Is Nothing = False Then
                parentTopoN.OnRemoveChild(nodeTopoN)
                ' After an ETCP-capable child is removed, the parent's DTM may hold children that
                ' have no node; UpdateChildDtms adds nodes for them.
                If nodeTopoN.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_ETCP_USE) = True AndAlso TypeOf parentTopoN Is clsProjectNode Then
                    'Auch bei gezogenen Projektbäumen gibt es ETCP-Kinder
                    UpdateChildDtms(CType(parentTopoN, clsProjectNode))
                End If
            End If

            CType(nodeTopoN, clsProjectNode).Terminate()

            ' The DTM is handed to PWDO's garbage list before its COM reference is released.
            CType(PWDO, clsPWDO).AddObjGarbagePtr(dtm)

            ReleaseComDtm(dtm)

            dtm = Nothing

            CType(PWDO, clsPWDO).DoOnDeleteNodeCallback(nodeTopoN, True)
        End If

        DeleteNode = bordertnode
    End Function

    ''' <summary>
    ''' Removes child project nodes of projnode that have no match among projnode's child DTMs. Each
    ''' child DTM crosses off at most one node, matched by COM identity against clsProjectNode.Dtm,
    ''' or against the DummyDtmCol entry under the node id for other node types. Example: nodes A, B
    ''' and C with child DTMs matching A and C leave B, which is then disconnected and removed.
    ''' </summary>
    Friend Shared Sub RemoveUnusedDtms(ByVal projnode As clsProjectNode)
        Dim childnodes As PWUtil3.clsCollection
        Dim childdtms As PACTwareDTM.PACTwareConfigDTMs
        Dim childdtm As PACTwareDTM.PACTwareConfigDTM
        Dim dtm As PACTwareDTM.PACTwareConfigDTM
        Dim i As Integer, mx As Integer, id As String
        Dim pnode As PWID.IPACTwareProjectNodeCollection

        childnodes = New PWUtil3.clsCollection

        pnode = CType(projnode, PWID.IPACTwareProjectNode).Childs
        For i = 1 To pnode.Count
            ' Nodes are copied into a separate collection keyed by id, so matches can be crossed
            ' off without changing the node tree.
            childnodes.Add(pnode.Item(i), CType(pnode.Item(i), PWID.IPACTwareDescriptor).id, Nothing, Nothing)
        Next i
        pnode = Nothing

        childdtms = projnode.Dtm.ChildDTMs
        For Each childdtm In childdtms
            mx = childnodes.Count
            For i = 1 To mx
                If TypeOf childnodes.Item(i, Nothing) Is clsProjectNode Then
                    dtm = CType(childnodes.Item(i, Nothing), clsProjectNode).Dtm
                Else
                    dtm = CType(projnode.DummyDtmCol.Item(CType(childnodes.Item(i, Nothing), PWID.IPACTwareDescriptor).id, Nothing), PACTwareDTM.PACTwareConfigDTM)
                End If
                If Not dtm Is Nothing Then
                    If IsCOMEqual(dtm, childdtm) = True Then
                        childnodes.Remove(CInt(i))
                        ' Leaving after the first match keeps the loop bound mx valid after the
                        ' removal and lets one DTM account for only one node.
                        Exit For
                    End If
                End If
            Next i
        Next childdtm
        mx = childnodes.Count
        For i = 1 To mx
            id = CType(childnodes.Item(i, Nothing), PWID.IPACTwareDescriptor).id
            PWBO.Project().DisconnectNode(id)
            ' Each remaining node is disconnected first, then removed with a freshly generated
            ' GUID.
            PWBO.Project().RemoveProjectNode(id, PWUtil3.clsGuid.GetGuid())
        Next i
    End Sub

    ''' <summary>
    ''' Creates nodes for the child DTMs of projnode whose resource 201 matches a catalogue node's
    ''' Nicname. Each new node is attached and reported as created, then marked as changed. For a
    ''' connected DTM, each registered callback of the new node is also told that the node is
    ''' online.
    ''' </summary>
    Friend Shared Sub LoadNewChildDtms(ByVal projnode As clsProjectNode)
        Dim cataloguenode As clsCatalogueNode
        Dim catobj As PWID.IPACTwareCatalogueNode
        Dim newprjnode As clsProjectNode
        Dim dtm As PACTwareDTM.PACTwareConfigDTM
        Dim idx As Integer
        Dim cnt As Integer
        Dim residstr As String
        Dim topo As PWID.IPACTwareProjectNodeTopology
        Dim collEvents As PWUtil3.clsCollection
        Dim event_ As PWID.IPACTwareProjectNodeEvents

        topo = CType(projnode, PWID.IPACTwareProjectNodeTopology)

        For Each dtm In projnode.Dtm.ChildDTMs
            residstr = dtm.LoadResString(201)
            ' The first clsCatalogueNode with a matching Nicname is used; each clsCatalogueNode
            ' that does not match resets cataloguenode to Nothing.
            For idx = 1 To PWBO.Catalogue.Count
                catobj = PWBO.Catalogue.Item(idx)
                If TypeOf catobj Is clsCatalogueNode = True Then
                    cataloguenode = catobj
                    If cataloguenode.Nicname = residstr Then
                        Exit For
                    End If
                    cataloguenode = Nothing
                End If
            Next

            If Not cataloguenode Is Nothing Then
                newprjnode = New clsProjectNode(dtm, cataloguenode, projnode, "", Now, Now, "")
                dtm.DTMEvent = PWIDLEvent

                'Node zum Baum zufügen. Baumaufbau kann hierbei einen gcdoid liefern
                topo.OnAddChild(newprjnode)
                CType(PWDO, clsPWDO).DoOnCreateNodeCallback(projnode, newprjnode, True)

                newprjnode.SetChangeFlag(True)

                ' For a DTM already connected, each callback registered on the new node receives
                ' the connected-online state.
                If dtm.Connected = True Then
                    'Events verteilen
                    collEvents = newprjnode.CallbackCol
                    For cnt = 1 To collEvents.Count
                        event_ = CType(collEvents.Item(cnt, Nothing), PWID.IPACTwareProjectNodeEvents)
                        event_.OnOnlineState(newprjnode, PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE)
                    Next
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Adds nodes only for child DTMs of projnode that no clsProjectNode child already wraps,
    ''' compared by COM identity. Unlike LoadNewChildDtms, a failing LoadResString is tolerated, the
    ''' create callback gets False as its third argument, and no change flag or online state is set.
    ''' </summary>
    Friend Shared Sub UpdateChildDtms(ByVal projnode As clsProjectNode)
        Dim cataloguenode As clsCatalogueNode
        Dim catobj As PWID.IPACTwareCatalogueNode
        Dim childprjnode As clsProjectNode
        Dim newprjnode As clsProjectNode
        Dim dtm As PACTwareDTM.PACTwareConfigDTM
        Dim idx As Integer
        Dim bfound As Boolean
        Dim residstr As String
        Dim topo As PWID.IPACTwareProjectNodeTopology
        Dim prjnode As PWID.IPACTwareProjectNode

        topo = CType(projnode, PWID.IPACTwareProjectNodeTopology)
        prjnode = projnode

        For Each dtm In projnode.Dtm.ChildDTMs
            bfound = False
            For idx = 1 To prjnode.Childs.Count
                If TypeOf prjnode.Childs.Item(idx) Is clsProjectNode Then
                    childprjnode = prjnode.Childs.Item(idx)
                    If IsCOMEqual(childprjnode.Dtm, dtm) Then
                        bfound = True
                        Exit For
                    End If
                End If
            Next
            If bfound = False Then
                Try
                    ' An exception gives an empty name, which skips the catalogue search and
                    ' creates no node for this DTM.
                    residstr = dtm.LoadResString(201)
                Catch
                    residstr = ""
                End Try
                If residstr <> "" Then
                    For idx = 1 To PWBO.Catalogue.Count
                        catobj = PWBO.Catalogue.Item(idx)
                        If TypeOf catobj Is clsCatalogueNode = True Then
                            cataloguenode = catobj
                            If cataloguenode.Nicname = residstr Then
                                Exit For
                            End If
                            cataloguenode = Nothing
                        End If
                    Next
                Else
                    cataloguenode = Nothing
                End If

                If Not cataloguenode Is Nothing Then
                    newprjnode = New clsProjectNode(dtm, cataloguenode, projnode, "", Now, Now, "")
                    dtm.DTMEvent = PWIDLEvent

                    'Node zum Baum zufügen. Baumaufbau kann hierbei einen gcdoid liefern
                    topo.OnAddChild(newprjnode)

                    CType(PWDO, clsPWDO).DoOnCreateNodeCallback(projnode, newprjnode, False)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Queues the action and then, on the calling thread, processes the oldest queued entry,
    ''' returning that handler's result.
    ''' </summary>
    Public Function AddAction(ByVal actiondata As clsActionData) As Boolean
        m_ActionCol.Add(actiondata)
        Return DoAction(Me)
    End Function

    ''' <summary>
    ''' Creates the empty queue that AddAction appends to and DoAction reads from.
    ''' </summary>
    Public Sub New()
        m_ActionCol = New Collection
    End Sub

End Class
