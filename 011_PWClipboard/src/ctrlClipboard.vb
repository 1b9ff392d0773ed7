' Shows the items on the kernel's clipboard as a tree and lets the user paste the selected item
' into the project or drag project nodes into the clipboard. IPACTwareControl_Initialise must run
' first. It stores the window, add-in and kernel references, builds the tree through
' RefreshProject, and then registers this control as an event sink on the clipboard. Later
' clipboard add and remove events may come from another thread, so they are queued onto the UI
' thread through BeginInvoke and the delegates created in New. Tree selection is written back to
' the kernel as SelectedClipboardNode, and AddNode reads it from there to perform the paste.
Option Explicit On 

Imports PWID

Partial Public Class ctrlClipboard
    Implements PWID.IPACTwareProjectEvents

    ''' <summary>
    ''' Image indices in imgTree that AddProjectNode uses as default icons for nodes without their
    ''' own icon.
    ''' </summary>
    Private Const CINTERFACE = 0
    Private Const CDEVICE = 1
    Private Const CGATEWAY = 2
    Private Const CBLOCK = 3
    Private Const CROOT = 4
    Private Const CEMPTY = 5
    ''' <summary>
    ''' Count of built-in images at the start of imgTree; ClearProject trims the list back to this
    ''' many, dropping any per-node icons appended after them.
    ''' </summary>
    Private Const CMAXIMAGE = 6

    Private Const CTYPE_INTERFACE = 0
    Private Const CTYPE_DEVICE = 1
    Private Const CTYPE_GATEWAY = 2
    Private Const CTYPE_BLOCK = 3
    Private Const CTYPE_GROUP = 4
    Private Const CTYPE_COMPANY = 5

    Private m_HostPcStr As String
    Private m_NameStr As String
    Private m_DriverStr As String
    Private m_DeviceStr As String
    Private m_GatewayStr As String
    Private m_TypeDescriptionStr(6) As String

    Private m_PWWindow As IPACTwareWindow

    Private m_PWEvent As IPACTwareControlEvents  'Control events

    Private m_Source As clsAddin                    'Addin object

    Private m_PWBO As IPACTwareKernel 'Business Object --- Project Workbench object model creation ---

    ''' <summary>
    ''' Keyed by clipboard node id, holds the imgTree index of that node's own icon; rebuilt empty
    ''' by ClearProject.
    ''' </summary>
    Private m_ImageMapCol As Collection   'Collection for mapping between nodes / treenodes

    Private m_SortedColumn As Object = -1    ' Zuletzt sortierte Spalte

    Private m_Connected As Boolean
    Private m_Disposed As Boolean
    Private m_Language As PWUtil3.clsControlLanguageHelper

    ''' <summary>
    ''' Pastes the kernel's selected clipboard node under the selected project node, or at the top
    ''' level when no project node is selected. It does nothing below the maintenance role or when
    ''' nothing is selected on the clipboard. Keyboard, double-click and button paths all end here.
    ''' </summary>
    Private Sub AddNode()
        Try
            modDebug.TraceIn()

            If m_PWBO.UserRole < PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE Then
                Exit Sub
            End If

            'Den ausgewählten Clipboard Knoten hinzufügen
            If Not m_PWBO.SelectedClipboardNode Is Nothing Then
                Dim parentid As String
                If m_PWBO.SelectedProjectNode Is Nothing Then
                    parentid = ""
                Else
                    parentid = m_PWBO.SelectedProjectNode.id
                End If
                ' The last argument is a freshly generated GUID string for each paste.
                m_PWBO.Project.AddProjectNode(parentid, m_PWBO.SelectedClipboardNode.id, "", PWUtil3.clsGuid.GetGuid)
            End If
            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub


    ''' <summary>
    ''' Decides whether a catalogue node may sit under a project node. At the top level it may only
    ''' if it requires no protocols. Below that, it may if any protocol id the parent's catalogue
    ''' object supports equals any id the child requires. Example: the parent supports A and B and
    ''' the child requires B; outer index 1 (A) finds no match, index 2 (B) matches, so both loops
    ''' end with True.
    ''' </summary>
    Private Function IsValidParent(ByVal catalognod As PWID.IPACTwareCatalogueNode, ByVal parentnod As PWID.IPACTwareProjectNode)
        Dim supidx As Long
        Dim reqidx As Long
        Dim reqprt As IPACTwareProtocolCollection
        Dim supprt As IPACTwareProtocolCollection
        Dim okay As Boolean

        okay = False
        reqprt = Nothing
        supprt = Nothing

        If parentnod Is Nothing Then
            'Top level node
            okay = catalognod.RequiredProtocols.Count = 0
        Else
            'Nodes below top level 
            reqprt = catalognod.RequiredProtocols
            supprt = parentnod.CatalogueObject.SupportedProtocols
            okay = False
            For supidx = 1 To supprt.Count
                For reqidx = 1 To reqprt.Count
                    If supprt.Item(supidx).Id = reqprt.Item(reqidx).Id Then
                        okay = True
                        Exit For
                    End If
                Next
                ' The inner Exit For leaves only the inner loop, so the outer loop needs this
                ' second exit once a match is found.
                If okay Then
                    Exit For
                End If
            Next
        End If
        Return okay
    End Function

    ''' <summary>
    ''' Reads localized texts: the control name keyed by its type name and the window caption keyed
    ''' by the control's Name, both defaulting to "Clipboard". Needs m_Source, m_PWWindow and
    ''' m_Language set, so it runs at the end of Initialise and after each language change.
    ''' </summary>
    Private Sub SetLanguage()
        Dim objname As String
        objname = TypeName(Me)
        m_NameStr = m_Source.MainLanguage.GetString(objname, objname, "Clipboard")
        m_PWWindow.Caption = m_Source.MainLanguage.GetString(Me.Name, Me.Name, "Clipboard")
        m_Language.Update()

    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first tree node whose Tag equals id. Passing Nothing
    ''' starts at the tree's root collection without testing a node itself. The result is Nothing
    ''' when no node matches.
    ''' </summary>
    Private Function GetNodeById(ByVal node As TreeNode, ByVal id As String) As TreeNode
        Dim csnod As TreeNode
        Dim colnod As TreeNodeCollection

        If Not node Is Nothing Then
            If node.Tag = id Then
                Return node
            End If
            colnod = node.Nodes
        Else
            colnod = treeProject.Nodes
        End If
        For Each csnod In colnod
            node = GetNodeById(csnod, id)
            If Not node Is Nothing Then
                Return node
            End If
        Next
        Return Nothing
    End Function

    'Knoten in TreeView Control eintragen
    Private Sub SetNodeCaption(ByVal node As TreeNode, ByVal prjnode As PWID.IPACTwareProjectNode)
        Dim newnam As String
        newnam = ""
        newnam = prjnode.Caption
        node.Text = newnam
    End Sub

    ''' <summary>
    ''' Drag-start zone around the last left-button press; Rectangle.Empty means no drag may start.
    ''' </summary>
    Private m_DragBox As Rectangle
    ''' <summary>
    ''' Button of the last press, which DoubleClick checks because its own event arguments carry no
    ''' button.
    ''' </summary>
    Private m_LastMouseButton As MouseButtons = 0

    'Neuen Knoten hinzufügen
    Private Sub AddProjectNode(ByVal id As String)
        Dim imgind As Long
        Dim newnod As TreeNode
        Dim parentid As String
        Dim prjnod As PWID.IPACTwareProjectNode
        Dim parnod As TreeNode
        Dim parprjnod As PWID.IPACTwareProjectNode

        Try
            modDebug.TraceIn()

            If m_Disposed Then
                modDebug.TraceOut(Nothing)
                Exit Sub
            End If
            parentid = ""


            parprjnod = m_PWBO.Clipboard().GetProjectNode(id)


            If Not parprjnod.Visible Then
                'hier werden keine unsichtbaren Parents aufgenommen
                modDebug.TraceOut(Nothing)
                Exit Sub
            End If

            ' Walks up only through Parents.Item(1) at each level and stops at the first visible
            ' ancestor or at a node with no parents.
            If parprjnod.Parents.Count > 0 Then
                prjnod = parprjnod.Parents.Item(1)
                Do
                    If prjnod.Visible Then
                        parentid = prjnod.id
                        Exit Do
                    End If
                    If prjnod.Parents.Count > 0 Then
                        prjnod = prjnod.Parents.Item(1)
                    Else
                        Exit Do
                    End If
                Loop
            End If

            parnod = GetNodeById(Nothing, parentid)
            ' A node's own icon is appended after the built-in images, and its index is remembered
            ' so ClearProject can drop it again.
            If Not parprjnod.Icon Is Nothing Then
                'Eigenes Icon für Knoten vorhanden
                imgTree.Images.Add(parprjnod.Icon)
                imgind = imgTree.Images.Count - 1
                m_ImageMapCol.Add(imgind, id)
            Else
                'Standard Icon für Knotentyp
                imgind = 2 'Gateway
                If parprjnod.CatalogueObject.RequiredProtocols.Count = 0 Then
                    If parprjnod.CatalogueObject.SupportedProtocols.Count = 0 Then
                        'Sonst empty icon
                        imgind = CEMPTY
                    Else
                        'root icon
                        imgind = CINTERFACE
                    End If
                ElseIf parprjnod.CatalogueObject.SupportedProtocols.Count = 0 Then
                    imgind = 1 'Gerät
                End If
            End If

            If Not parnod Is Nothing Then
                newnod = parnod.Nodes.Add(parprjnod.CatalogueObject.Name)
            Else
                newnod = treeProject.Nodes.Add(parprjnod.CatalogueObject.Name)
            End If


            With newnod
                .Tag = id
                .ImageIndex = CInt(imgind)
                .SelectedImageIndex = CInt(imgind)
            End With

            ' The node is created with the catalogue name and then renamed to the clipboard node's
            ' caption.
            SetNodeCaption(newnod, parprjnod)

            If Not parnod Is Nothing Then
                parnod.Expand()
                treeProject.SortChildNodes(parnod)
            End If
            ' Selecting the first root raises AfterSelect when the selection changes, which
            ' updates the kernel's selected clipboard node.
            treeProject.SelectedNode = treeProject.Nodes.Item(0)

            ' The tree has at least one node now, so pasting is enabled for maintenance users and
            ' above.
            btPaste.Enabled = m_PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE
            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    'Knoten löschen
    Private Sub DeleteProjectNode(ByVal id As String)
        Dim node As TreeNode
        Dim prjnod As PWID.IPACTwareProjectNode

        Try
            modDebug.TraceIn()


            If m_Disposed Then
                modDebug.TraceOut(Nothing)
                Exit Sub
            End If
            ' Set to True below as soon as any root node remains, so False here means the tree is
            ' empty.
            Dim empty As Boolean = False

            node = GetNodeById(Nothing, id)
            If Not node Is Nothing Then
                Try
                    treeProject.Nodes.Remove(node)
                Catch
                End Try
            End If
            For Each node In treeProject.Nodes
                empty = True
                Exit For
            Next
            If Not empty Then
                btPaste.Enabled = False
            End If

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from the clipboard collection, which is 1-based. Nodes are added in
    ''' collection order, so a child listed before its visible ancestor ends up at the top level.
    ''' </summary>
    Private Sub RefreshProject()
        Dim prjnod As PWID.IPACTwareProjectNodeCollection
        Dim idx As Integer

        Try
            modDebug.TraceIn()


            If m_Disposed Then
                modDebug.TraceOut(Nothing)
                Exit Sub
            End If

            ClearProject()
            prjnod = m_PWBO.Clipboard().Collection
            For idx = 1 To prjnod.Count
                AddProjectNode(CStr(prjnod.Item(idx).id))
            Next

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    ''' <summary>
    ''' Empties the tree and trims imgTree back to the first CMAXIMAGE images. For example, with 9
    ''' images the loop removes indices 8, 7 and 6, keeping 0 to 5. The icon map is replaced by a
    ''' new empty collection so it matches the trimmed list.
    ''' </summary>
    Private Sub ClearProject()
        Try
            modDebug.TraceIn()

            If Not m_Disposed Then
                treeProject.Nodes.Clear()

                While imgTree.Images.Count > CMAXIMAGE
                    imgTree.Images.RemoveAt(imgTree.Images.Count - 1)
                End While
                m_ImageMapCol = New Collection
            End If
            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    ''' <summary>
    ''' Updates only the caption of an existing tree node; an unknown id is ignored.
    ''' </summary>
    Private Sub UpdateProjectNode(ByVal prjnode As PWID.IPACTwareProjectNode)
        Dim node As TreeNode

        Try
            modDebug.TraceIn()

            If m_Disposed Then
                modDebug.TraceOut(Nothing)
                Exit Sub
            End If

            node = GetNodeById(Nothing, prjnode.id)
            If Not node Is Nothing Then
                SetNodeCaption(node, prjnode)
            End If

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

#Region " Delegate for thread-safe calls to Windows Forms controls "

    ''' <summary>
    ''' These delegates are bound in New and passed to BeginInvoke so that tree changes run on the
    ''' control's UI thread.
    ''' </summary>
    Delegate Sub AddProjectNodeDelegate(ByVal id As String)
    Private m_AddProjectNodeDelegate As AddProjectNodeDelegate

    Delegate Sub DeleteProjectNodeDelegate(ByVal id As String)
    Private m_DeleteProjectNodeDelegate As DeleteProjectNodeDelegate

    Delegate Sub ClearProjectDelegate()
    Private m_ClearProjectDelegate As ClearProjectDelegate

    Delegate Sub RefreshProjectDelegate()
    Private m_RefreshProjectDelegate As RefreshProjectDelegate

    Delegate Sub UpdateProjectNodeDelegate(ByVal prjnode As PWID.IPACTwareProjectNode)
    Private m_UpdateProjectNodeDelegate As UpdateProjectNodeDelegate

#End Region


    'Restliche von IPACTwareProjectEvents implementierten Methoden dürfen hier ignoriert werden...

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            ' Fixed identifier string returned to the host for this control.
            Return "{9CC55696-5F1F-4144-A5A4-304883C72708}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            ' Localized name set by SetLanguage; it stays Nothing until SetLanguage has run.
            Return m_NameStr
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon
        Get
            ' Loads the icon embedded as a resource named "CLIPBOARD.ICO", resolved relative to
            ' this type's namespace.
            Return New System.Drawing.Icon(Me.GetType(), "CLIPBOARD.ICO")
        End Get
    End Property

    ''' <summary>
    ''' Moves do not change the clipboard tree; only tracing runs.
    ''' </summary>
    Public Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String) Implements IPACTwareProjectEvents.OnMoveProjectNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    Public Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents.OnSaveProjectNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    Public Sub OnProjectNameChanged(ByVal name As String) Implements IPACTwareProjectEvents.OnProjectNameChanged
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    ''' <summary>
    ''' Always allows the add unless tracing throws, in which case the initial False is returned.
    ''' </summary>
    Public Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean Implements IPACTwareProjectEvents.AddProjectNodeValid
        Dim status As Boolean = False

        Try
            modDebug.TraceIn()

            status = True

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

        Return status
    End Function

    ''' <summary>
    ''' Always allows the disconnect unless tracing throws, in which case the initial False is
    ''' returned.
    ''' </summary>
    Public Function DisconnectNodeValid(ByVal id As String) As Boolean Implements IPACTwareProjectEvents.DisconnectNodeValid
        Dim status As Boolean = False

        Try
            modDebug.TraceIn()

            status = True

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

        Return status
    End Function

    ''' <summary>
    ''' May be raised off the UI thread. BeginInvoke queues AddProjectNode and returns at once, so
    ''' the tree node appears later; without a window handle the call throws and the error is shown.
    ''' </summary>
    Public Sub OnAddProjectNode(ByVal refid As String, ByVal id As String) Implements IPACTwareProjectEvents.OnAddProjectNode
        Try
            modDebug.TraceIn()

            ' Only the new node's id is used; refid is not passed on.
            Me.BeginInvoke(m_AddProjectNodeDelegate, New Object() {id})

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    Public Sub OnChanged(ByVal changed As Boolean) Implements IPACTwareProjectEvents.OnChanged
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    Public Sub OnConnectNode(ByVal id As String) Implements IPACTwareProjectEvents.OnConnectNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    ''' <summary>
    ''' Disconnects do not change the clipboard tree; only tracing runs.
    ''' </summary>
    Public Sub OnDisconnectNode(ByVal id As String) Implements IPACTwareProjectEvents.OnDisconnectNode
        Try
            modDebug.TraceIn()
            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    Public Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents.OnDownloadNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    'Knoten löschen
    Public Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String) Implements IPACTwareProjectEvents.OnRemoveProjectNode
        Try
            modDebug.TraceIn()
            Me.BeginInvoke(m_DeleteProjectNodeDelegate, New Object() {id})
            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    Public Sub OnUploadNode(ByVal id As String, ByVal success As Boolean) Implements IPACTwareProjectEvents.OnUploadNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

    End Sub

    ''' <summary>
    ''' Always allows the removal unless tracing throws, in which case the initial False is
    ''' returned.
    ''' </summary>
    Public Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean Implements IPACTwareProjectEvents.RemoveProjectNodeValid
        Dim status As Boolean = False

        Try
            modDebug.TraceIn()

            status = True

            modDebug.TraceOut(Nothing)
        Catch E As Exception
            modDebug.ShowExeption(E)
        End Try

        Return status
    End Function
    ''' <summary>
    ''' Role thresholds set in Initialise: 0 observer, 1 operator, 2 maintenance, 3 planning
    ''' engineer, 4 administrator. Index 3 gates dragging out and index 2 gates dropping in.
    ''' </summary>
    Private m_UserFlags(5) As Boolean

    ''' <summary>
    ''' Order matters here. The tree is filled before the event sink is registered, so only changes
    ''' made after the refresh arrive as events. SetLanguage comes last because it needs m_PWWindow
    ''' and m_Language.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        m_PWEvent = eventsink
        ' The event sink object also serves as the hosting window, whose id is stored on the
        ' add-in.
        m_PWWindow = DirectCast(eventsink, IPACTwareWindow)

        m_Source = DirectCast(srcobj, clsAddin)
        m_Source.ClipboardWndId = m_PWWindow.id

        'Neue Languagehelper klasse benutzen
        m_Language = New PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)


        'Schnittstelle zu Project Wokbench
        m_PWBO = m_Source.PWPOUiKernel.PACTwareKernel

        RefreshProject()

        'Eventsink hinzufügen, um Veränderungen der Clipboard zu erkennen
        m_PWBO.Clipboard.AddEventSink(Me)
        m_UserFlags(0) = m_PWBO.UserRole >= PACTwareEnumUserRole.ID_USER_OBSERVER
        m_UserFlags(1) = m_PWBO.UserRole >= PACTwareEnumUserRole.ID_USER_OPERATOR
        m_UserFlags(2) = m_PWBO.UserRole >= PACTwareEnumUserRole.ID_USER_MAINTENANCE
        m_UserFlags(3) = m_PWBO.UserRole >= PACTwareEnumUserRole.ID_USER_PLANNINGENGINEER
        m_UserFlags(4) = m_PWBO.UserRole >= PACTwareEnumUserRole.ID_USER_ADMINISTRATOR
        SetLanguage()

        Return True
    End Function

    ''' <summary>
    ''' Notifies the host through the event sink before dropping references. The clipboard event
    ''' sink is removed while m_PWBO is still set, since it is needed to reach the clipboard.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Unload() As Boolean

        m_PWEvent.OnUnload()

        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Source.ClipboardWndId = ""
        m_Source = Nothing

        'EventSink entfernen
        m_PWBO.Clipboard.RemoveEventSink(Me)
        m_PWBO = Nothing
        Return True

    End Function

#Region " Global Properties to handle language change "
    ''' <summary>
    ''' Setting the language switches the LCID on the shared language object and reapplies the
    ''' texts; reading it returns that object's selected LCID.
    ''' </summary>
    Public Overrides Property IPACTwareControl_Language() As Integer
        Set(ByVal Value As Integer)
            Try
                modDebug.TraceIn()
                m_Source.MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                modDebug.TraceOut(Nothing)
            Catch e As Exception
                modDebug.ShowExeption(e)
            End Try
        End Set
        Get
            Return m_Source.MainLanguage.SelectedLCID
        End Get
    End Property
#End Region

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        m_Disposed = False
        ' Binds the thread-marshalling delegates once, after the designer has created the
        ' controls.
        m_AddProjectNodeDelegate = AddressOf AddProjectNode
        m_ClearProjectDelegate = AddressOf ClearProject
        m_DeleteProjectNodeDelegate = AddressOf DeleteProjectNode
        m_RefreshProjectDelegate = AddressOf RefreshProject
        m_UpdateProjectNodeDelegate = AddressOf UpdateProjectNode
    End Sub

    ''' <summary>
    ''' Ctrl+V without Alt or Shift pastes for maintenance users and above. The key counts as
    ''' handled only when the paste ran.
    ''' </summary>
    Private Sub treeProject_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles treeProject.KeyDown
        Dim ctrl As Boolean
        Try
            modDebug.TraceIn()
            ctrl = False
            If Not e.Alt And Not e.Shift Then
                ctrl = e.Control
            End If

            If ctrl Then
                Select Case e.KeyCode
                Case Keys.V
                    If m_PWBO.UserRole >= PACTwareEnumUserRole.ID_USER_MAINTENANCE Then
                        AddNode()
                        e.Handled = True
                    End If
                End Select
            End If
            modDebug.TraceOut(Nothing)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the tree selection to the kernel's selected clipboard node, which AddNode reads. A
    ''' node with an empty Tag clears that selection to Nothing.
    ''' </summary>
    Private Sub treeProject_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeProject.AfterSelect
        Dim clpnod As PWID.IPACTwareProjectNode

        Try
            modDebug.TraceIn()
            clpnod = Nothing
            If treeProject.SelectedNode.Tag <> "" Then
                clpnod = m_PWBO.Clipboard().GetProjectNode(CStr(treeProject.SelectedNode.Tag))
            End If
            m_PWBO.SelectedClipboardNode = clpnod
            modDebug.TraceOut(Nothing)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A drag needs the planning-engineer flag, the left button and a pointer that has left
    ''' m_DragBox. Example: with a 4 by 4 drag size and a press at (100, 50), the box covers x 98 to
    ''' 101, so the drag starts at x = 102.
    ''' </summary>
    Private Sub treeProject_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeProject.MouseMove
        If m_UserFlags(3) AndAlso e.Button = MouseButtons.Left Then

            Dim objData As Object

            If (m_DragBox <> System.Drawing.Rectangle.Empty) And _
                Not m_DragBox.Contains(e.X, e.Y) Then

                Dim node As TreeNode
                node = treeProject.GetNodeAt(New Point(e.X, e.Y))
                If Not node Is Nothing Then
                    ' The clipboard node id is passed as string data, so it arrives as text at
                    ' drop targets.
                    treeProject.DoDragDrop(node.Tag, DragDropEffects.Move)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing the box stops a later move from starting a drag without a new press.
    ''' </summary>
    Private Sub treeProject_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeProject.MouseUp
        m_DragBox = System.Drawing.Rectangle.Empty

    End Sub

    ''' <summary>
    ''' Selects the node under the pointer on any button, so right clicks also change the kernel's
    ''' selection. It then centres a drag-size box on a left press.
    ''' </summary>
    Private Sub treeProject_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeProject.MouseDown

        Dim loc As Point
        Dim selnod As TreeNode
        m_LastMouseButton = e.Button

        selnod = treeProject.GetNodeAt(New Point(e.X, e.Y))
        If Not selnod Is Nothing Then
            treeProject.SelectedNode = selnod
        End If
        If e.Button = MouseButtons.Left Then
            loc = New Point(CInt(e.X - (SystemInformation.DragSize.Width / 2)), _
                            CInt(e.Y - (SystemInformation.DragSize.Height / 2)))
            m_DragBox = New Rectangle(loc, SystemInformation.DragSize)
        Else
            m_DragBox = System.Drawing.Rectangle.Empty
        End If

    End Sub

    ''' <summary>
    ''' Offers Move only for text data naming an existing project node that is not of plant type. A
    ''' failed lookup is ignored and leaves the effect as set on entry.
    ''' </summary>
    Private Sub treeProject_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles treeProject.DragOver
        Dim prjid As String
        Dim prjnod As PWID.IPACTwareProjectNode

        Try
            modDebug.TraceIn()

            If e.Data.GetDataPresent(DataFormats.Text) Then               'If Identifier then
                prjid = CStr(e.Data.GetData(DataFormats.Text))
                prjnod = Nothing
                Try
                    prjnod = m_PWBO.Project().GetProjectNode(prjid)
                Catch ex As Exception
                End Try
                If Not prjnod Is Nothing AndAlso prjnod.Typ <> PWID.PACTwareEnumProjectNodeTyp.ID_PLANT Then
                    e.Effect = DragDropEffects.Move
                End If
            End If

            modDebug.TraceOut(Nothing)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs the maintenance flag. It copies a dropped project node into the clipboard only if its
    ''' catalogue object supports the serial-number use case; other nodes and unknown ids are
    ''' dropped silently.
    ''' </summary>
    Private Sub treeProject_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles treeProject.DragDrop
        Dim prjid As String
        Dim catnod As PWID.IPACTwareCatalogueNode
        Dim prjnod As PWID.IPACTwareProjectNode

        Try
            modDebug.TraceIn()
            If Not m_UserFlags(2) Then
                modDebug.TraceOut(Nothing)
                Exit Sub
            End If

            If e.Data.GetDataPresent(DataFormats.Text) Then               'If Identifier then
                prjid = CStr(e.Data.GetData(DataFormats.Text))
                catnod = Nothing
                prjnod = Nothing
                Try
                    prjnod = m_PWBO.Project.GetProjectNode(prjid)
                Catch ex As Exception

                End Try
                If prjnod Is Nothing Then
                Else

                    If prjnod.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_SERIALNUMBER) Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor

                        ' Adding goes through the internal project interface of the clipboard,
                        ' given the project node object itself.
                        CType(m_PWBO.Clipboard, PWID.IPACTwareProjectInt).AddProjectNode(prjnod)

                        Windows.Forms.Cursor.Current = Cursors.Default
                    End If
                End If

            End If

            modDebug.TraceOut(Nothing)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    'Baum doppelt angeklickt...
    Private Sub treeProject_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles treeProject.DoubleClick
        Try
            modDebug.TraceIn()
            If m_LastMouseButton = Windows.Forms.MouseButtons.Left Then
                Me.BeginInvoke(New AddNodeDelegate(AddressOf AddNode))
            End If
            modDebug.TraceOut(Nothing)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
            Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub
    Public Delegate Sub AddNodeDelegate()

    ''' <summary>
    ''' Uses the same paste path as Ctrl+V; AddNode checks the user role itself.
    ''' </summary>
    Private Sub btPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPaste.Click
        Try
            modDebug.TraceIn()
            AddNode()
            modDebug.TraceOut(Nothing)
        Catch ex As Exception
            modDebug.ShowExeption(ex)
            System.Windows.Forms.Cursor.Current = Cursors.Default

        End Try
    End Sub

End Class
