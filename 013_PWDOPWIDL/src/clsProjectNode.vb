' Wraps one DTM as a project node and exposes its caption, tag, icon, online and change states and
' context menus to the host through the PWID interfaces. Connect, disconnect, download, upload,
' structure scans and project-download escapes are passed on to the DTM. Two sink collections
' receive events: m_CallbackCol gets caption, change-state and online-state events, and
' m_CallbackIntCol gets completion notices through SendIntCompleted. Open parameter windows are
' kept in m_WindowCol, so their forms can be saved before and refilled after DTM transfers. Dummy
' child DTMs made by AddNode are keyed by node id in m_DtmDummyCol, which the IPWFDTConnector
' members use to find the DTM behind a foreign child node. The constructor registers the node with
' PWDB and Terminate unregisters it, and most members expect to run between those two calls.
Imports System.IO
Imports PWUtil3
Imports System.Windows.Forms
Imports System.Threading

''' <summary>
''' Most interface members wrap their work in TraceIn/TraceOut and route exceptions to ShowExeption.
''' The caller then gets the preset default (False, an empty string or Nothing) rather than an
''' exception. Members reached from the host through several interfaces (IPACTwareProjectNode,
''' IPACTwareProjectNodeInt, IPWFDTConnector) share the same fields, so a change made through one
''' interface shows through all the others.
''' </summary>
Public Class clsProjectNode
	Inherits clsPWBase
	Implements PWID.IPACTwareProjectNode
       Implements PWID.IPACTwareProjectNodeInt
       Implements PWID.IPACTwareControlInformation
       Implements PWID.IPACTwarePersistentData
       Implements PWID.IPACTwareProjectNodeTopology
       Implements PWFDTCONNECTOR.IPWFDTConnector

       ''' <summary>
       ''' Written as the "Version" resource at the head of every stream produced by GetData.
       ''' </summary>
       Const CAKTVERSION As String = "1"
       ''' <summary>
       ''' Returned by GetUserInterfaceProgId as the control identifier for property pages, and as
       ''' the fallback for configuration and measurement views when neither DtmType bit 1 nor bit
       ''' 64 is set.
       ''' </summary>
       Const CCTRL_PROPERTIES As String = "ctrlProperties"
       ''' <summary>
       ''' Returned by GetUserInterfaceProgId for parameter-style views; it is also the default for
       ''' any UI type not handled explicitly.
       ''' </summary>
       Const CCTRL_PARAMETER As String = "ctrlParameter"


       ''' <summary>
       ''' Set True as the last step of the constructor and cleared by Terminate. Terminate returns
       ''' at once while it is False, so a second Terminate does nothing, and GetData returns an
       ''' empty string for a node that is not initialised.
       ''' </summary>
       Private m_Initialised As Boolean

       ''' <summary>
       ''' Holds IPACTwareProjectNodeIntEvents sinks, keyed by their descriptor id. SendIntCompleted
       ''' walks it to report finished Connect, DisConnect, Download and Upload calls.
       ''' </summary>
       Private m_CallbackIntCol As clsCollection
       ''' <summary>
       ''' Holds IPACTwareProjectNodeEvents sinks, keyed by their descriptor id. Every caption,
       ''' change-state and online-state broadcast in this class loops over it 1-based, in
       ''' registration order.
       ''' </summary>
       Private m_CallbackCol As clsCollection
       ''' <summary>
       ''' A plain VB Collection of clsDataSet records keyed by descriptor id. Its insertion order
       ''' decides the DataId1..DataIdN numbering that GetData writes, and looking up an absent key
       ''' throws, which GetPersistentData catches.
       ''' </summary>
       Private m_PersDataCol As Collection
       ''' <summary>
       ''' Holds one clsWindowDataSet per window opened for this node, keyed by window id. Connect,
       ''' Disconnect, Download, Upload and GetData walk it to reach the ctrlParameter forms, and
       ''' CloseNodeWindows walks it to unload the windows.
       ''' </summary>
       Private m_WindowCol As clsCollection

       Private m_Caption As String

       ''' <summary>
       ''' Created empty in the constructor and filled only through OnAddChild. It is read through
       ''' the IPACTwareProjectNodeCollection interface, with 1-based Count/Item, everywhere
       ''' children are walked.
       ''' </summary>
       Private m_ChildsCol As clsProjectNodeCollection
       ''' <summary>
       ''' The constructor fills it with the parent node passed in, if any. ParentNode and the
       ''' "#PWPARENT#" branch of GetUserInterfaceProgId read Item(1) as the parent.
       ''' </summary>
       Private m_ParentsCol As PWID.IPACTwareProjectNodeCollection
       ''' <summary>
       ''' When this is Nothing, the Icon property falls back to the catalogue node's icon.
       ''' </summary>
       Private m_Icon As System.Drawing.Icon
       ''' <summary>
       ''' Besides its Icon and Vendor, it is cast to clsCatalogueNode to read the DtmType and
       ''' DTMFeature bit masks that gate menus, UI choices and transfers.
       ''' </summary>
       Private m_CatalogueNode As PWID.IPACTwareCatalogueNode
       ''' <summary>
       ''' Cleared by Terminate. After that, Caption returns an empty string, OnlineState reports
       ''' unknown, and IPACTwareInfomation_Name falls back to m_LastCaption.
       ''' </summary>
       Private m_Dtm As PACTwareDTM.PACTwareConfigDTM

       ''' <summary>
       ''' Given by the constructor. If the id is empty (which in VB also covers Nothing),
       ''' IPACTwareDescriptor_id fills it once from the base class.
       ''' </summary>
       Private m_Id As String
       ''' <summary>
       ''' Reported as PERSISTENTMODIFIED when True and PERSISTENTLOADED when False, by both
       ''' ChangeState and the OnChangeState events. It is changed only through SetChangeFlag.
       ''' </summary>
       Private m_Changed As Boolean
       ''' <summary>
       ''' Moved to Now on every unblocked SetChangeFlag(True), even when the node was already
       ''' marked changed, so it records the latest modification rather than the first.
       ''' </summary>
       Private m_ChangeDate As DateTime

       ''' <summary>
       ''' While True, SetChangeFlag returns before doing anything, so neither the change date, the
       ''' flag nor any sink event is touched.
       ''' </summary>
       Private m_ChangeBlocked As Boolean

       ''' <summary>
       ''' Starts True. The first exception from the DTM's QueryContextMenue clears it for the rest
       ''' of the node's life, so later additional menus no longer ask the DTM for its own items.
       ''' </summary>
       Private m_ContextMenuSupported As Boolean

       ''' <summary>
       ''' Starts True. The first exception from the "PACTWARE_PRINT_SUPPORTED" escape clears it, so
       ''' later print menus stay empty without asking the DTM again.
       ''' </summary>
       Private m_PrintMenuSupported As Boolean


       ''' <summary>
       ''' Maps the descriptor id of each non-clsProjectNode child to the dummy DTM that AddNode
       ''' created for it. OnRemoveChild, GetCaption, GetCommunicationParent and the connector
       ''' GetMenu look DTMs up here.
       ''' </summary>
       Private m_DtmDummyCol As clsCollection
       Private m_CreationDate As DateTime

       Private m_Comment As String

       ''' <summary>
       ''' Refreshed on every Caption read while a DTM is present. It lets IPACTwareInfomation_Name
       ''' still show a name once Terminate has released the DTM.
       ''' </summary>
       Private m_LastCaption As String

       REM ############################################################################################################
       REM # implementation clsProjectNode interface ##################################################################
       REM ############################################################################################################
       Friend ReadOnly Property Initialised() As Boolean
           Get
               Return m_Initialised
           End Get
       End Property

       Friend WriteOnly Property ChangeBlocked() As Boolean
           Set(ByVal Value As Boolean)
               m_ChangeBlocked = Value
           End Set
       End Property

#Region "helper"

       Friend ReadOnly Property CallbackCol() As clsCollection
           Get
               Return m_CallbackCol
           End Get
       End Property

       Friend ReadOnly Property WindowCol() As clsCollection
           Get
               Return m_WindowCol
           End Get
       End Property

       ''' <summary>
       ''' Only a value that differs marks the node changed, so writing the same comment again sends
       ''' no events. VB string comparison treats Nothing and "" as equal, so writing "" over a
       ''' Nothing comment changes nothing.
       ''' </summary>
       Friend WriteOnly Property Comment() As String
           Set(ByVal Value As String)
               If Value <> m_Comment Then
                   m_Comment = Value
                   SetChangeFlag(True)
               End If
           End Set
       End Property

       ''' <summary>
       ''' Pushes the UI language into the DTM and then re-announces this node's caption to every
       ''' event sink, since the DTM's caption may depend on the language.
       ''' </summary>
       Friend Sub SetLanguage()

           Dim caption As String
           Dim callback As PWID.IPACTwareProjectNodeEvents
           Dim i As Int32

           ' Only the low 8 bits of the LCID are passed on; for example LCID 1031 (hex 407) And
           ' 255 gives 7.
           m_Dtm.Language = MainLanguage.SelectedLCID And 255

           REM # Send the event to the PWDO #############################################################################
           caption = CType(Me, PWID.IPACTwareProjectNode).Caption
           For i = 1 To m_CallbackCol.Count()
               callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
               callback.OnCaption(Me, caption)
           Next i

       End Sub

       ''' <summary>
       ''' Registers a window so that transfers can save and refill its form and CloseNodeWindows
       ''' can unload it. The id is also the collection key used by RemoveWindow.
       ''' </summary>
       Friend Sub AddWindow(ByVal id As String, ByVal ctrl As Control)

           Dim data As clsWindowDataSet

           REM # Save the parameter active windows #######################################################################
           data = New clsWindowDataSet(id, ctrl)
           m_WindowCol.Add(data, id)

       End Sub
       ''' <summary>
       ''' Drops the window's entry and then re-sends this node's caption to every sink, so views
       ''' showing the node can refresh.
       ''' </summary>
       Friend Sub RemoveWindow(ByVal id As String)

           Dim caption As String
           Dim callback As PWID.IPACTwareProjectNodeEvents
           Dim i As Int32


           REM # Remove the parameter active windows ########################################################################
           m_WindowCol.Remove(id)


           REM # Send the event to the PWDO #############################################################################
           caption = CType(Me, PWID.IPACTwareProjectNode).Caption
           For i = 1 To m_CallbackCol.Count()
               callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
               callback.OnCaption(Me, caption)
           Next i

       End Sub

       ''' <summary>
       ''' Puts back a persistent record read from saved data (see GetData), without touching the
       ''' change flag.
       ''' </summary>
       Friend Sub RestorePersistentData(ByVal key As String, ByVal data As String)
           ' Unlike SetPersistentData, this neither removes an existing record first nor touches
           ' the change flag. A key that is already present makes Collection.Add throw.
           m_PersDataCol.Add(New clsDataSet(key, data), key)
       End Sub

       Friend ReadOnly Property DummyDtmCol() As clsCollection
           Get
               Return m_DtmDummyCol
           End Get
       End Property

       Friend ReadOnly Property Dtm() As PACTwareDTM.PACTwareConfigDTM
           Get
               Return m_Dtm
           End Get
       End Property

       ''' <summary>
       ''' Broadcasts only real transitions of the modified state, while still stamping the change
       ''' date for every modification. Example: calling with True while m_Changed is already True
       ''' moves m_ChangeDate to Now, then leaves at the equality check with no events. Calling with
       ''' False while True sends OnChangeState(PERSISTENTLOADED) and then re-sends each child's
       ''' caption.
       ''' </summary>
       Friend Sub SetChangeFlag(ByVal flag As Boolean)

           Dim i As Int32
           Dim k As Int32
           Dim callback As PWID.IPACTwareProjectNodeEvents
           Dim child As PWID.IPACTwareProjectNode

           ' This check comes first so that a blocked node keeps both its change date and its flag
           ' as they are.
           If m_ChangeBlocked Then Exit Sub

           If flag Then m_ChangeDate = Now

           ' Stamping the date before this check is what lets repeated modifications update
           ' ChangeDate without repeated events.
           If flag = m_Changed Then Exit Sub
           m_Changed = flag

           REM # Send the event to the PWDO #############################################################################
           For i = 1 To m_CallbackCol.Count()
               callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
               ' The same IIf mapping as the ChangeState property, so the event and the property
               ' agree. IIf returns Object, hence the cast back to the enum.
               callback.OnChangeState(Me, CType(IIf(m_Changed, PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED, PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED), PWID.PACTwareEnumNodeChangeState))
           Next


           ' After the node's own state event, each child's caption is re-sent to this node's
           ' sinks, so views showing the children can refresh along with the parent.
           For i = 1 To CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Count
               child = CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Item(i)

               REM # Send the event to the PWDO #############################################################################
               For k = 1 To m_CallbackCol.Count()
                   callback = CType(m_CallbackCol.Item(k), PWID.IPACTwareProjectNodeEvents)
                   callback.OnCaption(child, child.Caption)
               Next

           Next

       End Sub

       ''' <summary>
       ''' Repeats the child-caption broadcast from the end of SetChangeFlag without touching any
       ''' change state. For every child, each sink of this node receives OnCaption with that
       ''' child's current Caption.
       ''' </summary>
       Friend Sub TriggerChilds()

           Dim i As Int32
           Dim k As Int32
           Dim callback As PWID.IPACTwareProjectNodeEvents
           Dim child As PWID.IPACTwareProjectNode

           For i = 1 To CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Count
               child = CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Item(i)

               REM # Send the event to the PWDO #############################################################################
               For k = 1 To m_CallbackCol.Count()
                   callback = CType(m_CallbackCol.Item(k), PWID.IPACTwareProjectNodeEvents)
                   callback.OnCaption(child, child.Caption)
               Next

           Next

       End Sub

       ''' <summary>
       ''' Releases the node in a fixed order. Windows are closed first, while m_WindowCol and the
       ''' DTM are still usable. Then the sink, persistent-data, parent and child collections are
       ''' dropped, the node is unregistered from PWDB, and the DTM is released last. After this,
       ''' RemoveEventSink returns True through its Nothing check, while most other members end in
       ''' their exception handlers.
       ''' </summary>
       Friend Sub Terminate()

           If m_Initialised = False Then Exit Sub

           REM # Close all opend windows #################################################################################
           CloseNodeWindows()


           m_CallbackIntCol = Nothing
           m_CallbackCol = Nothing
           m_PersDataCol = Nothing
           m_ParentsCol = Nothing
           m_ChildsCol = Nothing

           REM # For Not VB6 ###############################################################################################
           If PWDB IsNot Nothing Then
               ' The PWDB guard lets Terminate run even when that global is not present.
               PWDB.RemovePersistentObject(Me)
           End If

           REM # free the DTM ###############################################################################################
           m_Dtm = Nothing

           ' Clearing the flag last makes a later Terminate return at its first line, and makes
           ' GetData return an empty string.
           m_Initialised = False

       End Sub

       ''' <summary>
       ''' Lets the parent DTM rewrite a child's caption. The text goes in as the value of a
       ''' "CAPTION" parameter, the parent's ValidateChildParameter may change that value, and the
       ''' value read back is returned. The input text comes back unchanged when the DTM is Nothing,
       ''' has no parent, reading ParentDTM throws, or the validation throws. If the parent leaves
       ''' the value alone, the result equals the input.
       ''' </summary>
       Private Function FillParentCaption(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal text As String) As String

           Dim parentDtm As PACTwareDTM.PACTwareConfigDTM
           Dim parameter As PACTwareDTM.PACTwareParameter

           FillParentCaption = text

           REM # Check it is a communication dtm #########################################################################
           If dtm Is Nothing Then
               Exit Function
           End If

           REM # Get the parent dtm ##########################################################################################
           parentDtm = Nothing
           ' A DTM that throws when asked for its parent is treated like a DTM without one.
           Try
               parentDtm = dtm.ParentDTM
           Catch ex As Exception
           End Try

           REM # Exist parent ################################################################################################
           If parentDtm Is Nothing Then
               Exit Function
           End If

           REM # Create parameter for the dtm #############################################################################
           parameter = New PACTwareDTM.PACTwareParameterClass
           With parameter
               .name = "CAPTION"
               .value = text
           End With

           REM # Ask the parent dtm for the caption #####################################################################
           Try
               parentDtm.ValidateChildParameter(dtm, parameter)
               FillParentCaption = CStr(parameter.value)
           Catch ex As Exception
           End Try

       End Function


       ''' <summary>
       ''' Drives one progress window across several calls, with wndid carrying the window id
       ''' between them. If no window is found for wndid and progress is positive, a new one is
       ''' opened and its id written back through ByRef. A positive value updates the window, and
       ''' zero or a negative value unloads it. Example from ScanStructure: 10 opens the window, 20
       ''' to 100 update it, and -1 closes it.
       ''' </summary>
       Private Sub ShowProgress(ByRef wndid As String, ByVal progress As Single, ByVal text As String)

           Dim window As PWID.IPACTwareWindow

           window = PWPOWindowCol.Item(wndid)
           If window Is Nothing And progress > 0 Then
               REM # Show the Progress Window #######################################################
               wndid = PWPOUiKernel.ShowNonModalProgressWindow(Me, CType(Me, PWID.IPACTwareProjectNode).Caption)
               window = PWPOWindowCol.Item(wndid)
           End If

           If window IsNot Nothing Then

               If progress > 0 Then
                   REM # Refresh the view of the progress window ########################################
                   window.OnProgress(progress, text)
               Else
                   REM # Close the Progress Window ##########################################################
                   window.Unload()
               End If
           End If
       End Sub

       ''' <summary>
       ''' Tells the COM-side sinks that Connect, DisConnect, Download or Upload ended. Sinks with
       ''' the result flag (IPACTwareProjectNodeIntEvents2) hear of success and failure, for the
       ''' kernel's helpers wait for either; the others hear only of a success.
       ''' </summary>
       Private Sub SendIntCompleted(ByVal action As String, ByVal success As Boolean)
           Dim id As String = CType(Me, PWID.IPACTwareDescriptor).id
           Dim sink As Object
           For i As Integer = 1 To m_CallbackIntCol.Count()
               sink = m_CallbackIntCol.Item(i)
               If TypeOf sink Is PWID.IPACTwareProjectNodeIntEvents2 Then
                   Dim sink2 As PWID.IPACTwareProjectNodeIntEvents2 = CType(sink, PWID.IPACTwareProjectNodeIntEvents2)
                   Select Case action
                       Case "Connect" : sink2.OnConnect(id, success)
                       Case "DisConnect" : sink2.OnDisConnect(id, success)
                       Case "Download" : sink2.OnDownload(id, success)
                       Case "Upload" : sink2.OnUpload(id, success)
                   End Select
               ElseIf success Then
                   Dim sink1 As PWID.IPACTwareProjectNodeIntEvents = CType(sink, PWID.IPACTwareProjectNodeIntEvents)
                   Select Case action
                       Case "Connect" : sink1.OnConnect(id)
                       Case "DisConnect" : sink1.OnDisConnect(id)
                       Case "Download" : sink1.OnDownload(id)
                       Case "Upload" : sink1.OnUpload(id)
                   End Select
               End If
           Next i
       End Sub

       ''' <summary>
       ''' Rebuilds the children from the connected DTM's view of the network. All current children
       ''' are first disconnected and removed through PWBO.Project, the DTM's Analyse is run, then
       ''' unused DTMs are dropped and new child DTMs are loaded for this node and for each
       ''' resulting child one level down. It returns False at once, with no progress window, when
       ''' the DTM is not connected. Exceptions other than NotSupportedException from Analyse, and
       ''' any from the other steps, reach StartApplication's handler.
       ''' </summary>
       Private Function ScanStructure() As Boolean

           Dim wndid As String
           Dim col As clsCollection
           Dim en As System.NotSupportedException
           Dim i As Int32
           Dim child As PWID.IPACTwareProjectNode


           ScanStructure = False

           ' The connection state becomes the provisional result; the early exit below depends on
           ' it.
           ScanStructure = m_Dtm.Connected
           If ScanStructure = False Then
               Exit Function
           End If

           REM # Show the Progress Window ###############################################################################
           ShowProgress(wndid, 10, "Scan")

           REM # Disconnect and delete all child nodes #####################################################################
           col = New clsCollection
           ' The children are copied into a separate list first, so the removal loop walks a fixed
           ' set of nodes even if m_ChildsCol shrinks as nodes are removed.
           For i = 1 To CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Count
               col.Add(CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Item(i))
           Next
           For i = 1 To col.Count()

               child = col.Item(i)

               REM # Disconnect the node ###############################################################################
               PWBO.Project.DisconnectNode(CType(child, PWID.IPACTwareDescriptor).id)

               REM # Delete the node #####################################################################################
               PWBO.Project.RemoveProjectNode(CType(child, PWID.IPACTwareDescriptor).id, clsGuid.GetGuid)
           Next i
           REM # Refresh the view of the progress window #######################################################################
           ShowProgress(wndid, 20, "Scan")

           REM # Analyse the structure #####################################################################################
           Try
               ' A DTM that throws NotSupportedException here counts as a completed scan. The user
               ' sees message 1206, True is returned, and the progress window is closed, without
               ' running the child-loading steps that follow.
               m_Dtm.Analyse()
           Catch en
               REM # The DTM is connected #####################################################################################
               ShowMessage(1206, PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION)
               REM # Comdtm ist nicht verbunden                                #
               ScanStructure = True

               REM # Show the Progress Window ##################################################################################
               ShowProgress(wndid, -1, "Scan")
               Exit Function
           End Try

           REM # Refresh the view of the progress window ########################################################################
           ShowProgress(wndid, 30, "Scan")

           REM # Delet all unused childs ########################################################################################
           clsAction.RemoveUnusedDtms(Me)

           REM # Refresh the view of the progress window ########################################################################
           ShowProgress(wndid, 50, "Scan")

           REM # Load new childs ####################################################################################################
           clsAction.LoadNewChildDtms(Me)

           REM # Refresh the view of the progress window ########################################################################
           ShowProgress(wndid, 70, "Scan")

           REM # Request new childs from the sub childs######################################################################
           For i = 1 To CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Count
               ' Each child is cast to clsProjectNode. A child of another type makes CType throw
               ' and ends the scan in the caller's handler.
               clsAction.LoadNewChildDtms(CType(CType(m_ChildsCol, PWID.IPACTwareProjectNodeCollection).Item(i), clsProjectNode))
           Next

           REM # Refresh the view of the progress window ########################################################################
           ShowProgress(wndid, 100, "Scan")

           REM #Close the Progress Window ##################################################################################
           ShowProgress(wndid, -1, "Scan")

       End Function

       ''' <summary>
       ''' Unloads every window registered for this node. m_WindowCol is copied first because
       ''' unloading a window can come back into RemoveWindow and shrink the collection during the
       ''' loop. Entries whose id is no longer in PWPOWindowCol are skipped.
       ''' </summary>
       Public Sub CloseNodeWindows()

           Dim col As New clsCollection
           Dim data As clsWindowDataSet
           Dim window As PWID.IPACTwareWindow
           Dim i As Int32

           REM # Copy the window collection ##################################################################################
           For i = 1 To m_WindowCol.Count
               col.Add(m_WindowCol.Item(i))
           Next
           REM # Close all opend windows #################################################################################
           For i = 1 To col.Count
               data = CType(col.Item(i), clsWindowDataSet)
               window = PWPOWindowCol.Item(data.Id)
               If window IsNot Nothing Then
                   window.Unload()
               End If
           Next

       End Sub

#End Region

#Region "Implementation PWID.IPACTwareInformation"

       ''' <summary>
       ''' With a DTM present, the name is the current Caption, and if reading it throws the fixed
       ''' "PWDO_IDL_PROJECTNODE" is kept. Without a DTM, the last caption seen gets " (DELETED)"
       ''' appended, for example "Pump" becomes "Pump (DELETED)". If no caption was ever read, the
       ''' fixed string is returned.
       ''' </summary>
       Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String

           Get
               IPACTwareInfomation_Name = "PWDO_IDL_PROJECTNODE"
               If m_Dtm IsNot Nothing Then
                   Try
                       IPACTwareInfomation_Name = CType(Me, PWID.IPACTwareProjectNode).Caption
                   Catch

                   End Try
               Else
                   If m_LastCaption <> "" Then
                       IPACTwareInfomation_Name = m_LastCaption & " (DELETED)"
                   End If

               End If

           End Get

       End Property

#End Region

#Region "Implementation PWID.IPACTwareDescriptor"

       ''' <summary>
       ''' The base-class id is used only when the constructor was given an empty id. It is then
       ''' cached in m_Id, so later reads return the same value.
       ''' </summary>
       Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String

           Get
               If m_Id = "" Then
                   m_Id = MyBase.IPACTwareDescriptor_id
               End If
               IPACTwareDescriptor_id = m_Id
           End Get

       End Property

       Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp

           Get
               IPACTwareDescriptor_typ = PWID.PACTwareEnumObjectTyp.ID_PWPROJECTNODE
           End Get

       End Property

#End Region

#Region "Implementation PWID.IPACTwareCallback"

       ''' <summary>
       ''' The sink must also implement IPACTwareDescriptor, whose id becomes its key. A failed cast
       ''' goes to the outer handler and a failed Add to the inner one; both leave the result False.
       ''' A second sink with an id already present is not registered.
       ''' </summary>
       Function AddEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.AddEventSink

           Dim result As Boolean


           result = False

           Try
               TraceIn()

               Dim desc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
               Try
                   result = m_CallbackCol.Add(sink, desc.Id)
               Catch ex As Exception
                   result = False
               End Try

               TraceOut()
           Catch ex As Exception
               REM # Show Exception #########################################################################################
               ShowExeption(ex)
           End Try

           Return result

       End Function
       ''' <summary>
       ''' Removal is by the sink's descriptor id. After Terminate the collection is Nothing and the
       ''' call reports True, so sinks can unregister from a node that has been released.
       ''' </summary>
       Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.RemoveEventSink

           Dim result As Boolean


           result = False

           Try
               TraceIn()

               If Not m_CallbackCol Is Nothing Then
                   Dim desc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
                   Try
                       result = m_CallbackCol.Remove(desc.Id)
                   Catch ex As Exception
                       result = False
                   End Try
               Else
                   result = True
               End If

               TraceOut()

           Catch ex As Exception
               REM # Show Exception #########################################################################################
               ShowExeption(ex)
           End Try
           Return result

       End Function

       REM ############################################################################################################
       REM # implementation PACTwareCallback interface ###############################################################
       REM ############################################################################################################
       Function AddObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.AddObjectCallbackObserver
           ' CBool turns a Nothing reply from the escape into False. A DTM that throws on the
           ' escape also yields False, after ShowExeption.
           AddObjectCallbackObserver = False
           Try
               TraceIn()
               ' The DTM keeps the observer and calls it back itself (e.g. a communication DTM's
               ' scan events); a DTM without observers answers the escape with nothing.
               AddObjectCallbackObserver = CBool(m_Dtm.Escape(m_Dtm, "PACTWARE_ADD_CALLBACK_OBSERVER", sink))

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function
       ''' <summary>
       ''' Mirrors AddObjectCallbackObserver with the remove escape. The DTM decides whether the
       ''' observer was known, and a Nothing reply becomes False.
       ''' </summary>
       Function RemoveObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.RemoveObjectCallbackObserver
           RemoveObjectCallbackObserver = False
           Try
               TraceIn()
               RemoveObjectCallbackObserver = CBool(m_Dtm.Escape(m_Dtm, "PACTWARE_REMOVE_CALLBACK_OBSERVER", sink))

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

#End Region

#Region "Implementation PWID.IPACTwareProjectNode"

       ReadOnly Property CatalogueObject() As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareProjectNode.CatalogueObject
           Get
               CatalogueObject = m_CatalogueNode
           End Get
       End Property

#End Region

#Region "Implementation PACTwarePersistentData"

       REM ############################################################################################################
       REM # implementation PACTwarePersistentData persistent ########################################################
       REM ############################################################################################################
       Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwareProjectNode.GetPersistentData

           Dim data As clsDataSet


           GetPersistentData = ""
           Try
               TraceIn()

               data = Nothing
               Try
                   data = CType(m_PersDataCol.Item(Descriptor.id), clsDataSet)
               Catch ex As Exception
               End Try

               If Not data Is Nothing Then
                   GetPersistentData = CStr(data.Data)
               End If

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try


       End Function
       ''' <summary>
       ''' Replaces rather than adds. Any record under the same id is removed first, so the new one
       ''' goes to the end of the collection and gets the last DataId number in GetData. Storing
       ''' data resets the change flag, sending PERSISTENTLOADED to the sinks if the node was marked
       ''' modified.
       ''' </summary>
       Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwareProjectNode.SetPersistentData

           Dim pdata As clsDataSet


           SetPersistentData = False
           Try
               TraceIn()


               REM # Remove old record if exist ###############################################################################
               Try
                   m_PersDataCol.Remove(Descriptor.id)
               Catch ex As Exception
               End Try

               REM # Create the data set and add ti to the collection ############################################################
               pdata = New clsDataSet(Descriptor.id, data)

               REM # Add it to the collection of all ##########################################################################
               m_PersDataCol.Add(pdata, Descriptor.id)

               REM # Reset the change flag ###############################################################################
               SetChangeFlag(False)

               SetPersistentData = True

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

#End Region

#Region "Implementation PWID.IPACTwareProjectNodeInt"

       ''' <summary>
       ''' Each read asks the DTM for its caption, where an exception gives an empty string, and
       ''' then lets the parent DTM rewrite it through FillParentCaption. The result is cached in
       ''' m_LastCaption for use after the DTM is released. Without a DTM the caption is an empty
       ''' string and the cache is left alone.
       ''' </summary>
       Public ReadOnly Property Caption() As String Implements PWID.IPACTwareProjectNode.Caption

           Get
               Caption = ""
               If m_Dtm IsNot Nothing Then
                   Try
                       Caption = m_Dtm.Caption
                   Catch
                   End Try
                   Caption = FillParentCaption(m_Dtm, Caption)
                   m_LastCaption = Caption
               End If
           End Get

       End Property

       ''' <summary>
       ''' Follows m_Changed exactly, so it always matches the last OnChangeState event sent by
       ''' SetChangeFlag.
       ''' </summary>
       Public ReadOnly Property ChangeState() As PWID.PACTwareEnumNodeChangeState Implements PWID.IPACTwareProjectNode.ChangeState

           Get
               REM # Get the Changestate ####################################################################################
               ChangeState = CType(IIf(m_Changed, PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED, _
                   PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED), PWID.PACTwareEnumNodeChangeState)
           End Get

       End Property

       Public ReadOnly Property Childs() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Childs

           Get
               REM # Get the childs collection ################################################################################
               Childs = m_ChildsCol
           End Get

       End Property

       ''' <summary>
       ''' Both arguments are ignored. The DTM's answer to the print-query escape, which is given
       ''' the XML schema path, is returned as a string, or an empty string when the escape throws.
       ''' </summary>
       Function GetPrintStream(ByVal type As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareProjectNode.GetPrintStream

           GetPrintStream = ""
           Try
               TraceIn()

               REM # read the data with the UI type #######################################################################
               GetPrintStream = CType(Dtm.Escape(Dtm, "ID_ESC_PRINT_QUERY_PARAMETER", modGlobalVariables.PACTware.XMLSchemaPath), String)

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

       ''' <summary>
       ''' A node-specific icon wins. Otherwise the catalogue entry's icon is shown, so all nodes of
       ''' one catalogue type share it.
       ''' </summary>
       Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareProjectNode.Icon

           Get
               REM # Get the Icon ###################################################################################
               If m_Icon IsNot Nothing Then
                   Icon = m_Icon
               Else
                   REM # Take the Catalogue node Icon ######################################################################
                   Icon = m_CatalogueNode.Icon
               End If

           End Get

       End Property
       Public ReadOnly Property ObjectPointer() As Object Implements PWID.IPACTwareProjectNode.ObjectPointer

           Get
               REM # Get the DTM or other object pointer #########################################################################
               ObjectPointer = m_Dtm
           End Get

       End Property
       ''' <summary>
       ''' Any exception, including reading Connected after Terminate has released the DTM, is
       ''' reported as ID_OSTATE_UNKNOWN rather than raised.
       ''' </summary>
       Public ReadOnly Property OnlineState() As PWID.PACTwareEnumNodeOnlineState Implements PWID.IPACTwareProjectNode.OnlineState

           Get

               REM # Get the online state ########################################################################################
               Try
                   REM # Is it ain online DTM? ####################################################################################
                   If m_Dtm.Connected Then
                       OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE
                   Else
                       OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
                   End If

               Catch ex As Exception
                   OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN
               End Try

           End Get

       End Property

       Public ReadOnly Property Parents() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Parents

           Get
               REM # Get the parent collection ################################################################################
               Parents = m_ParentsCol
           End Get

       End Property
       ''' <summary>
       ''' Tries the "TAGNAME" parameter first, then "TAG" when the first is missing, throws or
       ''' gives an empty value. Example: TAGNAME is empty and TAG holds "T1", so "T1" is returned.
       ''' Missing parameters are swallowed, so a DTM with neither gives an empty string.
       ''' </summary>
       Public ReadOnly Property Tagname() As String Implements PWID.IPACTwareProjectNode.Tagname

           Get
               Tagname = ""
               If m_Dtm IsNot Nothing Then
                   Try
                       Tagname = CType(m_Dtm.Parameter.Item("TAGNAME").value, String)
                   Catch ex As Exception
                   End Try
                   If Tagname = "" Then
                       Try
                           Tagname = CType(m_Dtm.Parameter.Item("TAG").value, String)
                       Catch ex As Exception
                       End Try
                   End If
               End If
           End Get

       End Property
       Private ReadOnly Property IPACTwareProjectNode_Comment() As String Implements PWID.IPACTwareProjectNode.Comment
           Get
               IPACTwareProjectNode_Comment = m_Comment
           End Get
       End Property
       ReadOnly Property ChangeDate() As Date Implements PWID.IPACTwareProjectNode.ChangeDate
           Get
               ChangeDate = m_ChangeDate
           End Get
       End Property
       ReadOnly Property CreationDate() As Date Implements PWID.IPACTwareProjectNode.CreationDate
           Get
               CreationDate = m_CreationDate
           End Get
       End Property

       ''' <summary>
       ''' Reports success without doing anything, in line with Loaded always answering True.
       ''' </summary>
       Function ForceLoad() As Boolean Implements PWID.IPACTwareProjectNode.ForceLoad
           ForceLoad = True
       End Function

       Public ReadOnly Property Loaded() As Boolean Implements PWID.IPACTwareProjectNode.Loaded
           Get
               Loaded = True
           End Get
       End Property

       ReadOnly Property Typ() As PWID.PACTwareEnumProjectNodeTyp Implements PWID.IPACTwareProjectNode.Typ
           Get
               Return PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE
           End Get
       End Property
       ''' <summary>
       ''' The node is always reported visible, and values written to the setter are discarded.
       ''' </summary>
       Public Property Visible() As Boolean Implements PWID.IPACTwareProjectNode.Visible
           Get
               Return True
           End Get
           Set(ByVal Value As Boolean)
           End Set
       End Property
#End Region

#Region "Implementation PWID.IPACTwareProjectNodeInt"


       ''' <summary>
       ''' Registers a completion-event sink under its descriptor id, the same way AddEventSink does
       ''' for the other sink kind. The Boolean result is returned boxed as Object.
       ''' </summary>
       Public Function IPACTwareProjectNodeInt_AddEventSink(ByVal sink As PWID.IPACTwareProjectNodeIntEvents) As Object Implements PWID.IPACTwareProjectNodeInt.AddEventSink

           Dim result As Boolean


           result = False

           Try
               TraceIn()

               Dim desc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
               Try
                   result = m_CallbackIntCol.Add(sink, desc.Id)
               Catch ex As Exception
                   result = False
               End Try

               TraceOut()
           Catch ex As Exception
               REM # Show Exception #########################################################################################
               ShowExeption(ex)
           End Try
           IPACTwareProjectNodeInt_AddEventSink = result

       End Function

       ''' <summary>
       ''' Unlike RemoveEventSink, this has no Nothing check, so after Terminate the call ends in
       ''' the outer handler and returns False.
       ''' </summary>
       Public Function IPACTwareProjectNodeInt_RemoveEventSink(ByVal sink As PWID.IPACTwareProjectNodeIntEvents) As Object Implements PWID.IPACTwareProjectNodeInt.RemoveEventSink

           Dim result As Boolean


           result = False

           Try
               TraceIn()

               Dim desc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
               Try
                   result = m_CallbackIntCol.Remove(desc.Id)
               Catch ex As Exception
                   result = False
               End Try

               TraceOut()

           Catch ex As Exception
               REM # Show Exception #########################################################################################
               ShowExeption(ex)
           End Try

           IPACTwareProjectNodeInt_RemoveEventSink = result

       End Function
#End Region

#Region "Implementation PWID.IPACTwareContext"


       ''' <summary>
       ''' Builds one of three menus. For ID_MENU_DEVICE_MAIN and ID_MENU_DEVICE_PRINT the menu
       ''' object is always returned, possibly with no items. The additional menu adds DTM and
       ''' parent-DTM items after separators. Any other menu type, or any exception, returns
       ''' Nothing.
       ''' </summary>
       Public Function GetMenu(ByVal typ As PWID.PACTwareEnumMenuTyp) As PWID.IPACTwareMenu Implements PWID.IPACTwareProjectNodeInt.GetMenu

           Dim mainMnu As clsMenu
           Dim mnu As clsMenuItem
           Dim bits As Int32
           Dim enabled As Boolean

           Dim parentDtm As PACTwareDTM.PACTwareConfigDTM
           Dim parentItem As PACTwareDTM.PACTwareContextMenueItem
           Dim parentMenu As PACTwareDTM.PACTwareContextMenue
           Dim separatorExist As Boolean
           Dim parentkey As String

           GetMenu = Nothing

           Try
               TraceIn()


               Select Case typ


                   REM #######################################################################################################
                   REM ### Main context menu #################################################################################
                   REM #######################################################################################################
                   Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN

                       mainMnu = New clsMenu

                       REM # Offline and parameter menu item is only avaiable if the project node is ###################
                       REM # online and if the DTM is using MainParameterUI (otherwise we see the global param.) #######
                       bits = CInt(CType(m_CatalogueNode, clsCatalogueNode).DtmType)
                       If (bits And 1) <> 0 And (bits And 64) <> 0 Then

                           mnu = New clsMenuItem(MenuParameterStr, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "")
                           mainMnu.Add(mnu)
                           mainMnu.Add(New clsMenuItem(MenuOfflineStr, False, True, Nothing, mnu, PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, ""))
                           mainMnu.Add(New clsMenuItem(MenuOnlineStr, False, True, Nothing, mnu, PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE, ""))

                       ElseIf (bits And 1) <> 0 Then

                           mainMnu.Add(New clsMenuItem(MenuOfflineStr, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, ""))

                       Else

                           mainMnu.Add(New clsMenuItem(MenuOfflineStr, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE, ""))

                       End If

                       REM # Measurement and Trendmenu item is only available when the DTM #########################
                       REM # supports measurement and trends #########################################################
                       mainMnu.Add(New clsMenuItem(MenuMeasurementStr, False, (bits And 16) <> 0, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT, ""))
                       mainMnu.Add(New clsMenuItem(MenuTrendStr, False, (bits And 256) <> 0, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_TREND, ""))

                       REM # Simulation menu item if the DTM supports simulation ##############################################
                       mainMnu.Add(New clsMenuItem(MenuSimulateStr, False, (bits And 32) <> 0, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_SIMULATE, ""))

                       REM # Diagnosis menu parameter if the DTM supports diagnosis and the window is not #############
                       REM # hidden ##################################################################################
                       mainMnu.Add(New clsMenuItem(MenuDiagnosisStr, False, (bits And 2) <> 0, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_DIAGNOSIS, ""))

                       REM #######################################################################################################
                       REM ### Main context menu #################################################################################
                       REM #######################################################################################################
                   Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL

                       REM # Create the collection #######################################################################
                       mainMnu = New clsMenu

                       REM # Scan Structure ##############################################################################
                       REM # Scan structure only avaiable if the commdtm is connected #################################
                       separatorExist = False

                       bits = CInt(CType(m_CatalogueNode, clsCatalogueNode).DtmType)
                       ' CLng(True) is -1, with all bits set, so the And keeps DTMFeature bit 8
                       ' only while connected. Example: feature 10 gives 10 And 8 = 8, and 8 And
                       ' -1 = 8, so the entry is enabled; when disconnected, And 0 gives 0 and it
                       ' is disabled.
                       enabled = (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 8 And CLng(m_Dtm.Connected)) <> 0

                       ' The typinfo "##ANALYSSTRUCTURE##" is what StartApplication matches to run
                       ' ScanStructure, and what GetUserInterfaceProgId maps to an empty control
                       ' id.
                       mainMnu.Add(New clsMenuItem(MenuAnalyseStr, False, enabled, Nothing, mnu, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "##ANALYSSTRUCTURE##"))

                       REM # Service menu parameter if the DTM corposet a service ##############################################
                       mainMnu.Add(New clsMenuItem(MenuServiceStr, False, (bits And 128) <> 0, Nothing, mnu, PWID.PACTwareEnumUserinterfaceType.PW_FRM_SERVICE, ""))


                       REM # Request the context menu ####################################################################
                       If m_ContextMenuSupported Then
                           Try
                               parentMenu = m_Dtm.QueryContextMenue(m_Dtm)
                           Catch ex As Exception
                               parentMenu = Nothing
                               m_ContextMenuSupported = False
                           End Try
                       Else
                           parentMenu = Nothing
                       End If

                       REM # Menuitem exist #########################################################################
                       If parentMenu IsNot Nothing Then
                           REM # Fill menu to main menu 2000-350-18 #####################################################
                           If separatorExist = False Then
                               mainMnu.Add(New clsMenuItem("-", False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, ""))
                               separatorExist = True
                           End If

                           For Each parentItem In parentMenu
                               mainMnu.Add(New clsMenuItem(parentItem.text, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, CStr(parentItem.typeid)))
                           Next

                       End If

                       REM # Request the context menu fro the parents ###########################################
                       parentDtm = Dtm.ParentDTM

                       REM # Exist parent ################################################################################################
                       If parentDtm IsNot Nothing Then

                           separatorExist = False

                           REM # Request the context menu ####################################################################
                           Try
                               ' The parent is asked for the menu that belongs to this child DTM,
                               ' not for its own menu.
                               parentMenu = parentDtm.QueryContextMenue(Dtm)
                           Catch ex As Exception
                               parentMenu = Nothing
                           End Try

                           REM # Menuitem exist ###########################################################################
                           If parentMenu IsNot Nothing Then
                               REM # Fill menu to main menu 2000-350-18 ####################################################
                               If separatorExist = False Then
                                   mainMnu.Add(New clsMenuItem("-", False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, ""))
                                   separatorExist = True
                               End If

                               For Each parentItem In parentMenu
                                   ' Str puts a leading space before a non-negative number and
                                   ' Trim removes it. Example: typeid 5 gives " 5", then "5", and
                                   ' the item key becomes "#PWPARENT#5", the prefix
                                   ' GetUserInterfaceProgId looks for.
                                   If TypeOf (parentItem.typeid) Is String Then
                                       parentkey = CStr(parentItem.typeid)
                                   Else
                                       parentkey = Trim(Str(parentItem.typeid))
                                   End If
                                   mainMnu.Add(New clsMenuItem(parentItem.text, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "#PWPARENT#" & parentkey))
                               Next

                               GetMenu = mainMnu

                           End If

                       End If

                       REM #######################################################################################################
                       REM ### Report menu #######################################################################################
                       REM #######################################################################################################
                   Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_PRINT

                       mainMnu = New clsMenu

                       REM # Ask the DTM whether it supports printing ####################################################
                       If m_PrintMenuSupported Then
                           Try
                               enabled = CBool(m_Dtm.Escape(m_Dtm, "PACTWARE_PRINT_SUPPORTED", ""))
                           Catch ex As Exception
                               enabled = False
                               m_PrintMenuSupported = False
                           End Try
                       Else
                           enabled = False
                       End If

                       If enabled Then
                           REM # Menu Item Paramaeterprintout #######################################################################
                           mainMnu.Add(New clsMenuItem(MenuParameterStr, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "#PWPRINT#"))
                       End If


               End Select


               ' For the three handled menu types, mainMnu was created in the Case above. For any
               ' other type it is still Nothing, and so is the result.
               GetMenu = mainMnu

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

#End Region

#Region "Implementation PWID.IPACTwareProjectNode"

       ''' <summary>
       ''' Returns True at once if the DTM is already connected. Otherwise open
       ''' parameter forms are saved, the DTM connects, and on success the forms are refilled
       ''' and sinks get Online. COM sinks get OnConnect in every case (SendIntCompleted). Each
       ''' clsProjectNode child that already reports connected is also announced Online. This
       ''' method does not connect children.
       ''' </summary>
       Function Connect() As Boolean Implements PWID.IPACTwareProjectNodeInt.Connect

           Dim callback As PWID.IPACTwareProjectNodeEvents
           Dim callbackint As PWID.IPACTwareProjectNodeIntEvents
           Dim wndData As clsWindowDataSet
           Dim childcol As PWID.IPACTwareProjectNodeCollection
           Dim i As Int32
           Dim k As Int32
           Dim child As clsProjectNode

           Connect = False

           Try


               TraceIn()

               ' An already connected DTM skips the window and sink updates but still reaches
               ' SendIntCompleted with True.
               If m_Dtm.Connected Then
                   Connect = True
               Else

                   REM # Update the window data #######################################################################################
                   For i = 1 To m_WindowCol.Count
                       wndData = CType(m_WindowCol.Item(i), clsWindowDataSet)
                       If TypeOf wndData.Ctrl Is ctrlParameter Then
                           CType(wndData.Ctrl, ctrlParameter).SaveForm()
                       End If
                   Next

                   REM # Connect the dtm ####################################################################################
                   Try
                       Connect = m_Dtm.Connect(m_Dtm)
                   Catch ex As Exception
                       Connect = False
                       ' The message text gets this node's caption and the exception text, joined
                       ' by "|".
                       ShowMessage(1205, PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, , CType(Me, PWID.IPACTwareProjectNode).Caption & "|" & ex.Message)
                   End Try

                   If Connect Then

                       REM # Update all opened window data #########################################################################
                       For i = 1 To m_WindowCol.Count
                           wndData = CType(m_WindowCol.Item(i), clsWindowDataSet)
                           If TypeOf wndData.Ctrl Is ctrlParameter Then
                               CType(wndData.Ctrl, ctrlParameter).FillForm()
                           End If
                       Next

                       REM # Send Callback to the observer ####################################################################
                       For i = 1 To m_CallbackCol.Count()
                           callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
                           callback.OnOnlineState(Me, PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE)
                       Next


                       REM # Connect also the lower connected childs #########################################################
                       childcol = m_ChildsCol
                       ' Child DTMs are not connected here. Only children already online are
                       ' re-announced, so views show their state under a parent that has just
                       ' connected.
                       With childcol
                           For k = 1 To .Count
                               If TypeOf .Item(k) Is clsProjectNode Then
                                   child = CType(.Item(k), clsProjectNode)
                                   If child.Dtm.Connected Then
                                       For i = 1 To m_CallbackCol.Count()
                                           callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
                                           callback.OnOnlineState(child, PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE)
                                       Next
                                   End If
                               End If
                           Next
                       End With
                   End If
               End If

               ' Reached on both branches of the connected check. An exception outside the inner
               ' Try skips it and leaves the result False.
               SendIntCompleted("Connect", Connect)
               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function
       ReadOnly Property DeviceObject() As PWID.IPACTwareDevice Implements PWID.IPACTwareProjectNodeInt.DeviceObject
           Get
               DeviceObject = PWDO
           End Get
       End Property
       ''' <summary>
       ''' Mirrors Connect but also disconnects the child DTMs. If the DTM is already offline it
       ''' returns True.
       ''' </summary>
       Function Disconnect() As Boolean Implements PWID.IPACTwareProjectNodeInt.Disconnect

           Dim callback As PWID.IPACTwareProjectNodeEvents
           Dim callbackint As PWID.IPACTwareProjectNodeIntEvents
           Dim wndData As clsWindowDataSet
           Dim childcol As PWID.IPACTwareProjectNodeCollection
           Dim i As Int32
           Dim k As Int32
           Dim child As clsProjectNode
           Dim en As System.NotSupportedException

           Disconnect = False

           Try

               TraceIn()

               If m_Dtm.Connected = False Then
                   Disconnect = True
               Else


                   REM # Disconnect the dtm ####################################################################################
                   Try
                       ' A DTM that throws NotSupportedException on DisConnect is treated as
                       ' disconnected. Other exceptions go to the outer handler, which leaves the
                       ' result False and skips the completion notice.
                       Disconnect = m_Dtm.DisConnect(m_Dtm)
                   Catch en
                       REM # Update all opened window data #########################################################################
                       Disconnect = True
                   End Try

                   If Disconnect Then

                       REM # Update all opened window data #########################################################################
                       For i = 1 To m_WindowCol.Count
                           wndData = CType(m_WindowCol.Item(i), clsWindowDataSet)
                           If TypeOf wndData.Ctrl Is ctrlParameter Then
                               CType(wndData.Ctrl, ctrlParameter).FillForm()
                           End If
                       Next

                       REM # Send Callback to the observer ####################################################################
                       For i = 1 To m_CallbackCol.Count()
                           callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
                           callback.OnOnlineState(Me, PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
                       Next


                       REM # Disconnect also the lower connected childs ####################################################
                       childcol = m_ChildsCol
                       With childcol
                           For k = 1 To .Count
                               If TypeOf .Item(k) Is clsProjectNode Then
                                   child = CType(.Item(k), clsProjectNode)

                                   REM # Disconnect the DTM ###################################################################
                                   Try
                                       ' Each clsProjectNode child's DTM is asked to disconnect,
                                       ' and NotSupportedException is ignored. Sinks are told a
                                       ' child is offline only if the child's DTM then reports not
                                       ' connected, so a child that stays online is not announced.
                                       child.Dtm.DisConnect(child.Dtm)
                                   Catch ex As System.NotSupportedException
                                       en = ex
                                   End Try

                                   REM # Send Callback to the observer ##############################################################
                                   If child.Dtm.Connected = False Then
                                       For i = 1 To m_CallbackCol.Count()
                                           callback = CType(m_CallbackCol.Item(i), PWID.IPACTwareProjectNodeEvents)
                                           callback.OnOnlineState(child, PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
                                       Next
                                   End If
                               End If
                           Next
                       End With
                   End If
               End If

               SendIntCompleted("DisConnect", Disconnect)
               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function

       ''' <summary>
       ''' The download runs only when DTMFeature bit 2 is set. Without that bit the call still
       ''' counts as success and refreshes the forms. A failed DownloadParameter returns False with no
       ''' message. Only COM sinks are notified, of success and failure alike.
       ''' </summary>
       Function Download() As Boolean Implements PWID.IPACTwareProjectNodeInt.Download

           Dim callbackint As PWID.IPACTwareProjectNodeIntEvents
           Dim wndData As clsWindowDataSet
           Dim i As Int32


           Download = False
           Try

               TraceIn()

               REM # Download is supported ##########################################################################
               If (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 2) <> 0 Then

                   REM # Update the window data #######################################################################################
                   For i = 1 To m_WindowCol.Count
                       wndData = CType(m_WindowCol.Item(i), clsWindowDataSet)
                       If TypeOf wndData.Ctrl Is ctrlParameter Then
                           CType(wndData.Ctrl, ctrlParameter).SaveForm()
                       End If
                   Next

                   REM # Download the childs ######################################################################
                   Try
                       ' The DTM is handed only itself and Nothing. Any exception gives False, so
                       ' the forms are not refilled, and COM sinks still hear of the failure.
                       m_Dtm.DownloadParameter(m_Dtm, Nothing)
                       Download = True
                   Catch ex As Exception
                       Download = False
                   End Try
               Else
                   Download = True
               End If

               REM # Callback the observers if download is sucessfull  #######################################################
               If Download Then

                   REM # Update all opened window data #########################################################################
                   For i = 1 To m_WindowCol.Count
                       wndData = CType(m_WindowCol.Item(i), clsWindowDataSet)
                       If TypeOf wndData.Ctrl Is ctrlParameter Then
                           CType(wndData.Ctrl, ctrlParameter).FillForm()
                       End If
                   Next


               End If

               SendIntCompleted("Download", Download)
               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function
       ''' <summary>
       ''' Uses the same DTMFeature bit 2 gate as Download, but forms are not saved beforehand.
       ''' After success they are refilled, so they show the values just read from the device. A DTM
       ''' without bit 2 counts as a successful upload.
       ''' </summary>
       Function Upload() As Boolean Implements PWID.IPACTwareProjectNodeInt.Upload

           Dim callbackint As PWID.IPACTwareProjectNodeIntEvents
           Dim wndData As clsWindowDataSet
           Dim i As Int32


           Upload = False

           Try


               TraceIn()

               REM # Download is supported ##########################################################################
               If (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 2) <> 0 Then

                   REM # Download the childs ######################################################################
                   Try
                       m_Dtm.UploadParameter(m_Dtm, Nothing)
                       Upload = True
                   Catch ex As Exception
                       Upload = False
                   End Try
               Else
                   Upload = True
               End If

               REM # Callback the observers if download is sucessfull  #######################################################
               If Upload Then

                   REM # Update all opened window data #########################################################################
                   For i = 1 To m_WindowCol.Count
                       wndData = CType(m_WindowCol.Item(i), clsWindowDataSet)
                       If TypeOf wndData.Ctrl Is ctrlParameter Then
                           CType(wndData.Ctrl, ctrlParameter).FillForm()
                       End If
                   Next


               End If

               ' Reports the result to COM sinks. Only sinks implementing
               ' IPACTwareProjectNodeIntEvents2 also hear of a failure.
               SendIntCompleted("Upload", Upload)
               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try


       End Function

       ''' <summary>
       ''' Only PW_FRM_USERDEFINED with typinfo "##ANALYSSTRUCTURE##" does any work here. A
       ''' successful scan returns a fresh guid, and every other request returns an empty string.
       ''' The wait cursor is restored both after success and in the exception handler.
       ''' </summary>
       Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareProjectNodeInt.StartApplication

           Dim oldCursor As Cursor = Cursor.Current
           StartApplication = ""

           Cursor.Current = Cursors.WaitCursor
           Try

               TraceIn()
               Select Case typ

                   REM # If the user has requested the structure scan ###############################################
                   Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                       Select Case typinfo

                           REM # Analyse structure ################################################################
                           Case "##ANALYSSTRUCTURE##"
                               ' A failed scan leaves the empty result, so the caller can tell the
                               ' two apart by the empty string.
                               If ScanStructure() Then StartApplication = clsGuid.GetGuid

                       End Select
               End Select

               TraceOut()

           Catch ex As Exception


               REM # Show Exception ##################################################################
               Cursor.Current = oldCursor
               ShowExeption(ex)
           End Try
           Cursor.Current = oldCursor
       End Function

       ''' <summary>
       ''' The escape is sent only when DTMFeature has both bit 2 and bit 16. VB runtime errors 13
       ''' (type mismatch) and 445 (object doesn't support this action) count as success, so a DTM
       ''' that cannot handle the escape does not fail the project download. Any other error is
       ''' logged to PWBOError as "number - description" and returns False.
       ''' </summary>
       Function EndProjectDownload() As Boolean Implements PWID.IPACTwareProjectNodeInt.EndProjectDownload

           EndProjectDownload = False
           Try

               TraceIn()

               ' And on these two Boolean tests works as a logical And, and both sides are always
               ' evaluated.
               If (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 2) <> 0 And (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 16) <> 0 Then

                   Try
                       m_Dtm.Escape(m_Dtm, "PACTWARE_STOP_PRJ_DOWNLOAD", "")
                       EndProjectDownload = True
                   Catch ex As Exception
                       If (Err.Number <> 445 And Err.Number <> 13) Then
                           PWBOError.Add(Me, Trim(Str(Err.Number)) & " - " & Err.Description)
                       Else
                           EndProjectDownload = True
                       End If
                   End Try

               Else

                   EndProjectDownload = True

               End If

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function

       ''' <summary>
       ''' Mirror of EndProjectDownload with the start escape. It needs the same two DTMFeature
       ''' bits, accepts the same two runtime error numbers, and returns True without any escape
       ''' when the bits are missing.
       ''' </summary>
       Function StartProjectDownload() As Boolean Implements PWID.IPACTwareProjectNodeInt.StartProjectDownload

           StartProjectDownload = False
           Try

               TraceIn()

               If (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 2) <> 0 And (CType(m_CatalogueNode, clsCatalogueNode).DTMFeature And 16) <> 0 Then

                   Try
                       m_Dtm.Escape(m_Dtm, "PACTWARE_START_PRJ_DOWNLOAD", "")
                       StartProjectDownload = True
                   Catch ex As Exception
                       If (Err.Number <> 445 And Err.Number <> 13) Then
                           PWBOError.Add(Me, Trim(Str(Err.Number)) & " - " & Err.Description)
                       Else
                           StartProjectDownload = True
                       End If
                   End Try

               Else

                   StartProjectDownload = True

               End If


               TraceOut()

           Catch ex As Exception

               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function
       ''' <summary>
       ''' Every node function is reported as available, whatever the requested type.
       ''' </summary>
       Function FunctionAvailable(ByVal typ As PWID.PACTwareEnumNodeFunction) As Object Implements PWID.IPACTwareProjectNodeInt.FunctionAvailable
           Return True
       End Function
       ''' <summary>
       ''' Returns False for every refid without closing anything.
       ''' </summary>
       Function TerminateApplication(ByVal refid As String) As Object Implements PWID.IPACTwareProjectNodeInt.TerminateApplication
           TerminateApplication = False
           Try

               TraceIn()

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

       ''' <summary>
       ''' Returns False without cancelling anything.
       ''' </summary>
       Function Cancel() As Boolean Implements PWID.IPACTwareProjectNodeInt.Cancel
           Cancel = False

           Try

               TraceIn()

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function
       ''' <summary>
       ''' Chooses the control that the host opens for a UI request. Properties map to
       ''' ctrlProperties. Configuration and measurement map to ctrlParameter when DtmType bit 1 or
       ''' 64 is set, otherwise to ctrlProperties. Every other type maps to ctrlParameter, except
       ''' for the user-defined structure scan and parent-menu entries.
       ''' </summary>
       Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId

           Dim bits As Long
           Dim assembly As System.Reflection.Assembly
           Dim progid As String


           GetUserInterfaceProgId = ""
           Try

               TraceIn()

               Select Case typ


                   REM #######################################################################################################
                   REM ### Properties Register ###############################################################################
                   REM #######################################################################################################
                   Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES
                       GetUserInterfaceProgId = CCTRL_PROPERTIES

                       REM #######################################################################################################
                       REM ### UIRegister parameter default and measurement ######################################################
                       REM #######################################################################################################
                   Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_CONFIGURATION, PWID.PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT

                       bits = CType(m_CatalogueNode, clsCatalogueNode).DtmType
                       If (bits And 1) <> 0 Or (bits And 64) <> 0 Then
                           GetUserInterfaceProgId = CCTRL_PARAMETER
                       Else
                           GetUserInterfaceProgId = CCTRL_PROPERTIES
                       End If

                   Case Else
                       GetUserInterfaceProgId = CCTRL_PARAMETER

                       If typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED Then

                           If typinfo = "##ANALYSSTRUCTURE##" Then
                               ' The structure scan has no window, so an empty id tells the caller
                               ' not to open one.
                               GetUserInterfaceProgId = ""
                           ElseIf Left(typinfo, Len("#PWPARENT#")) = "#PWPARENT#" Then
                               ' Parent-menu entries open a control from the assembly of the first
                               ' parent's type, with the result
                               ' "<Location>|<name>.ctrlFDTConnectorParameter". A node with no
                               ' parent makes Item(1) fail; the handler then leaves the earlier
                               ' ctrlParameter value as the result.
                               assembly = System.Reflection.Assembly.GetAssembly(CType(m_ParentsCol.Item(1), Object).GetType)
                               progid = assembly.FullName
                               progid = PWUtil3.clsStringUtil.NextString(progid, ",")
                               GetUserInterfaceProgId = assembly.Location & "|" & progid & "." & "ctrlFDTConnectorParameter"
                           End If


                       End If

               End Select

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function
#End Region

#Region "Implementation PWID.IPACTwarePersistentDate"

       ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
           Get
               Changed = m_Changed
           End Get
       End Property

       ''' <summary>
       ''' Serialises the node as a ResX document in memory and returns it as a UTF-8 string. The
       ''' entries are the fixed header (Version, Vendor, Id, Nicname, both dates, Comment), then a
       ''' DataIdN/DataN pair for each persistent record, then "ParData" plus the name for each
       ''' persistent DTM parameter. Writing resets the change flag, and a node that is not
       ''' initialised returns an empty string.
       ''' </summary>
       Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData

           Dim mem As MemoryStream
           Dim s As System.Resources.ResXResourceWriter
           Dim data As clsDataSet
           Dim i As Int32
           Dim window As clsWindowDataSet
           Dim parameter As PACTwareDTM.PACTwareParameter
           Dim parameters As PACTwareDTM.PACTwareParameters


           GetData = ""
           Try

               TraceIn()

               mem = New MemoryStream()
               If m_Initialised Then

                   REM # Create the resource writer #############################################################################
                   s = New System.Resources.ResXResourceWriter(mem)
                   REM # Write data into writer #######################################################################################

                   REM # Version ###################################################################################################
                   s.AddResource("Version", CAKTVERSION)
                   REM # Vendor #####################################################################################################
                   s.AddResource("Vendor", m_CatalogueNode.Vendor)
                   REM # Project node Id ########################################################################################
                   s.AddResource("Id", CType(Me, PWID.IPACTwareDescriptor).Id)
                   REM # Nicname ####################################################################################################
                   s.AddResource("Nicname", CType(m_CatalogueNode, clsCatalogueNode).Nicname)
                   REM # Change Date ###############################################################################################
                   s.AddResource("ChangeDate", m_ChangeDate)
                   REM # Creation Date #############################################################################################
                   s.AddResource("CreationDate", m_CreationDate)
                   REM # Comment ####################################################################################################
                   s.AddResource("Comment", m_Comment)


                   REM # Safe the persistent data #################################################################################
                   For i = 1 To m_PersDataCol.Count
                       data = CType(m_PersDataCol.Item(i), clsDataSet)
                       ' The numbering is 1-based and Trim removes Str's leading space, so the
                       ' third record is written as "DataId3" and "Data3".
                       s.AddResource("DataId" & Trim(Str(i)), data.Key)
                       s.AddResource("Data" & Trim(Str(i)), data.Data)
                   Next

                   REM # Update the window data #######################################################################################
                   For i = 1 To m_WindowCol.Count
                       window = CType(m_WindowCol.Item(i), clsWindowDataSet)
                       If TypeOf window.Ctrl Is ctrlParameter Then
                           CType(window.Ctrl, ctrlParameter).SaveForm()
                       End If
                   Next


                   REM # Safe Parameter ###########################################################################################
                   parameters = m_Dtm.Parameter
                   i = 1
                   If (Not parameters Is Nothing) Then
                       For Each parameter In parameters
                           REM # Safe only the persistent parameters ##############################################################
                           If parameter.persistent Then
                               s.AddResource("ParData" & parameter.name, parameter.value)
                               i = i + 1
                           End If
                       Next
                   End If

                   REM # Close the stream #######################################################################################
                   s.Close()

                   REM # Reset the change flag #####################################################################################
                   SetChangeFlag(False)

                   REM # Get the stream as a string ##############################################################################
                   GetData = System.Text.Encoding.UTF8.GetString(mem.ToArray)

               End If

               TraceOut()


           Catch ex As Exception


               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try


       End Function

       ''' <summary>
       ''' Locking is not enforced, and every call reports success.
       ''' </summary>
       Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData

           LockData = False

           Try


               TraceIn()

               LockData = True

               TraceOut()


           Catch ex As Exception


               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try


       End Function
       ''' <summary>
       ''' A root node, with no parent in its collection, reports the device object PWDO as its
       ''' persistent parent. Otherwise the first parent is returned as a descriptor.
       ''' </summary>
       ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor Implements PWID.IPACTwarePersistentData.ParentNode
           Get
               If m_ParentsCol.Count = 0 Then
                   Return PWDO
               Else
                   Return CType(m_ParentsCol.Item(1), PWID.IPACTwareDescriptor)
               End If
           End Get
       End Property

       ''' <summary>
       ''' Incoming data is accepted and ignored. Records come back through RestorePersistentData
       ''' instead.
       ''' </summary>
       Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData
           Try
               TraceIn()

               TraceOut()


           Catch ex As Exception

               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try
       End Sub

       ''' <summary>
       ''' Returns the Boolean default False, since no value is ever assigned.
       ''' </summary>
       Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData

           Try
               TraceIn()


               TraceOut()


           Catch ex As Exception

               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

#End Region

#Region "Implementation PWID.PACTwareProjectNodeTopology"

       ''' <summary>
       ''' Any catalogue node is accepted as a child.
       ''' </summary>
       Function AddChildValid(ByVal node As PWID.IPACTwareCatalogueNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.AddChildValid

           AddChildValid = False
           Try
               TraceIn()

               AddChildValid = True
               TraceOut()
           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try
       End Function

       ''' <summary>
       ''' The node is only recorded here. Children that need a dummy DTM get it through AddNode,
       ''' which keys it by the same descriptor id.
       ''' </summary>
       Sub OnAddChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnAddChild

           Try
               TraceIn()

               REM # Add the node to the child collection #####################################################################
               m_ChildsCol.Add(node)

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Sub

       ''' <summary>
       ''' A child that is not a clsProjectNode is backed by a dummy DTM from AddNode. That DTM is
       ''' detached from this node's DTM by two separate attempts, whose failures are ignored, its
       ''' map entry is dropped, and clsAction.UpdateChildDtms runs. Every child, of either kind, is
       ''' then removed from m_ChildsCol.
       ''' </summary>
       Sub OnRemoveChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnRemoveChild

           Try
               TraceIn()

               If TypeOf node Is clsProjectNode = False Then
                   Dim dtm As PACTwareDTM.PACTwareConfigDTM = CType(m_DtmDummyCol.Item(CType(node, PWID.IPACTwareDescriptor).id), PACTwareDTM.PACTwareConfigDTM)
                   If Not dtm Is Nothing Then
                       Try
                           m_Dtm.RemoveChild(dtm)
                       Catch
                       End Try
                       Try
                           m_Dtm.ChildDTMs.Remove(dtm)
                       Catch
                       End Try
                       m_DtmDummyCol.Remove(CType(node, PWID.IPACTwareDescriptor).id)
                       dtm = Nothing
                       ' Runs only when a dummy DTM was actually found and detached.
                       clsAction.UpdateChildDtms(Me)
                   End If

               End If

               REM # Remove the node from the child collection #####################################
               m_ChildsCol.Remove(node)

               TraceOut()

           Catch ex As Exception

               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Sub
       ''' <summary>
       ''' Every removal request is accepted.
       ''' </summary>
       Function RemoveChildValid(ByVal node As PWID.IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.RemoveChildValid

           RemoveChildValid = False

           Try


               TraceIn()

               RemoveChildValid = True
               TraceOut()


           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

       ''' <summary>
       ''' Asks the parent of the child's dummy DTM to rewrite the caption. The input text is
       ''' returned unchanged when there is no dummy, when there is no parent, or when the parent
       ''' query fails.
       ''' </summary>
       Function GetCaption(ByVal node As PWID.IPACTwareProjectNode, ByVal text As String) As String Implements PWFDTCONNECTOR.IPWFDTConnector.GetCaption

           Dim dtm As PACTwareDTM.PACTwareConfigDTM


           GetCaption = ""

           Try
               TraceIn()


               dtm = Nothing
               GetCaption = text

               REM # Identify the dtm ###############################################################################
               dtm = CType(m_DtmDummyCol.Item(CType(node, PWID.IPACTwareDescriptor).Id), PACTwareDTM.PACTwareConfigDTM)
               If Not dtm Is Nothing Then
                   GetCaption = FillParentCaption(dtm, text)
               End If


               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

       ''' <summary>
       ''' Returns the parent of the child's dummy DTM, or this node's own DTM when there is no
       ''' dummy or the dummy reports no parent. Example: a node that AddNode never saw gets m_Dtm.
       ''' </summary>
       Function GetCommunicationParent(ByVal node As PWID.IPACTwareProjectNode) As Object Implements PWFDTCONNECTOR.IPWFDTConnector.GetCommunicationParent

           Dim dtm As PACTwareDTM.PACTwareConfigDTM


           GetCommunicationParent = Nothing

           Try
               TraceIn()


               dtm = Nothing
               REM # Identify the dtm ###############################################################################
               dtm = CType(m_DtmDummyCol.Item(CType(node, PWID.IPACTwareDescriptor).Id), PACTwareDTM.PACTwareConfigDTM)
               If Not dtm Is Nothing Then
                   GetCommunicationParent = dtm.ParentDTM
               End If

               If GetCommunicationParent Is Nothing Then
                   GetCommunicationParent = m_Dtm
               End If


               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Function

       ''' <summary>
       ''' Handles only ID_MENU_DEVICE_ADDITIONAL. It builds the same separator plus
       ''' "#PWPARENT#"-keyed items as the additional menu in the other GetMenu, but queries the
       ''' parent of the given node's dummy DTM. It returns Nothing when there is no dummy, no
       ''' parent or no parent menu.
       ''' </summary>
       Function GetMenu(ByVal node As PWID.IPACTwareProjectNode, ByVal type As PWID.PACTwareEnumMenuTyp) As PWID.IPACTwareMenu Implements PWFDTCONNECTOR.IPWFDTConnector.GetMenu

           Dim mainMnu As PWUtil3.clsMenu
           Dim parentDtm As PACTwareDTM.PACTwareConfigDTM
           Dim parentDtmChild As PACTwareDTM.PACTwareConfigDTM
           Dim parentItem As PACTwareDTM.PACTwareContextMenueItem
           Dim parentMenu As PACTwareDTM.PACTwareContextMenue
           Dim separatorExist As Boolean
           Dim parentkey As String


           GetMenu = Nothing

           Try
               TraceIn()


               Select Case type
                   REM #######################################################################################################
                   REM ### Context menu #####################################################################################
                   REM #######################################################################################################
                   Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL

                       REM # Identify the dtm ###############################################################################
                       parentDtmChild = CType(m_DtmDummyCol.Item(CType(node, PWID.IPACTwareDescriptor).Id), PACTwareDTM.PACTwareConfigDTM)
                       If Not parentDtmChild Is Nothing Then
                           REM # Request the context menu fro the parents ###########################################
                           parentDtm = parentDtmChild.ParentDTM

                           REM # Exist parent ################################################################################################
                           If parentDtm IsNot Nothing Then

                               mainMnu = New clsMenu
                               separatorExist = False

                               REM # Request the context menu ####################################################################
                               Try
                                   parentMenu = parentDtm.QueryContextMenue(parentDtmChild)

                               Catch ex As Exception
                                   parentMenu = Nothing
                               End Try

                               REM # Menuitem exist ###########################################################################
                               If parentMenu IsNot Nothing Then

                                   REM # Fill menu to main menu 2000-350-18 ####################################################
                                   If separatorExist = False Then
                                       mainMnu.Add(New clsMenuItem("-", False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, ""))
                                       separatorExist = True
                                   End If

                                   For Each parentItem In parentMenu
                                       If TypeOf (parentItem.typeid) Is String Then
                                           parentkey = CStr(parentItem.typeid)
                                       Else
                                           parentkey = Trim(Str(parentItem.typeid))
                                       End If
                                       mainMnu.Add(New clsMenuItem(parentItem.text, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "#PWPARENT#" & parentkey))
                                   Next

                                   GetMenu = mainMnu

                               End If

                           End If
                       End If

               End Select

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try
       End Function

       ''' <summary>
       ''' The node, type and typinfo are ignored. The result always names ctrlFDTConnectorParameter
       ''' in the assembly holding this class, as
       ''' "&lt;Location&gt;|&lt;name&gt;.ctrlFDTConnectorParameter", or an empty string if
       ''' reflection throws.
       ''' </summary>
       Function GetUserInterfaceProgId(ByVal node As PWID.IPACTwareProjectNode, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWFDTCONNECTOR.IPWFDTConnector.GetUserInterfaceProgId

           Dim assembly As System.Reflection.Assembly
           Dim progid As String


           GetUserInterfaceProgId = ""

           Try
               TraceIn()

               assembly = System.Reflection.Assembly.GetAssembly(Me.GetType)
               progid = assembly.FullName
               progid = PWUtil3.clsStringUtil.NextString(progid, ",")
               GetUserInterfaceProgId = assembly.Location & "|" & progid & "." & "ctrlFDTConnectorParameter"

               TraceOut()

           Catch ex As Exception
               REM # Show Exception ##################################################################
               ShowExeption(ex)


           End Try

       End Function


       ''' <summary>
       ''' Gives a foreign child node a dummy DTM under this node's DTM and records it under the
       ''' node's descriptor id. For a new node, the DTM's AddChild is tried first. When loading
       ''' from the database, or when AddChild fails or returns nothing, the dummy is created
       ''' directly and appended to ChildDTMs. Unused DTMs are then cleared out through clsAction.
       ''' </summary>
       Sub AddNode(ByVal node As PWID.IPACTwareProjectNode, ByVal fromdatabase As Boolean) Implements PWFDTCONNECTOR.IPWFDTConnector.AddNode

           Dim dtm As PACTwareDTM.PACTwareConfigDTM
           Dim i As Int32

           Try
               TraceIn()


               i = CInt(System.Threading.Thread.CurrentThread.ApartmentState)
               If fromdatabase = False Then
                   Try
                       dtm = m_Dtm.AddChild("PW3IDLDTM.clsPACTwareDTMDummy", "", Nothing)
                   Catch
                   End Try
               End If

               ' When fromdatabase is True, dtm has not been assigned and is still Nothing, so
               ' both halves of this test pick the direct-creation path.
               If dtm Is Nothing Or fromdatabase = True Then
                   dtm = CType(CreateObject("PW3IDLDTM.clsPACTwareDTMDummy"), PACTwareDTM.PACTwareConfigDTM)
                   m_Dtm.ChildDTMs.Add(dtm)

                   If fromdatabase Then
                       ' Assigning the collection to itself runs the ChildDTMs property setter
                       ' with the list that now includes the new dummy.
                       m_Dtm.ChildDTMs = m_Dtm.ChildDTMs
                   End If

               End If

               If Not dtm Is Nothing Then
                   ' Keying by the node's descriptor id is what OnRemoveChild, GetCaption,
                   ' GetCommunicationParent and the connector GetMenu rely on to find this DTM
                   ' again.
                   m_DtmDummyCol.Add(dtm, CType(node, PWID.IPACTwareDescriptor).id)
                   clsAction.RemoveUnusedDtms(Me)
               End If

               TraceOut()

           Catch ex As Exception

               REM # Show Exception ##################################################################
               ShowExeption(ex)

           End Try

       End Sub

#End Region

#Region "constructor"
       ''' <summary>
       ''' All collections, the parent link and the fields are set before PWDB.AddPersistentObject
       ''' is called, so anything that reaches back into the node during registration finds them in
       ''' place. Both menu-support flags start True, and m_Initialised is set last. The dates and
       ''' comment come from the caller unchanged, and the change flag starts False.
       ''' </summary>
       Public Sub New(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal cataloguenode As PWID.IPACTwareCatalogueNode, ByVal parentnode As PWID.IPACTwareProjectNode, ByVal id As String, ByVal creationdate As DateTime, ByVal changedate As DateTime, ByVal comment As String)

           Dim parentCol As clsProjectNodeCollection

           parentCol = New clsProjectNodeCollection

           REM # Create the node collections ############################################################################
           m_CallbackIntCol = New clsCollection
           m_CallbackCol = New clsCollection
           m_PersDataCol = New Collection
           m_WindowCol = New clsCollection

           REM # Create the Dtm collection ###################################################################################
           m_DtmDummyCol = New clsCollection

           REM # Set the parents collection ###################################################################################
           m_ParentsCol = parentCol
           ' A Nothing parent leaves the parent collection empty, which ParentNode later reports
           ' as the device object PWDO.
           If parentnode IsNot Nothing Then
               parentCol.Add(parentnode)
           End If


           REM # Create the child collection #################################################################################
           m_ChildsCol = New clsProjectNodeCollection

           REM # Set the module parameter #########################################################################################
           m_Dtm = dtm
           m_CatalogueNode = cataloguenode
           m_Id = id

           REM # Set the dates and time #####################################################################################
           m_CreationDate = creationdate
           m_ChangeDate = changedate
           m_Comment = comment


           REM # Add itself to the persistent data list and take an assigned data ################################
           PWDB.AddPersistentObject(Me)

           m_ContextMenuSupported = True

           m_PrintMenuSupported = True

           m_Initialised = True
       End Sub

#End Region

   End Class
