' Acts as the central kernel object that the rest of the program reaches through module-level
' references, which the constructor points at this one instance. It owns the project, plant,
' clipboard, device catalogue and the loaded device objects, and it forwards changes to event
' sinks kept in keyed collections, one per interface. The project actions new, open and save share
' a pattern. They notify IPACTwareActionEvents2 sinks first, unload the current project through
' PrepareUnloadProject, and bracket the work with DoTransactionStart and DoTransactionEnd. Opening
' finishes asynchronously in OnStartAsyncAction. A catalogue scan asks each device object in turn
' through ReadNextDeviceCatalogue and OnGetCatalogueNodes, then merges visibility and saves.
' Initialise must run before the kernel is used.
Option Strict Off
Option Explicit On

Imports PWID

''' <summary>
''' One object serves the kernel, log, error, action and event interfaces, so a single instance
''' holds all sink collections and selection state; calls made through any of these interfaces see
''' the same fields.
''' </summary>
Public Class clsPWBO
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareKernel, PWID.IPACTwareKernel3, PWID.IPACTwareKernelInt, PWID.IPACTwareErrorHandler, PWID.IPACTwareLog, PWID.IPACTwareLog3, PWID.IPACTwareCatalogueNodeEvents, PWID.IPACTwareControlInformation, PWID.IPACTwareLoadAction, PWID.IPACTwareAction, PWID.IPACTwareDeviceEvents, PWID.IPACTwareUIKernelEvents3

    ''' <summary>
    ''' Passed to clsLanguage in Initialise as the language description file name for this
    ''' component's strings.
    ''' </summary>
    Private Const LANGDESFILE As String = "PWBOLNG"

    ''' <summary>
    ''' Log entries keyed by their descriptor id. Entries are added only while at least one log sink
    ''' is registered, and Clear replaces the whole collection.
    ''' </summary>
    Private m_LogCol As Collection
    ''' <summary>
    ''' Log sinks keyed by descriptor id. The count drives LogActive and the debug state: the first
    ''' add turns logging on and the last remove turns it off.
    ''' </summary>
    Private m_LogCallbackCol As PWUtil3.clsCollection
    ''' <summary>
    ''' IPACTwareLogEvents3 sinks. They only receive OnLogActive notifications and do not count
    ''' toward LogActive.
    ''' </summary>
    Private m_LogCallbackCol3 As PWUtil3.clsCollection
    ''' <summary>
    ''' Error entries keyed by descriptor id. They are filled only while m_ErrorCallbackCol has
    ''' sinks.
    ''' </summary>
    Private m_ErrorCol As Collection
    Private m_ErrorCallbackCol As Collection
    ''' <summary>
    ''' Kernel sinks keyed by descriptor id. Every selection setter iterates this collection, except
    ''' SelectedPlantNode, which uses m_KernelCallbackCol3.
    ''' </summary>
    Private m_KernelCallbackCol As Collection
    Private m_KernelCallbackCol3 As Collection
    ''' <summary>
    ''' Action sinks keyed by descriptor id. The same collection also serves transaction and
    ''' IPACTwareActionEvents2 notifications, and each sink is checked with TypeOf before those
    ''' calls.
    ''' </summary>
    Private m_CallbackCol As Collection
    Private m_SelectedClipboardNode As PWID.IPACTwareProjectNode
    Private m_SelectedProjectNode As PWID.IPACTwareProjectNode
    Private m_SelectedPlantNode As PWID.IPACTwarePlantNode3
    ''' <summary>
    ''' While True, SelectedProjectNode stores a new node without notifying sinks. Clearing it
    ''' revalidates the stored node and sends one notification.
    ''' </summary>
    Private m_SelectedProjectNodeBlocked As Boolean
    Private m_SelectedCatalogueNode As PWID.IPACTwareCatalogueNode
    Private m_Clipboard As PWID.IPACTwareProject
    ''' <summary>
    ''' m_Project, m_Plant and m_Clipboard stay Nothing until Initialise has passed all its checks.
    ''' </summary>
    Private m_Project As PWID.IPACTwareProject
    Private m_Plant As PWID.IPACTwarePlant3
    Private m_Name As String
    Private m_UserRole As PWID.PACTwareEnumUserRole
    ''' <summary>
    ''' m_DOIntCol and m_DOCol are the same object. One gives the concrete type for Add, the other
    ''' the interface view handed out by DeviceObjects.
    ''' </summary>
    Private m_DOIntCol As clsDOCollection
    Private m_DOCol As PWID.IPACTwareDeviceCollection
    ''' <summary>
    ''' m_CatalogueInt and m_Catalogue always hold the same object, because the Catalogue setter
    ''' writes both.
    ''' </summary>
    Private m_CatalogueInt As clsCatalogueNodeCollection
    Private m_Catalogue As PWID.IPACTwareCatalogueNodeCollection
    ''' <summary>
    ''' Set by catalogue node change events. Terminate saves the catalogue when this is True; a
    ''' finished scan and SaveDeviceCatalogue reset it.
    ''' </summary>
    Private m_CatalogueChanged As Boolean
    ''' <summary>
    ''' A 1-based cursor into the device objects during a scan. ScanDeviceCatalogue sets it to 0,
    ''' and each step of ReadNextDeviceCatalogue advances it first.
    ''' </summary>
    Private m_DoColPos As Long
    ''' <summary>
    ''' The device currently asked for catalogue nodes. This object is registered as its event sink
    ''' only while it is current.
    ''' </summary>
    Private m_AktDO As PWID.IPACTwareDevice
    ''' <summary>
    ''' Collects the catalogue nodes reported by the devices during a scan. At the end of the scan
    ''' it becomes the catalogue.
    ''' </summary>
    Private m_CatalogueScan As clsCatalogueNodeCollection
    ''' <summary>
    ''' Load action providers handed to StartAsyncAction when a project is opened.
    ''' </summary>
    Private m_LoadActionCallbackCol As clsAsyncActionProviderCollection
    ''' <summary>
    ''' The invoke id of the pending open. OnStartAsyncAction compares its refid with this value to
    ''' recognise the completion of its own load.
    ''' </summary>
    Private m_LoadActionReference As String
    ''' <summary>
    ''' The answer from the save dialog. 0 cancels the unload, 1 continues without saving, and 2
    ''' saves first.
    ''' </summary>
    Private m_AskChangeState As Integer

    ''' <summary>
    ''' Creates a new GUID invoke id and announces it to every action sink that implements
    ''' IPACTwareTransactionEvents. Returns "" after Dispose has cleared the callback collection.
    ''' Callers pass the same id to DoTransactionEnd.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim varCallback As Object
        Dim i As Integer
        Dim invokeid As String = ""

        If Not m_CallbackCol Is Nothing Then
            invokeid = PWUtil3.clsGuid.GetGuid()
            For i = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(i)
                If TypeOf varCallback Is PWID.IPACTwareTransactionEvents Then
                    CType(varCallback, PWID.IPACTwareTransactionEvents).OnTransactionStart(invokeid)
                End If
            Next
        End If
        Return invokeid
    End Function

    ''' <summary>
    ''' Closes the transaction opened by DoTransactionStart, passing the same invoke id and the
    ''' success flag to each transaction sink.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        Dim varCallback As Object
        Dim i As Integer

        If Not m_CallbackCol Is Nothing Then
            For i = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(i)
                If TypeOf varCallback Is PWID.IPACTwareTransactionEvents Then
                    CType(varCallback, PWID.IPACTwareTransactionEvents).OnTransactionEnd(invokeid, success)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The setter writes both fields, so the interface view returned by IPACTwareKernel.Catalogue
    ''' and the internal typed view never diverge.
    ''' </summary>
    Friend Property Catalogue() As clsCatalogueNodeCollection
        Get
            Catalogue = m_CatalogueInt
        End Get
        Set(ByVal Value As clsCatalogueNodeCollection)
            m_Catalogue = Value
            m_CatalogueInt = Value
        End Set
    End Property

    Friend Property CatalogueChanged() As Boolean
        Get
            CatalogueChanged = m_CatalogueChanged
        End Get
        Set(ByVal Value As Boolean)
            m_CatalogueChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Blocks or unblocks selection notifications while a project is being replaced. On unblock,
    ''' the stored node is kept only if it is still in the project collection. Then every kernel
    ''' sink gets one OnSelectProjectNode call, even when the result is Nothing.
    ''' </summary>
    Friend WriteOnly Property BlockSelectedProjectNode() As Boolean
        Set(ByVal Value As Boolean)
            Dim i As Integer
            Dim sink As PWID.IPACTwareKernelEvents
            Dim plnc As PWID.IPACTwareProjectNodeCollection

            ' Only a change of state has an effect, so a second block request while already
            ' blocked is a no-op, and a single unblock releases it.
            If m_SelectedProjectNodeBlocked <> Value Then
                m_SelectedProjectNodeBlocked = Value
                If Not Value Then
                    plnc = PWBO.Project.Collection
                    For i = 1 To plnc.Count
                        If plnc.Item(i) Is m_SelectedProjectNode Then
                            Exit For
                        End If
                    Next
                    ' After a For loop with no Exit, i ends at Count + 1. For example, if the
                    ' project has 3 nodes and none matches, i is 4, 4 > 3, and the selection is
                    ' cleared.
                    If i > plnc.Count Then m_SelectedProjectNode = Nothing
                    ' Sinks are told the current selection even when it did not change during the
                    ' block, so the views resynchronise after a load.
                    For i = 1 To m_KernelCallbackCol.Count
                        sink = m_KernelCallbackCol.Item(i)
                        sink.OnSelectProjectNode(m_SelectedProjectNode)
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' PrepareUnloadProject resets this to 0 before showing the modal save dialog and reads it
    ''' afterwards. If nothing sets it, the unload is treated as cancelled.
    ''' </summary>
    Friend WriteOnly Property AskChangedState() As Integer
        Set(ByVal Value As Integer)
            m_AskChangeState = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the action sink collection to code outside this class, such as SaveDeviceCatalogue.
    ''' </summary>
    Friend ReadOnly Property ActionCallbackCol() As Collection
        Get
            ActionCallbackCol = m_CallbackCol
        End Get
    End Property

    ''' <summary>
    ''' Returns whether the current project may be dropped. Users whose role is below maintenance
    ''' skip every check and get True. Otherwise the project node windows are closed, the nodes are
    ''' disconnected, and unsaved changes may trigger the save dialog. Any refusal along the way
    ''' returns False and leaves the project loaded.
    ''' </summary>
    Private Function PrepareUnloadProject(ByVal mode As PWID.PACTwareEnumSaveMode) As Object
        Dim wnd As PWID.IPACTwareWindow
        Dim l1 As Long
        Dim result As Boolean
        Dim projectname As String

        result = False
        If PWUA.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE Then
            result = True
            ' Windows are walked from the last to the first, so a window that Unload removes from
            ' the collection does not shift the positions still to be visited.
            For l1 = PWPOWindowCol.Count To 1 Step -1
                wnd = PWPOWindowCol.Item(l1)
                If Not wnd Is Nothing Then
                    If TypeOf wnd.Source Is PWID.IPACTwareProjectNode Then
                        If Not wnd.Unload() Then
                            ' The first window that refuses to unload is named in message 217, and
                            ' the unload stops there.
                            modMessage.ShowMessage(217, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, wnd.Caption)
                            result = False
                            Exit For
                        End If
                    End If
                End If
            Next
            ' Disconnecting runs only after every project window has closed. If it fails, no save
            ' prompt is shown.
            If result Then result = PWBO.Project.DisconnectNode("")
            If result Then
                ' TriggerChange runs before the Changed flags are read, so the check sees the
                ' current state of the project.
                CType(PWBO.Project, clsProject).TriggerChange()
                If PWBO.Project.Changed Or PWBO3.Plant.Changed Then
                    ' Only ID_SAVE_ASK shows the dialog. In any other mode an unsaved project or
                    ' plant is let go without saving.
                    If mode = PWID.PACTwareEnumSaveMode.ID_SAVE_ASK Then
                        m_AskChangeState = 0
                        PWPOUiKernel.ShowModalWindow(Me, PWID.PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, "######SAVEDIALOG#######")
                        Select Case m_AskChangeState
                            Case 0
                                result = False
                            Case 1
                                result = True
                            Case 2
                                ' Maintenance users save with an empty name, and every other user
                                ' saves under the current project name.
                                If PWUA.UserRole = PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE Then
                                    projectname = ""
                                Else
                                    projectname = PWBO.Project.Name
                                End If
                                ' Going through the IPACTwareAction interface makes the save fire
                                ' its own Before and After events and its own transaction.
                                result = CType(Me, PWID.IPACTwareAction).SaveProject(projectname)
                        End Select
                    End If
                End If
            End If
        Else
            result = True
        End If

        ' The plant's nodes go with the project, and the selected one with them.
        If result Then SelectedPlantNode = Nothing
        ' The Boolean is returned as Object. Callers assign it to Boolean, which Option Strict Off
        ' converts implicitly.
        PrepareUnloadProject = result
    End Function

    ''' <summary>
    ''' Lets OnGetCatalogueNodes marshal a scan step onto the GUI thread through BeginInvoke.
    ''' </summary>
    Private Delegate Sub DelegateReadNextDeviceCatalogue(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection, ByVal cancel As Boolean)
    ''' <summary>
    ''' Runs one step of the catalogue scan. It moves to the next device, detaches from the previous
    ''' one and collects the nodes that device reported. Past the last device, or on cancel, it
    ''' finishes the scan. Otherwise it asks the next device, which answers later through
    ''' OnGetCatalogueNodes. With 2 devices, the steps see the cursor at 1, then 2, then 3, and 3
    ''' &gt; 2 ends the scan.
    ''' </summary>
    Private Sub ReadNextDeviceCatalogue(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection, ByVal cancel As Boolean)
        Dim i As Long
        Dim sink As PWID.IPACTwareActionEvents
        Dim nodeskat As PWID.IPACTwareCatalogueNodeCollection
        Dim node As PWID.IPACTwareCatalogueNode
        Dim no As PWUtil3.clsCollection

        Dim l As Long

        Dim s As String


        Try
            Call TraceIn()
            ' The cursor advances before anything else, so the first call, made with the cursor at
            ' 0, targets device 1.
            m_DoColPos = m_DoColPos + 1
            If Not m_AktDO Is Nothing Then m_AktDO.RemoveEventSink(Me)
            m_AktDO = Nothing
            If Not nodes Is Nothing Then
                For i = 1 To nodes.Count
                    node = nodes.Item(i)
                    ' Each scanned node reports to this object, so later edits set
                    ' CatalogueChanged through OnChange.
                    node.AddEventSink(Me)
                    m_CatalogueScan.Add(node)
                Next
            End If

            ' A cancel ends the whole scan at once, and any remaining devices are not asked.
            If (m_DoColPos > PWBOInt.DeviceObjects.Count) Or cancel Then
                'abgleich beendet, catalogue updaten
                nodeskat = PWBOPriv.Catalogue
                ' Snapshots the visibility of the old catalogue, keyed by name concatenated with
                ' device type id, before the catalogue is replaced.
                no = New PWUtil3.clsCollection
                For i = 1 To nodeskat.Count
                    node = nodeskat.Item(i)
                    no.Add(node.Visible, node.Name & node.DeviceTypeid)
                Next
                nodeskat = m_CatalogueScan
                For i = 1 To nodeskat.Count
                    node = nodeskat.Item(i)
                    ' Each new node takes the visibility of the old node with the same name and
                    ' device type id, so a rescan keeps what the user had hidden.
                    node.Visible = CBool(no.Item(node.Name & node.DeviceTypeid, True))
                Next
                'catalogue neu setzen
                PWBOPriv.Catalogue = m_CatalogueScan

                ' Completion is reported to every action sink before the registry markers are
                ' updated and the catalogue is saved.
                For l = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(l), PWID.IPACTwareActionEvents)
                    sink.OnScanDeviceCatalgue(True)
                Next
                ' Resets the registry-changed marker that Initialise tests, so the next start does
                ' not rescan for that reason.
                PWUtil3.clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware Edition 2", "", "REGISTRYCHANGED", 0)

                ' Stores the current modification flag next to this program's settings. Initialise
                ' compares the two values, and equal values skip the rescan.
                s = CStr(PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\FDT\DTMCatalogUpdates", "", "ModificationFlag", ""))
                If s <> "" Then
                    PWUtil3.clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "CatalogueAdministration", "FdtModificationFlag", s)
                End If

                ' The flag is reset after saving, because the scanned nodes may have raised
                ' OnChange while they were being collected.
                m_CatalogueScan.SaveCatalogue()
                PWBOPriv.CatalogueChanged = False
            Else
                ' The device collection is indexed from 1, so the cursor value is used directly as
                ' the index.
                m_AktDO = PWBOInt.DeviceObjects.Item(m_DoColPos)
                m_AktDO.AddEventSink(Me)
                ' A device that refuses the request ends the scan immediately, through a recursive
                ' call with cancel set.
                cancel = Not m_AktDO.GetCatalogueNodes
                If cancel Then ReadNextDeviceCatalogue(Nothing, cancel)
            End If

            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Registers an action sink under its descriptor id. A duplicate id makes Collection.Add throw,
    ''' which yields False and a diagnostic. A sink that does not implement IPACTwareDescriptor
    ''' fails the cast and also returns False. After Dispose, nothing is registered.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareActionEvents) As Boolean Implements PWID.IPACTwareAction.AddEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            If Not m_CallbackCol Is Nothing Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    m_CallbackCol.Add(sink, desc.id)
                    result = True
                Catch exc As Exception
                    result = False
                End Try
                If Not result Then
                    Call ShowData(1, "Eventsink already defined! (" & desc.id & ")")
                End If
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        AddEventSink = result
    End Function

    ''' <summary>
    ''' Removes the action sink with the same descriptor id. An unknown id makes Remove throw, and
    ''' the method returns False.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareActionEvents) As Boolean Implements PWID.IPACTwareAction.RemoveEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            If Not m_CallbackCol Is Nothing Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    m_CallbackCol.Remove(desc.id)
                    result = True
                Catch exc As Exception
                End Try
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        RemoveEventSink = result
    End Function

    ''' <summary>
    ''' Replaces the current project with an empty one named name. The steps run in order: notify
    ''' the Before sinks, unload the current project, open a transaction, remove the project nodes
    ''' and then the plant nodes, and clear both change flags. OnNewProject reaches every sink with
    ''' the result, including when the unload was declined.
    ''' </summary>
    Public Function NewProject(ByVal name As String, ByVal mode As PWID.PACTwareEnumSaveMode) As Boolean Implements PWID.IPACTwareAction.NewProject
        Dim result As Boolean
        Dim sink As PWID.IPACTwareActionEvents
        Dim i As Long
        Dim prj As clsProject
        Dim varCallback As Object
        Dim invokeid As String

        Try
            Call TraceIn()
            For i = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(i)
                If TypeOf varCallback Is PWID.IPACTwareActionEvents2 Then
                    CType(varCallback, PWID.IPACTwareActionEvents2).BeforeNewProject()
                End If
            Next
            ' If the unload is declined, no transaction is opened and the project stays as it was.
            result = PrepareUnloadProject(mode)
            If result Then
                invokeid = DoTransactionStart()
                ' RemoveAllNodes is called only when there are nodes. An empty project counts as
                ' success.
                If PWBO.Project.Collection.Count > 0 Then
                    prj = CType(PWBO.Project, clsProject)
                    result = prj.RemoveAllNodes
                Else
                    result = True
                End If
                If result Then
                    ' The plant is cleared only after the project nodes have been removed
                    ' successfully.
                    If PWBO3.Plant.Collection.Count > 0 Then
                        result = CType(PWBO3.Plant, clsPlant).RemoveAllNodes
                    End If
                End If

                If result Then
                    ' Resynchronises the debug state with the current log sinks for the fresh
                    ' project.
                    Call modDebug.SetDebugState(CType(PWBO, PWID.IPACTwareLog3).LogActive)
                    prj = CType(PWBO.Project, clsProject)
                    prj.ProjectName = name
                    ' Both change flags are cleared, so the empty new project does not trigger the
                    ' save prompt on the next unload.
                    prj.SetChangeFlag(False)
                    prj = Nothing
                    CType(PWBO3.Plant, clsPlant).SetChangeFlag(False)
                End If

                ' The transaction is closed with True. The actual outcome reaches sinks through
                ' OnNewProject.
                Call DoTransactionEnd(invokeid, True)

            End If

            For i = 1 To m_CallbackCol.Count
                sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareActionEvents)
                sink.OnNewProject(result)
            Next
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        NewProject = result
    End Function

    ''' <summary>
    ''' Opens a project in two phases. The transaction and the selection block start before the
    ''' unload. If LoadData succeeds, an asynchronous action is started, and OnStartAsyncAction
    ''' later fires OnOpenProject, releases the block and ends the transaction. On any failure here,
    ''' the same cleanup runs synchronously instead.
    ''' </summary>
    Public Function OpenProject(ByVal name As String, ByVal mode As PWID.PACTwareEnumSaveMode) As Boolean Implements PWID.IPACTwareAction.OpenProject
        Dim result As Boolean
        Dim sink As PWID.IPACTwareActionEvents
        Dim i As Integer
        Dim varCallback As Object
        Dim invokeid As String
        Dim prj As clsProject
        Dim caption As String

        Try
            Call TraceIn()
            For i = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(i)
                If TypeOf varCallback Is PWID.IPACTwareActionEvents2 Then
                    CType(varCallback, PWID.IPACTwareActionEvents2).BeforeOpenProject()
                End If
            Next
            invokeid = DoTransactionStart()
            ' Blocks selection events, so node changes during the unload and the load reach sinks
            ' only once, when the block is released.
            PWBOPriv.BlockSelectedProjectNode = True
            result = PrepareUnloadProject(mode)
            If result Then
                result = PWDBInt.LoadData(name)
                If result Then
                    ' The invoke id also serves as the reference of the async action, so the
                    ' completion handler can end the matching transaction.
                    m_LoadActionReference = invokeid
                    caption = MainLanguage.GetString("clsPWBO", "LoadActionTitle", "Lade Projekt")
                    ' If StartAsyncAction returns True, the open is still pending when this method
                    ' returns. The caller gets True before the project is ready.
                    result = CType(PWPOUiKernel, PWID.IPACTwareUIKernel3).StartAsyncAction(m_LoadActionReference, caption, m_LoadActionCallbackCol)
                End If
                If Not result Then
                    ' On failure the project name is cleared, so the failed file name is not kept.
                    prj = CType(PWBO.Project, clsProject)
                    prj.ProjectName = ""
                    prj = Nothing
                End If
            End If

            ' This block runs only when the async phase never started. Otherwise
            ' OnStartAsyncAction does this cleanup.
            If Not result Then
                PWBOPriv.BlockSelectedProjectNode = False
                Call DoTransactionEnd(invokeid, True)
                For i = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareActionEvents)
                    sink.OnOpenProject(result)
                Next
            End If

            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
            ' An exception still releases the selection block, so later selection changes are not
            ' silenced.
            PWBOPriv.BlockSelectedProjectNode = False
        End Try

        OpenProject = result
    End Function

    ''' <summary>
    ''' Saves through the database under name, inside a transaction. OnSaveProject goes only to
    ''' sinks when the save succeeded, while OnSaveProject2 reaches every IPACTwareActionEvents2
    ''' sink with the result.
    ''' </summary>
    Public Function SaveProject(ByVal name As String) As Boolean Implements PWID.IPACTwareAction.SaveProject
        Dim result As Boolean
        Dim sink As PWID.IPACTwareActionEvents
        Dim i As Long
        Dim varCallback As Object
        Dim invokeid As String

        Try
            Call TraceIn()
            For i = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(i)
                If TypeOf varCallback Is PWID.IPACTwareActionEvents2 Then
                    CType(varCallback, PWID.IPACTwareActionEvents2).BeforeSaveProject()
                End If
            Next

            invokeid = DoTransactionStart()
            result = PWDBInt.SaveData(name)

            Call DoTransactionEnd(invokeid, True)

            If result Then
                For i = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareActionEvents)
                    sink.OnSaveProject()
                Next
            End If
            For i = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(i)
                If TypeOf varCallback Is PWID.IPACTwareActionEvents2 Then
                    CType(varCallback, PWID.IPACTwareActionEvents2).OnSaveProject2(result)
                End If
            Next
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        SaveProject = result
    End Function

    ''' <summary>
    ''' Starts a rescan of the device catalogue after three checks. The catalogue file must be
    ''' writable, the project must have no nodes, and every action sink must accept the scan. True
    ''' means the scan has started, not finished; the result arrives through OnScanDeviceCatalgue. A
    ''' failed check reports False to every sink.
    ''' </summary>
    Public Function ScanDeviceCatalogue() As Boolean Implements PWID.IPACTwareAction.ScanDeviceCatalogue
        Dim result As Boolean
        Dim file As Integer
        Dim s As Integer
        Dim sink As PWID.IPACTwareActionEvents
        Dim varCallback As Object

        Try
            Call TraceIn()
            For s = 1 To m_CallbackCol.Count
                varCallback = m_CallbackCol.Item(s)
                If TypeOf varCallback Is PWID.IPACTwareActionEvents2 Then
                    CType(varCallback, PWID.IPACTwareActionEvents2).BeforeScanDeviceCatalogue()
                End If
            Next

            result = True

            ' Opening in Append mode and closing again tests write access to the catalogue file
            ' without changing it, and creates the file if it is missing.
            file = FreeFile()
            Try
                FileOpen(file, PACTware.Path & "PACTWARE.CAT", OpenMode.Append, OpenAccess.ReadWrite)
                FileClose(file)
            Catch exc As Exception
                result = False
            End Try
            If Not result Then
                modMessage.ShowMessage(216, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
            End If
            If result Then
                If Not PWBO.Project Is Nothing Then
                    ' Message 212 refuses the scan while the project holds nodes. During
                    ' Initialise, m_Project is still Nothing, so this check is skipped there.
                    If PWBO.Project.Collection.Count > 0 Then
                        modMessage.ShowMessage(212, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                        result = False
                    End If
                End If
            End If

            If result Then
                ' There is no early exit, so every sink is asked even after one has vetoed, and
                ' any single False blocks the scan.
                For s = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(s), PWID.IPACTwareActionEvents)
                    If Not sink.ScanDeviceCatalogueValid Then
                        result = False
                    End If
                Next
            End If

            If result Then
                ' A fresh node collection and a cursor of 0 make the first step target device 1.
                m_CatalogueScan = New clsCatalogueNodeCollection
                m_DoColPos = 0

                ReadNextDeviceCatalogue(Nothing, False)
            Else
                For s = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(s), PWID.IPACTwareActionEvents)
                    sink.OnScanDeviceCatalgue(False)
                Next
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try


        ScanDeviceCatalogue = result
    End Function

    ''' <summary>
    ''' Maps the type info strings that this object passes to ShowModalWindow to the prog ids of the
    ''' window controls. Any other type or type info returns "".
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        Dim progid As String = ""
        Try
            Call modDebug.TraceIn()
            Select Case typ
                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW
                    Select Case typinfo
                        Case "######SAVEDIALOG#######"
                            progid = "ctrlChanged"
                        Case "######PROGRESSDIALOG#######"
                            progid = "ctrlProgress"
                    End Select
            End Select
            Call modDebug.TraceOut()
        Catch exc As Exception
            Call modDebug.ShowExeption(exc)
        End Try

        GetUserInterfaceProgId = progid
    End Function

    ''' <summary>
    ''' A fixed id that identifies this object wherever a descriptor id is needed.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            IPACTwareDescriptor_id = "{48A2E6A0-2924-4231-A03F-1B170560BD1C}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            IPACTwareDescriptor_typ = PWID.PACTwareEnumObjectTyp.ID_PWBO
        End Get
    End Property

    ''' <summary>
    ''' A device's reply during a scan. The next step is posted to the GUI thread through
    ''' BeginInvoke. Only when BeginInvoke returns Nothing does the step run inline on the calling
    ''' thread.
    ''' </summary>
    Public Sub OnGetCatalogueNodes(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection) Implements PWID.IPACTwareDeviceEvents.OnGetCatalogueNodes
        Try
            Call TraceIn()
            If PWPOGuiInvoke.BeginInvoke(New DelegateReadNextDeviceCatalogue(AddressOf ReadNextDeviceCatalogue), New Object() {nodes, False}) Is Nothing Then
                ReadNextDeviceCatalogue(nodes, False)
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Sub

    ''' <summary>
    ''' OnCreateNode, OnDeleteNode and OnMoveNode are required by IPACTwareDeviceEvents, but this
    ''' object takes no action on them.
    ''' </summary>
    Public Sub OnCreateNode(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareDeviceEvents.OnCreateNode
    End Sub

    Public Sub OnDeleteNode(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareDeviceEvents.OnDeleteNode
    End Sub

    Public Sub OnMoveNode(ByVal node As PWID.IPACTwareProjectNode, ByVal newparentnode As PWID.IPACTwareProjectNode, ByVal oldparentnode As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareDeviceEvents.OnMoveNode
    End Sub

    ''' <summary>
    ''' Registers a log sink. clsCollection.Add reports success as a Boolean, and an exception
    ''' counts as failure. Only the change from 0 to 1 sinks turns on the debug state and tells the
    ''' log3 sinks that logging is active. Adding a second sink changes nothing.
    ''' </summary>
    Public Function IPACTwareLog_AddEventSink(ByVal sink As PWID.IPACTwareLogEvents) As Boolean Implements PWID.IPACTwareLog.AddEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor
        Dim i As Integer
        Dim logevents3 As PWID.IPACTwareLogEvents3

        Try
            Call TraceIn()
            result = False
            If Not m_LogCallbackCol Is Nothing Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    result = m_LogCallbackCol.Add(sink, desc.id)
                Catch exc As Exception
                End Try
                If result Then
                    If m_LogCallbackCol.Count = 1 Then
                        Call modDebug.SetDebugState(True)
                        For i = 1 To m_LogCallbackCol3.Count
                            logevents3 = CType(m_LogCallbackCol3.Item(i), PWID.IPACTwareLogEvents3)
                            If Not logevents3 Is Nothing Then logevents3.OnLogActive(True)
                        Next
                    End If
                Else
                    Call ShowData(1, "Eventsink already defined! (" & desc.id & ")")
                End If
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        IPACTwareLog_AddEventSink = result
    End Function

    ''' <summary>
    ''' Removes a log sink. Only when the last one goes, leaving 0 sinks, is the debug state turned
    ''' off and the log3 sinks told that logging is inactive.
    ''' </summary>
    Public Function IPACTwareLog_RemoveEventSink(ByVal sink As PWID.IPACTwareLogEvents) As Boolean Implements PWID.IPACTwareLog.RemoveEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor
        Dim i As Integer
        Dim logevents3 As PWID.IPACTwareLogEvents3

        Try
            Call TraceIn()
            result = False
            If Not m_LogCallbackCol Is Nothing Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    result = m_LogCallbackCol.Remove(desc.id)
                Catch exc As Exception
                End Try
                If result Then
                    If m_LogCallbackCol.Count = 0 Then
                        Call modDebug.SetDebugState(False)
                        For i = 1 To m_LogCallbackCol3.Count
                            logevents3 = CType(m_LogCallbackCol3.Item(i), PWID.IPACTwareLogEvents3)
                            If Not logevents3 Is Nothing Then logevents3.OnLogActive(False)
                        Next
                    End If
                End If
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        IPACTwareLog_RemoveEventSink = result
    End Function

    ''' <summary>
    ''' Forwards to the IPACTwareLog3 overload with no destination descriptor.
    ''' </summary>
    Public Sub Add(ByVal src As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumLogTyp, ByVal desc As String) Implements PWID.IPACTwareLog.Add
        Call Add(src, Nothing, typ, desc)
    End Sub

    ''' <summary>
    ''' Drops every stored entry by replacing the collection, then notifies each log sink through
    ''' OnClear.
    ''' </summary>
    Public Sub Clear() Implements PWID.IPACTwareLog.Clear
        Dim i As Integer
        Dim logevents As PWID.IPACTwareLogEvents

        m_LogCol = New Collection
        For i = 1 To m_LogCallbackCol.Count
            logevents = CType(m_LogCallbackCol.Item(i), PWID.IPACTwareLogEvents)
            If Not logevents Is Nothing Then logevents.OnClear()
        Next
    End Sub

    Public ReadOnly Property LogCount() As Integer Implements PWID.IPACTwareLog.LogCount
        Get
            LogCount = m_LogCol.Count
        End Get
    End Property

    ''' <summary>
    ''' The id can be a key or a 1-based index, since Collection.Item accepts both. An unknown id
    ''' returns Nothing.
    ''' </summary>
    Private ReadOnly Property IPACTwareLog_Item(ByVal id As Object) As PWID.IPACTwareLogDescriptor Implements PWID.IPACTwareLog.LogItem
        Get
            Try
                IPACTwareLog_Item = CType(m_LogCol.Item(id), PWID.IPACTwareLogDescriptor)
            Catch exc As Exception
                IPACTwareLog_Item = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Records an entry only while a log sink exists, so nothing is kept while logging is inactive.
    ''' Sinks receive just the new descriptor id and fetch the entry through LogItem.
    ''' </summary>
    Public Sub Add(ByVal src As PWID.IPACTwareDescriptor, ByVal dest As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumLogTyp, ByVal desc As String) Implements PWID.IPACTwareLog3.Add
        Dim i As Integer
        Dim id As String
        Dim clsDesc As clsLogDescriptor
        Dim callback As PWID.IPACTwareLogEvents

        If m_LogCallbackCol.Count = 0 Then Exit Sub

        clsDesc = New clsLogDescriptor
        clsDesc.Init(src, dest, desc, typ)
        id = CType(clsDesc, PWID.IPACTwareDescriptor).id
        m_LogCol.Add(clsDesc, id)
        For i = 1 To m_LogCallbackCol.Count
            callback = CType(m_LogCallbackCol.Item(i), PWID.IPACTwareLogEvents)
            If Not callback Is Nothing Then callback.OnAdd(id)
        Next
    End Sub

    ''' <summary>
    ''' Registers a sink for log-activity notifications. These sinks do not count toward LogActive.
    ''' </summary>
    Public Function AddEventSink3(ByVal sink As PWID.IPACTwareLogEvents3) As Boolean Implements PWID.IPACTwareLog3.AddEventSink3
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            If Not m_LogCallbackCol3 Is Nothing Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    result = m_LogCallbackCol3.Add(sink, desc.id)
                Catch exc As Exception
                End Try

                If Not result Then
                    Call ShowData(1, "Eventsink already defined! (" & desc.id & ")")
                End If
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        AddEventSink3 = result
    End Function

    ''' <summary>
    ''' Removes the sink with the same descriptor id. An unknown id returns False.
    ''' </summary>
    Public Function RemoveEventSink3(ByVal sink As PWID.IPACTwareLogEvents3) As Boolean Implements PWID.IPACTwareLog3.RemoveEventSink3
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            If Not m_LogCallbackCol3 Is Nothing Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    result = m_LogCallbackCol3.Remove(desc.id)
                Catch exc As Exception
                End Try
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        RemoveEventSink3 = result
    End Function

    ''' <summary>
    ''' True exactly when at least one IPACTwareLogEvents sink is registered. After Dispose it is
    ''' False.
    ''' </summary>
    Public ReadOnly Property LogActive() As Boolean Implements PWID.IPACTwareLog3.LogActive
        Get
            Dim result As Boolean = False
            If Not m_LogCallbackCol Is Nothing Then
                result = m_LogCallbackCol.Count > 0
            End If

            LogActive = result
        End Get
    End Property

    ''' <summary>
    ''' Registers a kernel sink under its descriptor id. Registering a duplicate id returns False
    ''' and writes a diagnostic.
    ''' </summary>
    Public Function IPACTwareKernel_AddEventSink(ByVal sink As PWID.IPACTwareKernelEvents) As Boolean Implements PWID.IPACTwareKernel.AddEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            desc = CType(sink, PWID.IPACTwareDescriptor)
            Try
                m_KernelCallbackCol.Add(sink, desc.id)
                result = True
            Catch exc As Exception
                result = False
            End Try
            If Not result Then
                Call ShowData(1, "Eventsink already defined! (" & desc.id & ")")
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try


        IPACTwareKernel_AddEventSink = result
    End Function

    Public Function IPACTwareKernel_RemoveEventSink(ByVal sink As PWID.IPACTwareKernelEvents) As Boolean Implements PWID.IPACTwareKernel.RemoveEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        result = True
        Try
            Call TraceIn()
            desc = CType(sink, PWID.IPACTwareDescriptor)
            Try
                m_KernelCallbackCol.Remove(desc.id)
                result = True
            Catch exc As Exception
            End Try
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try


        IPACTwareKernel_RemoveEventSink = result
    End Function

    ''' <summary>
    ''' A reference equal to the current one is ignored, so sinks hear only real changes. Each
    ''' kernel sink receives the new node, which may be Nothing.
    ''' </summary>
    Public Property SelectedCatalogueNode() As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareKernel.SelectedCatalogueNode
        Get
            SelectedCatalogueNode = m_SelectedCatalogueNode
        End Get
        Set(ByVal Value As PWID.IPACTwareCatalogueNode)
            Dim i As Integer
            Dim sink As PWID.IPACTwareKernelEvents
            If m_SelectedCatalogueNode Is Value Then Exit Property
            m_SelectedCatalogueNode = Value
            For i = 1 To m_KernelCallbackCol.Count
                sink = CType(m_KernelCallbackCol.Item(i), PWID.IPACTwareKernelEvents)
                sink.OnSelectCatalogueNode(Value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' While blocked, the node is only stored. BlockSelectedProjectNode reports it to the sinks
    ''' once the block is released.
    ''' </summary>
    Public Property SelectedProjectNode() As PWID.IPACTwareProjectNode Implements PWID.IPACTwareKernel.SelectedProjectNode
        Get
            SelectedProjectNode = m_SelectedProjectNode
        End Get
        Set(ByVal Value As PWID.IPACTwareProjectNode)
            Dim i As Integer
            Dim sink As PWID.IPACTwareKernelEvents
            If m_SelectedProjectNode Is Value Then Exit Property
            m_SelectedProjectNode = Value
            If Not m_SelectedProjectNodeBlocked Then
                For i = 1 To m_KernelCallbackCol.Count
                    sink = CType(m_KernelCallbackCol.Item(i), PWID.IPACTwareKernelEvents)
                    sink.OnSelectProjectNode(Value)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the other selection setters: identical references are ignored, and every
    ''' kernel sink is notified of a change.
    ''' </summary>
    Public Property SelectedClipboardNode() As PWID.IPACTwareProjectNode Implements PWID.IPACTwareKernel.SelectedClipboardNode
        Get
            SelectedClipboardNode = m_SelectedClipboardNode
        End Get
        Set(ByVal Value As PWID.IPACTwareProjectNode)
            Dim i As Integer
            Dim sink As PWID.IPACTwareKernelEvents
            If m_SelectedClipboardNode Is Value Then Exit Property
            m_SelectedClipboardNode = Value
            For i = 1 To m_KernelCallbackCol.Count
                sink = CType(m_KernelCallbackCol.Item(i), PWID.IPACTwareKernelEvents)
                sink.OnSelectClipboardNode(Value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the interface view that the Catalogue setter keeps in step with the internal
    ''' collection.
    ''' </summary>
    Public Function IPACTwareKernel_Catalogue() As PWID.IPACTwareCatalogueNodeCollection Implements PWID.IPACTwareKernel.Catalogue
        Try
            Call TraceIn()
            IPACTwareKernel_Catalogue = m_Catalogue
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    Public Function Clipboard() As PWID.IPACTwareProject Implements PWID.IPACTwareKernel.Clipboard
        Try
            Call TraceIn()
            Clipboard = m_Clipboard
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    Public Function Database() As PWID.IPACTwareDatabase Implements PWID.IPACTwareKernel.Database
        Try
            Call TraceIn()
            Database = PWDB
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    Public Function GetLastError(ByRef errornum As Integer, ByRef errordesc As String) As Boolean Implements PWID.IPACTwareKernel.GetLastError
        Try
            Call TraceIn()
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    ''' <summary>
    ''' m_Project remains Nothing until Initialise has completed.
    ''' </summary>
    Public Function Project() As PWID.IPACTwareProject Implements PWID.IPACTwareKernel.Project
        Try
            Call TraceIn()
            Project = m_Project
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function


    Public Function UserInterface() As PWID.IPACTwareUIKernel Implements PWID.IPACTwareKernel.UserInterface
        Try
            Call TraceIn()
            ' Returns the UI kernel reference stored in Initialise.
            UserInterface = PWPOUiKernel
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    Public Function UserAuthentication() As PWID.IPACTwareUserAuthentication Implements PWID.IPACTwareKernel.UserAuthentication
        Try
            Call TraceIn()
            UserAuthentication = PWUA
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    Public ReadOnly Property UserName() As String Implements PWID.IPACTwareKernel.UserName
        Get
            UserName = PWUA.UserName
        End Get
    End Property

    ''' <summary>
    ''' The role returned by the login in Initialise. PrepareUnloadProject reads the current role
    ''' from PWUA instead.
    ''' </summary>
    Public ReadOnly Property UserRole() As PWID.PACTwareEnumUserRole Implements PWID.IPACTwareKernel.UserRole
        Get
            UserRole = m_UserRole
        End Get
    End Property

    Public ReadOnly Property Language() As Integer Implements PWID.IPACTwareKernel.Language
        Get
            Language = MainLanguage.SelectedLCID
        End Get
    End Property

    ''' <summary>
    ''' Registers a sink for plant-node selection events under its descriptor id.
    ''' </summary>
    Public Function IPACTwareKernel3_AddEventSink3(ByVal sink As PWID.IPACTwareKernelEvents3) As Boolean Implements PWID.IPACTwareKernel3.AddEventSink3
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            desc = CType(sink, PWID.IPACTwareDescriptor)
            Try
                m_KernelCallbackCol3.Add(sink, desc.id)
                result = True
            Catch exc As Exception
                result = False
            End Try
            If Not result Then
                Call ShowData(1, "Eventsink already defined! (" & desc.id & ")")
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try


        IPACTwareKernel3_AddEventSink3 = result

    End Function

    Public ReadOnly Property Plant() As PWID.IPACTwarePlant3 Implements PWID.IPACTwareKernel3.Plant
        Get
            Plant = m_Plant
        End Get
    End Property

    Public Function IPACTwareKernel3_RemoveEventSink3(ByVal sink As PWID.IPACTwareKernelEvents3) As Boolean Implements PWID.IPACTwareKernel3.RemoveEventSink3
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        result = True
        Try
            Call TraceIn()
            desc = CType(sink, PWID.IPACTwareDescriptor)
            Try
                m_KernelCallbackCol3.Remove(desc.id)
                result = True
            Catch exc As Exception
            End Try
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try


        IPACTwareKernel3_RemoveEventSink3 = result
    End Function

    ''' <summary>
    ''' Notifies only the IPACTwareKernelEvents3 sinks. PrepareUnloadProject clears the selection
    ''' when a project is dropped.
    ''' </summary>
    Public Property SelectedPlantNode() As PWID.IPACTwarePlantNode3 Implements PWID.IPACTwareKernel3.SelectedPlantNode
        Get
            SelectedPlantNode = m_SelectedPlantNode
        End Get
        Set(ByVal Value As PWID.IPACTwarePlantNode3)
            Dim i As Integer
            Dim sink As PWID.IPACTwareKernelEvents3
            If m_SelectedPlantNode Is Value Then Exit Property
            m_SelectedPlantNode = Value
            For i = 1 To m_KernelCallbackCol3.Count
                sink = CType(m_KernelCallbackCol3.Item(i), PWID.IPACTwareKernelEvents3)
                sink.OnSelectPlantNode(Value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the devices loaded in Initialise. The scan cursor indexes into this collection.
    ''' </summary>
    Public Function DeviceObjects() As PWID.IPACTwareDeviceCollection Implements PWID.IPACTwareKernelInt.DeviceObjects
        Try
            Call TraceIn()
            DeviceObjects = m_DOCol
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Function

    ''' <summary>
    ''' Brings the kernel up in order: language, UI kernel references, database, user
    ''' authentication, login, device objects, catalogue, then project objects. A failure in any of
    ''' the first steps exits with False before the project, plant and clipboard exist. A role of 0
    ''' from the login also aborts.
    ''' </summary>
    Public Function Initialise(ByVal kernel As PWID.IPACTwareUIKernel) As Boolean Implements PWID.IPACTwareKernelInt.Initialise
        Dim result As Boolean
        Dim DOName As Collection
        Dim scan As Boolean
        Dim i As Integer
        Dim device As PWID.IPACTwareDevice
        Dim deviceint As PWID.IPACTwareDeviceInt
        Dim direg As String

        result = False
        Try
            Call TraceIn()
            PACTware = New PWUtil3.clsPACTware
            MainLanguage = New PWUtil3.clsLanguage(PACTware, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", 1031)
            MainLanguage.SetLanguageLcid(kernel.Language, False)
            PWPOUiKernel = kernel
            PWPOGuiInvoke = CType(kernel, PWID.IPACTwareGUIThreadInvoker)
            PWPOWindowCol = CType(kernel, PWID.IPACTwareWindowCollection)
            PWDB = CType(modAssemby.LoadObject("PWDB", "PWID.IPACTwareDatabase"), PWID.IPACTwareDatabase)
            If PWDB Is Nothing Then Exit Function
            PWDBInt = CType(PWDB, PWID.IPACTwareDatabaseInt)
            ' The database is initialised with this kernel, so it can call back through PWBO.
            If Not PWDBInt.Initialise(PWBO) Then Exit Function
            PWUA = CType(modAssemby.LoadObject("PWUA", "PWID.IPACTwareUserAuthentication"), PWID.IPACTwareUserAuthentication)
            If PWUA Is Nothing Then Exit Function
            If Not PWUA.Initialise(PWBO) Then Exit Function
            m_Name = ""
            m_UserRole = PWUA.Login(m_Name, "", "")
            If m_UserRole = 0 Then Exit Function
            ' Each registry section under the device key names one device object to load. If there
            ' are none, message 208 is shown, but start-up continues.
            DOName = PWUtil3.clsRegistry.EnumerateSections(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware\PACTware 3.5\\PWDO")
            If DOName Is Nothing Then DOName = New Collection
            If DOName.Count = 0 Then
                modMessage.ShowMessage(208, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
            End If
            For i = 1 To DOName.Count
                device = CType(modAssemby.LoadObject(CStr("PWDO\" + DOName.Item(i)), "PWID.IPACTwareDevice"), PWID.IPACTwareDevice)
                deviceint = CType(device, PWID.IPACTwareDeviceInt)
                ' Devices that fail to load are skipped silently. Only loaded ones are initialised
                ' with this kernel and added to the collection.
                If Not device Is Nothing Then
                    deviceint.Initialise(Me)
                    m_DOIntCol.Add(device)
                End If
            Next
            ' A fresh catalogue replaces the one from the constructor before it is loaded from
            ' file.
            Catalogue = New clsCatalogueNodeCollection
            scan = False
            If Not scan Then
                ' The checks for a rescan run in order, and the first hit wins: the modification
                ' flag differs from the stored copy, the catalogue file is missing or fails to
                ' load, the command line has /INITDB in any letter case, or the registry-changed
                ' marker is 1.
                direg = CStr(PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\FDT\DTMCatalogUpdates", "", "ModificationFlag", ""))
                If direg <> "" Then
                    If direg <> PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "CatalogueAdministration", "FdtModificationFlag", "") Then
                        scan = True
                    End If
                End If
            End If
            If Not scan Then
                If PWUtil3.clsFile.FileExist(PACTware.Path & "PACTWARE.CAT") Then
                    Try
                        scan = Not m_CatalogueInt.LoadCatalogue
                    Catch exc As Exception
                        scan = True
                    End Try
                Else
                    scan = True
                End If
            End If
            If Not scan Then
                If InStr(UCase(Command()), "/INITDB") > 0 Then
                    scan = True
                ElseIf PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware Edition 2", "", "REGISTRYCHANGED", 0) = 1 Then
                    scan = True
                End If
            End If
            If scan Then
                ' The scan starts before m_Project is created, which lets it pass the
                ' empty-project check in ScanDeviceCatalogue.
                PWBOAction.ScanDeviceCatalogue()
            End If
            m_Plant = New clsPlant
            m_Project = New clsProject
            m_Clipboard = New clsProjectClipboard
            ' Aligns the debug state with whether log sinks were already registered before the end
            ' of Initialise.
            Call modDebug.SetDebugState(CType(Me, PWID.IPACTwareLog3).LogActive)
            ' Subscribes to UI kernel events, so that OnStartAsyncAction can complete a pending
            ' open.
            CType(PWPOUiKernel, PWID.IPACTwareUIKernel3).AddEventSink3(Me)
            result = True
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        Initialise = result
    End Function

    ''' <summary>
    ''' Saves the catalogue if it changed, then shuts down user authentication and each device.
    ''' Errors from those calls are swallowed, so one failing device does not stop the others.
    ''' </summary>
    Public Sub Terminate() Implements PWID.IPACTwareKernelInt.Terminate
        Dim i As Integer
        Dim device As PWID.IPACTwareDevice
        Dim deviceint As PWID.IPACTwareDeviceInt

        Try
            Call TraceIn()
            If m_CatalogueChanged Then
                m_CatalogueInt.SaveCatalogue()
            End If
            PWPOUiKernel = Nothing
            PWPOWindowCol = Nothing
            If Not PWUA Is Nothing Then
                Try
                    PWUA.Terminate()
                Catch ex As Exception
                End Try
                PWUA = Nothing
            End If
            For i = 1 To m_DOCol.Count
                device = m_DOCol.Item(i)
                deviceint = CType(device, PWID.IPACTwareDeviceInt)
                Try
                    deviceint.Terminate()
                Catch ex As Exception
                End Try
            Next
            PACTware = Nothing
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only when the value differs from the current language. It then passes the change to
    ''' authentication, the database, each device and each catalogue node. Devices receive the
    ''' language object's selected LCID after the switch, while the other parts get the value passed
    ''' in.
    ''' </summary>
    Private WriteOnly Property IPACTwareKernelInt_Language() As Integer Implements PWID.IPACTwareKernelInt.Language
        Set(ByVal Value As Integer)
            Dim i As Integer
            Dim dev As PWID.IPACTwareDevice
            Dim nodes As PWID.IPACTwareCatalogueNodeCollection
            Dim pwn As PWID.IPACTwareCatalogueNode
            If Value <> MainLanguage.SelectedLCID Then
                MainLanguage.SetLanguageLcid(Value, False)
                PWUA.Language = Value
                PWDBInt.Language = Value
                For i = 1 To m_DOCol.Count
                    dev = m_DOCol.Item(i)
                    dev.Language = MainLanguage.SelectedLCID
                Next
                nodes = PWBO.Catalogue()
                For i = 1 To nodes.Count
                    pwn = nodes.Item(i)
                    pwn.Language = Value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Announces the catalogue as complete to every action sink before saving it, then clears
    ''' CatalogueChanged so Terminate does not save it again.
    ''' </summary>
    Public Function SaveDeviceCatalogue() As Boolean Implements PWID.IPACTwareKernelInt.SaveDeviceCatalogue
        Dim result As Boolean
        Dim varCollection As Collection
        Dim varCallback As PWID.IPACTwareActionEvents
        Dim i As Integer

        Try
            Call TraceIn()
            varCollection = ActionCallbackCol
            For i = 1 To varCollection.Count
                varCallback = CType(varCollection.Item(i), PWID.IPACTwareActionEvents)
                varCallback.OnScanDeviceCatalgue(True)
            Next

            CType(PWBO.Catalogue, clsCatalogueNodeCollection).SaveCatalogue()
            PWBOPriv.CatalogueChanged = False

            result = True
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        SaveDeviceCatalogue = result
    End Function

    ''' <summary>
    ''' Forwards the acknowledgement to each error sink. The stored errors are left in place.
    ''' </summary>
    Public Sub Acknowledge() Implements PWID.IPACTwareErrorHandler.Acknowledge
        Dim i As Integer
        Dim sink As PWID.IPACTwareErrorhandlerEvents

        For i = 1 To m_ErrorCallbackCol.Count
            sink = CType(m_ErrorCallbackCol.Item(i), PWID.IPACTwareErrorhandlerEvents)
            If Not sink Is Nothing Then sink.OnAcknowledge()
        Next
    End Sub

    ''' <summary>
    ''' Records an error only while an error sink exists. Sinks receive the new descriptor id and
    ''' can fetch the entry through ErrorItem.
    ''' </summary>
    Public Sub Add(ByVal src As PWID.IPACTwareDescriptor, ByVal desc As String) Implements PWID.IPACTwareErrorHandler.Add
        Dim i As Integer
        Dim sink As PWID.IPACTwareErrorhandlerEvents
        Dim clsDesc As clsErrorDescriptor

        If m_ErrorCallbackCol.Count = 0 Then Exit Sub

        clsDesc = New clsErrorDescriptor(src, desc)
        m_ErrorCol.Add(clsDesc, clsDesc.IPACTwareDescriptor_id)
        For i = 1 To m_ErrorCallbackCol.Count
            sink = CType(m_ErrorCallbackCol.Item(i), PWID.IPACTwareErrorhandlerEvents)
            If Not sink Is Nothing Then sink.OnAdd(clsDesc.IPACTwareDescriptor_id)
        Next
    End Sub

    ''' <summary>
    ''' Registers an error sink under its descriptor id. A duplicate id returns False and writes a
    ''' diagnostic.
    ''' </summary>
    Public Function IPACTwareErrorHandler_AddEventSink(ByVal sink As IPACTwareErrorhandlerEvents) As Boolean Implements IPACTwareErrorHandler.AddEventSink
        Dim result As Boolean
        Dim desc As PWID.IPACTwareDescriptor

        Try
            Call TraceIn()
            result = False
            desc = CType(sink, PWID.IPACTwareDescriptor)
            Try
                m_ErrorCallbackCol.Add(sink, desc.id)
                result = True
            Catch exc As Exception
                result = False
            End Try
            If Not result Then
                Call ShowData(1, "Eventsink already defined! (" & desc.id & ")")
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try


        IPACTwareErrorHandler_AddEventSink = result
    End Function

    ''' <summary>
    ''' Drops all stored errors by replacing the collection, then notifies each error sink through
    ''' OnClear.
    ''' </summary>
    Public Sub IPACTwareErrorHandler_Clear() Implements IPACTwareErrorHandler.Clear
        Dim i As Integer
        Dim sink As PWID.IPACTwareErrorhandlerEvents

        m_ErrorCol = New Collection

        For i = 1 To m_ErrorCallbackCol.Count
            sink = CType(m_ErrorCallbackCol.Item(i), PWID.IPACTwareErrorhandlerEvents)
            If Not sink Is Nothing Then sink.OnClear()
        Next
    End Sub

    Public ReadOnly Property ErrorCount() As Integer Implements IPACTwareErrorHandler.ErrorCount
        Get
            ErrorCount = m_ErrorCol.Count
        End Get
    End Property

    ''' <summary>
    ''' The id can be a key or a 1-based index. An unknown id leaves the result as Nothing.
    ''' </summary>
    Private ReadOnly Property IPACTwareErrorHandler_Item(ByVal id As Object) As PWID.IPACTwareErrorDescriptor Implements IPACTwareErrorHandler.ErrorItem
        Get
            Try
                IPACTwareErrorHandler_Item = CType(m_ErrorCol.Item(id), PWID.IPACTwareErrorDescriptor)
            Catch exc As Exception
            End Try
        End Get
    End Property

    Public ReadOnly Property NewErrorPending() As Boolean Implements IPACTwareErrorHandler.NewErrorPending
        Get
        End Get
    End Property

    ''' <summary>
    ''' Removes the error sink with the same descriptor id. An unknown id leaves the result False.
    ''' </summary>
    Public Function IPACTwareErrorHandler_RemoveEventSink(ByVal sink As IPACTwareErrorhandlerEvents) As Boolean Implements IPACTwareErrorHandler.RemoveEventSink
        Dim desc As PWID.IPACTwareDescriptor

        desc = CType(sink, PWID.IPACTwareDescriptor)
        Try
            m_ErrorCallbackCol.Remove(desc.id)
            IPACTwareErrorHandler_RemoveEventSink = True
        Catch exc As Exception
        End Try
    End Function


    ''' <summary>
    ''' Raised by catalogue nodes that have this object as their sink. It only marks the catalogue
    ''' for saving.
    ''' </summary>
    Public Sub OnChange(ByVal descriptor As PWID.IPACTwareDescriptor) Implements PWID.IPACTwareCatalogueNodeEvents.OnChange
        Try
            Call TraceIn()
            Me.CatalogueChanged = True
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Sub

    Public Sub OnVisible(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal flag As Boolean) Implements PWID.IPACTwareCatalogueNodeEvents.OnVisible
        Try
            Call TraceIn()

            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Only providers that also implement IPACTwareDescriptor are accepted. Any other provider
    ''' gives False.
    ''' </summary>
    Public Function AddActionProvider(ByVal provider As PWID.IPACTwareAsyncActionProvider) As Boolean Implements PWID.IPACTwareLoadAction.AddActionProvider
        Dim result As Boolean

        Try
            Call TraceIn()
            result = False
            If TypeOf provider Is PWID.IPACTwareDescriptor Then result = m_LoadActionCallbackCol.Add(provider)
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        AddActionProvider = result
    End Function

    Public Function RemoveActionProvider(ByVal provider As PWID.IPACTwareAsyncActionProvider) As Boolean Implements PWID.IPACTwareLoadAction.RemoveActionProvider
        Dim result As Boolean

        Try
            Call TraceIn()
            result = False
            If Not IsDisposed Then
                ' After Dispose the provider collection is Nothing, so removal is skipped and the
                ' method returns False.
                If TypeOf provider Is PWID.IPACTwareDescriptor Then result = m_LoadActionCallbackCol.Remove(provider)
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try

        RemoveActionProvider = result
    End Function

    Public Sub OnShowPlantNodeMenu(ByVal seqid As String, ByVal item As PWID.IPACTwareMenuItem) Implements IPACTwareUIKernelEvents3.OnShowPlantNodeMenu
    End Sub

    ''' <summary>
    ''' Completes an OpenProject that was left pending, and ignores async actions with any other
    ''' reference. It reports the outcome to every action sink, clears the project name on failure,
    ''' releases the selection block and ends the transaction opened by OpenProject.
    ''' </summary>
    Public Sub OnStartAsyncAction(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareUIKernelEvents3.OnStartAsyncAction
        Dim sink As PWID.IPACTwareActionEvents
        Dim i As Integer
        Dim prj As clsProject

        Try
            Call TraceIn()
            If refid = m_LoadActionReference Then
                For i = 1 To m_CallbackCol.Count
                    sink = CType(m_CallbackCol.Item(i), PWID.IPACTwareActionEvents)
                    sink.OnOpenProject(success)
                Next
                If Not success Then
                    prj = CType(PWBO.Project, clsProject)
                    prj.ProjectName = ""
                    prj = Nothing
                End If
                PWBOPriv.BlockSelectedProjectNode = False
                Call DoTransactionEnd(refid, True)
            End If
            Call TraceOut()
        Catch exc As Exception
            Call ShowExeption(exc)
            PWBOPriv.BlockSelectedProjectNode = False
        End Try

    End Sub

    ''' <summary>
    ''' Creates every sink and data collection, then publishes this instance in the module-level
    ''' references used throughout the component. Constructing another instance would repoint those
    ''' references to the new one.
    ''' </summary>
    Public Sub New()
        m_LogCallbackCol = New PWUtil3.clsCollection
        m_LogCallbackCol3 = New PWUtil3.clsCollection
        m_LoadActionCallbackCol = New clsAsyncActionProviderCollection
        m_LogCol = New Collection
        m_ErrorCallbackCol = New Collection
        m_ErrorCol = New Collection
        m_KernelCallbackCol = New Collection
        m_KernelCallbackCol3 = New Collection
        m_CallbackCol = New Collection
        PWBO = Me
        PWBO3 = Me
        PWBOLog = Me
        PWBOError = Me
        PWBOInt = Me
        PWBOAction = Me
        PWBOPriv = Me
        m_DOIntCol = New clsDOCollection
        ' Both device fields share one collection, so adding through the concrete type updates the
        ' interface view too.
        m_DOCol = m_DOIntCol
        Catalogue = New clsCatalogueNodeCollection
    End Sub

    ''' <summary>
    ''' Releases the collections and the module-level references. Afterwards, only the methods that
    ''' test for Nothing or IsDisposed keep working, returning False or an empty result.
    ''' </summary>
    Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim tmp As Boolean

        tmp = False
        tmp = True
        If tmp Then
            m_LogCallbackCol = Nothing
            m_LogCallbackCol3 = Nothing
            m_LoadActionCallbackCol = Nothing
            m_LogCol = Nothing
            m_ErrorCallbackCol = Nothing
            m_ErrorCol = Nothing
            m_KernelCallbackCol = Nothing
            m_KernelCallbackCol3 = Nothing
            m_Project = Nothing
            m_Plant = Nothing
            m_Clipboard = Nothing
            m_CallbackCol = Nothing
            PWBO = Nothing
            PWBOLog = Nothing
            PWBOError = Nothing
            PWBOInt = Nothing
            PWBOAction = Nothing
            PWBOPriv = Nothing
            m_DOIntCol = Nothing
            m_DOCol = Nothing
            Catalogue = Nothing
        End If
        Dispose = tmp
    End Function
End Class
