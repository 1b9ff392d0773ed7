''' <summary>
''' Control Device catalogue 
''' </summary>
Public Class ctrlDeviceCatalogue
    Inherits PWUtil3.ctrlPWBase
    Implements PWID.IPACTwareActionEvents,  _
               PWID.IPACTwareKernelEvents, _
               PWID.IPACTwareCatalogueNodeEvents
    '----- constants
    Private Const CINTERFACE As Integer = 0
    ''' <summary>
    ''' Slots 0 to 6 of imgTree hold fixed images that every refresh keeps. Vendor icons and
    ''' catalogue-node icons are appended after CMAXIMAGE and trimmed again at the start of each
    ''' refresh.
    ''' </summary>
    Private Const CDEVICE As Integer = 1
    Private Const CGATEWAY As Integer = 2
    Private Const CBLOCK As Integer = 3
    Private Const CGROUP As Integer = 4
    Private Const CPACTWARE As Integer = 5
    Private Const CROOT As Integer = 6
    Private Const CMAXIMAGE As Integer = 7 'count of Values for CINTERFACE - CROOT + 1

    ''' <summary>
    ''' Kind tags stored in TreeNode.Tag. Interface, device, gateway and group share their numbers
    ''' with the image slots above, so a tag is also passed straight in as an ImageIndex. Interface,
    ''' device and gateway also match the 0/1/2 kind code that UpdateNode derives from a node's
    ''' protocols.
    ''' </summary>
    Private Const CTYPE_INTERFACE As Integer = 0
    Private Const CTYPE_DEVICE As Integer = 1
    Private Const CTYPE_GATEWAY As Integer = 2
    Private Const CTYPE_BLOCK As Integer = 3
    Private Const CTYPE_GROUP As Integer = 4
    Private Const CTYPE_COMPANY As Integer = 5
    Private Const CTYPE_PROTOCOL As Integer = 6
    Private Const CTYPE_ROOT As Integer = 7

    ''' <summary>
    ''' Initialise compares its typinfo argument with these markers to choose the add-device or
    ''' catalogue-admin mode; any other value gives the plain catalogue mode.
    ''' </summary>
    Private Const CUIADDDEVICE As String = "####ADDDEVICE####"
    Private Const CUICATALOGUEADMIN As String = "####CATALOGUEADMIN####"

    ''' <summary>
    ''' Lower bounds enforced after a column resize: DevName and Vendor use the broad minimum, every
    ''' other column the narrow one.
    ''' </summary>
    Private Const BROAD_COL_MINWIDTH As Integer = 100
    Private Const NARROW_COL_MINWIDTH As Integer = 50

    ''' <summary>
    ''' Height of the bottom panel: admin mode drops the description labels, so it uses the smaller
    ''' value.
    ''' </summary>
    Private Const BOTTOMAREA_NORMAL_HEIGHT As Integer = 56 ' das rote Label und Buttons
    Private Const BOTTOMAREA_ADMIN_HEIGHT As Integer = 49  ' ohne die roten Label

    ''' <summary>
    ''' Separates the levels of a saved tree path: a carriage return cannot occur in a node text
    ''' typed on one line.
    ''' </summary>
    Private Const CNODE_PATH_DELIMITER As String = ControlChars.Cr

    '----- members
    Private m_AddDevice As Boolean
    ''' <summary>
    ''' Exactly one of m_AddDevice, m_CatalogueAdmin and m_DevCatalogue is True after Initialise,
    ''' and most of the UI branches on them.
    ''' </summary>
    Private m_CatalogueAdmin As Boolean
    Private m_DevCatalogue As Boolean
    Private m_TreeViewVisible As Boolean
    Private m_TreeViewWidth As Integer
    Private m_ShowHidden As Boolean
    ''' <summary>
    ''' Sort order and column last used on flxModule: updated by AfterSort, persisted in
    ''' SaveSettings and reapplied after each list rebuild.
    ''' </summary>
    Private m_SortOrder As C1.Win.C1FlexGrid.SortFlags  ' Sortierreihenfolge der Catalogue 
    Private m_SortColName As String
    ''' <summary>
    ''' Device picked in add-device mode; it reaches the kernel only when OK is pressed.
    ''' </summary>
    Private m_CatalogNode As PWID.IPACTwareCatalogueNode
    ''' <summary>
    ''' Set by ValidateCheck once any row's check differs from its node's Visible flag; the admin OK
    ''' button applies and saves only when it is True.
    ''' </summary>
    Private m_CatalogChanged As Boolean = False
    ''' <summary>
    ''' Pending visibility per catalogue node, keyed by the node object itself: it survives list
    ''' rebuilds, so a check made under one tree node still shows under another.
    ''' </summary>
    Private m_ChangedCatNodesHTable As Hashtable
    ''' <summary>
    ''' Set when a catalogue node reports a visibility change; tree selection, tab clicks and
    ''' catalogue selection then rebuild the trees before doing their own work.
    ''' </summary>
    Private m_bDirty As Boolean = False
    Private m_AllDevicesStr As String
    Private m_DriverStr As String
    Private m_DeviceStr As String
    Private m_GatewayStr As String
    Private m_NoDevicesStr As String
    ''' <summary>
    ''' Indexed by the CTYPE_ tags 0 to 7. SetLanguage fills every slot except the one for
    ''' CTYPE_PROTOCOL.
    ''' </summary>
    Private m_TypeDescriptionStr(CMAXIMAGE) As String

    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    Private m_Source As clsAddin
    Private m_PWBO As PWID.IPACTwareKernel
    ''' <summary>
    ''' Maps a catalogue node id to the imgTree index of that node's own icon; rebuilt in the
    ''' group-tree pass of RefreshCataloague and read by UpdateNode.
    ''' </summary>
    Private m_ImageMapCol As Collection
    ''' <summary>
    ''' Drag state: the box around the left-button press point and the grid row pressed. A row above
    ''' 0 means a drag may still start.
    ''' </summary>
    Private m_DragBox As Rectangle
    ''' <summary>
    ''' Minus one means no drag is armed; row 0 is the header, so only values above 0 count as a
    ''' pressed data row.
    ''' </summary>
    Private m_DragMouseRow As Integer = -1
    Private m_LastMouseButton As MouseButtons = 0
    Private m_Language As PWUtil3.clsControlLanguageHelper

    Private m_NameStr As String
    ''' <summary>
    ''' Protocol names keyed by protocol id, in first-seen order. GetProtocolIdForTreeNode uses it
    ''' to map a protocol tree node back to its id.
    ''' </summary>
    Private m_ColProt As PWUtil3.clsCollection
    ''' <summary>
    ''' Reentrancy flag owned by Interact. While it is set, nested guarded handlers skip their work
    ''' instead of running inside another one.
    ''' </summary>
    Private m_InteractionBlocked As Boolean
    Private m_LastCursor As Cursor
    ''' <summary>
    ''' Entry n is True when the kernel user role is at least n+1. Entry 3 allows adding and
    ''' dragging devices; entry 4 allows showing hidden devices.
    ''' </summary>
    Private m_UserFlags(5) As Boolean
    ''' <summary>
    ''' True until the first parent-visibility change, which applies the tree width loaded from
    ''' settings once.
    ''' </summary>
    Private m_TrewViewWidthInit As Boolean = True

    ''' <summary>
    ''' Adds offline node to project
    ''' </summary>
    Public Delegate Sub AddNodeDelegate()
    ''' <summary>
    ''' Adds the selected catalogue device to the project, under the selected project node or at the
    ''' top when no project node is selected, with a fresh GUID as instance id. It does nothing
    ''' without the add permission (role flag 3) or without a selected catalogue node.
    ''' </summary>
    Private Sub AddNode()
        Try
            Call TraceIn()
            Dim strParentId As String = ""

            If m_UserFlags(3) AndAlso Not m_PWBO.SelectedCatalogueNode Is Nothing Then
                ' An empty parent id is passed through when no project node is selected.
                If Not m_PWBO.SelectedProjectNode Is Nothing Then strParentId = DirectCast(m_PWBO.SelectedProjectNode, PWID.IPACTwareDescriptor).id
                m_PWBO.Project.AddProjectNode(strParentId, "", DirectCast(m_PWBO.SelectedCatalogueNode, PWID.IPACTwareDescriptor).id, PWUtil3.clsGuid.GetGuid())
            End If

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update info
    ''' </summary>
    ''' <param name="tree"></param>
    Private Sub SetTreeInfo(ByVal tree As TreeView)
        ' Fills the path and description labels from the tree's selection, and clears both when
        ' nothing is selected.
        If tree.SelectedNode Is Nothing Then
            lblPath.Text = ""
            lblDesc.Text = ""
        Else
            Dim strDesc As String
            Dim Node As TreeNode

            Node = tree.SelectedNode
            lblPath.Text = " " & Node.FullPath
            ToolTip.SetToolTip(lblPath, Node.FullPath)
            ' The root node shows its own type text. In the protocol tree every other node gets no
            ' description.
            If IsNothing(Node.Parent) Then
                strDesc = m_TypeDescriptionStr(Node.Tag)
            ElseIf tree Is treeProtocoll Then
                strDesc = ""
            Else
                strDesc = m_TypeDescriptionStr(Node.Tag)
                ' Directly under the root, vendor and group nodes prefix their own text, e.g.
                ' vendor "X" gives "X " plus the vendor type text. A kind node lower down is
                ' prefixed with its parent's text, e.g. Device under vendor "X" gives "X " plus
                ' the device type text.
                If Node.Parent.Tag = CTYPE_ROOT Then
                    If Node.Tag = CTYPE_COMPANY Or Node.Tag = CTYPE_GROUP Then strDesc = Node.Text & " " & strDesc
                Else
                    If Node.Tag = CTYPE_GROUP Then strDesc = Node.Text & " " & strDesc
                    strDesc = Node.Parent.Text & " " & strDesc
                End If
            End If

            lblDesc.Text = strDesc
            Node = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Updates texts in other language
    ''' </summary>
    ''' <param name="refreshcatalogueflag">Refrechs catlaloque</param>
    Private Sub SetLanguage(Optional ByVal refreshcatalogueflag As Boolean = True)
        ' Reloads every user-visible text from the main language table, falling back to the
        ' built-in defaults. When the flag is set, it also rebuilds the trees so their node texts
        ' follow the new language.
        Dim Section As String
        Dim Text As String

        Call m_Language.Update()

        ' The section name is the runtime class name, so the language file keys are grouped per
        ' control class.
        Section = TypeName(Me)

        m_AllDevicesStr = m_Source.MainLanguage.GetString(Section, "AllDevices", "Alle Geräte")
        m_DriverStr = m_Source.MainLanguage.GetString(Section, "Driver", "Treiber")
        m_DeviceStr = m_Source.MainLanguage.GetString(Section, "Device", "Gerät")
        m_GatewayStr = m_Source.MainLanguage.GetString(Section, "Gateway", "Gateway")
        m_NoDevicesStr = m_Source.MainLanguage.GetString(Section, "NoDevices", "Keine Geräte zum Auswahl")

        ' Descriptions are looked up under keys "Type0" to "Type7", built from the kind tag
        ' number.
        m_TypeDescriptionStr(CTYPE_INTERFACE) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_INTERFACE)), "Treiber")
        m_TypeDescriptionStr(CTYPE_DEVICE) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_DEVICE)), "Gerät(e)")
        m_TypeDescriptionStr(CTYPE_GATEWAY) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_GATEWAY)), "Gateway(s)")
        m_TypeDescriptionStr(CTYPE_BLOCK) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_BLOCK)), "Blockgerät(e)")
        m_TypeDescriptionStr(CTYPE_GROUP) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_GROUP)), "DTM Komponente(n)")
        m_TypeDescriptionStr(CTYPE_COMPANY) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_COMPANY)), "DTM Komponente(n)")
        m_TypeDescriptionStr(CTYPE_ROOT) = m_Source.MainLanguage.GetString(Section, "Type" & Trim(Str(CTYPE_ROOT)), "Alle Geräte")

        TabPageCompany.Title = m_Source.MainLanguage.GetString(Section, "TabPageCompany", "Hersteller")
        TabPageTyp.Title = m_Source.MainLanguage.GetString(Section, "TabPageTyp", "Typ")
        TabPageGroup.Title = m_Source.MainLanguage.GetString(Section, "TabPageGroup", "Gruppe")
        TabPageProtocol.Title = m_Source.MainLanguage.GetString(Section, "TabPageProtocol", "Protokoll")

        ' The window caption changes only in the two dialog modes; the plain catalogue keeps the
        ' caption it already has.
        If m_AddDevice Then
            m_PWWindow.Caption = m_Source.MainLanguage.GetString(Section, "AddDevice", "Gerät für")
        ElseIf m_CatalogueAdmin Then
            m_PWWindow.Caption = m_Source.MainLanguage.GetString(Section, "CatalogueAdmin", "Gerätekatalog Verwaltung")
        End If

        Text = m_Source.MainLanguage.GetString(Section, "flxModuleDevName", "Gerät")
        ' Row 0 is the grid header, so these calls set column titles. The column menu items reuse
        ' the same texts.
        flxModule.SetData(0, "DevName", Text)
        Text = m_Source.MainLanguage.GetString(Section, "flxModuleProtocol", "Protokoll")
        flxModule.SetData(0, "Protocol", Text)
        mnColumnProtocol.Text = Text
        Text = m_Source.MainLanguage.GetString(Section, "flxModuleVendor", "Hersteller")
        flxModule.SetData(0, "Vendor", Text)
        mnColumnVendor.Text = Text
        Text = m_Source.MainLanguage.GetString(Section, "flxModuleDevGroup", "Gruppe")
        flxModule.SetData(0, "DevGroup", Text)
        mnColumnGroup.Text = Text
        Text = m_Source.MainLanguage.GetString(Section, "flxModuleDevVersion", "Geräte-Version")
        flxModule.SetData(0, "DevVersion", Text)
        mnColumnDevVersion.Text = Text

        mnModuleInfo.Text = m_Source.MainLanguage.GetString(Section, "mnModuleInfo", "&Info")
        mnModuleAdd.Text = m_Source.MainLanguage.GetString(Section, "mnModuleAdd", "&Hinzufügen")

        TitleBar1.Text = m_Source.MainLanguage.GetString(Section, "TitleBar1", "Baum-Ansicht")

        ' The cast needs m_Source to implement the information interface; Initialise has already
        ' set m_Source.
        m_NameStr = DirectCast(m_Source, PWID.IPACTwareInfomation).Name

        If refreshcatalogueflag Then
            Call RefreshCataloague()
        End If

    End Sub

    ''' <summary>
    ''' Refreshes cat
    ''' 
    ''' </summary>
    Private Sub RefreshCataloague()
        ' Rebuilds all four trees (vendor, group, kind, protocol) from the kernel catalogue and
        ' reselects the node that was selected before, by path. It skips private nodes, and skips
        ' hidden ones unless show-hidden is on and the role allows it. It runs under the Interact
        ' guard and returns at once when another guarded operation is active.
        Try
            Dim Catnode As PWID.IPACTwareCatalogueNode
            Dim ColVendor As PWUtil3.clsCollection
            Dim ColGroup As PWUtil3.clsCollection
            Dim ColType As PWUtil3.clsCollection
            Dim ColProt As PWUtil3.clsCollection
            Dim catalogue As PWID.IPACTwareCatalogueNodeCollection
            Dim lDrivers As Long
            Dim lDevices As Long
            Dim lGateways As Long
            Dim bNewGroup As Boolean
            Dim strGroup As String
            Dim lGroupImage As Long
            Dim hImage As Integer
            Dim img As Image
            Dim strIconName As String
            Dim i As Integer
            Dim j As Integer
            Dim strProtocol As String
            Dim nodRoot As TreeNode
            Dim nodSub As TreeNode
            Dim Prot As PWID.IPACTwareProtocol
            Dim Protocols As PWID.IPACTwareProtocolCollection
            Dim ivor As Integer
            Dim strVendor As String
            Dim NodeVendor As TreeNode
            Dim bShowHidden As Boolean
            Dim strNodePath As String
            Dim Tree As TreeView

            Call TraceIn()

            If Not Interact(True) Then
                Call TraceOut()
                Exit Sub
            End If

            ' Starting a fresh id-to-image map, because the icon slots it pointed to are removed
            ' just below.
            m_ImageMapCol = New Collection

            'only access the treeview colleciton one time, this fastens the refresh process
            With imgTree.Images
                ' Removes every appended icon: with 7 fixed images and 12 in the list, slots 7 to
                ' 11 go and 0 to 6 stay.
                While .Count > CMAXIMAGE
                    .RemoveAt(CMAXIMAGE)
                End While
            End With

            Tree = GetActivatedTree()

            strNodePath = ""
            If Not IsNothing(Tree) Then
                If Not IsNothing(Tree.SelectedNode) Then
                    nodSub = Tree.SelectedNode
                    hImage = 0
                    ' Walks from the selection up to the root and prepends one path element per
                    ' level: the numeric tag for kind and root nodes, the text otherwise. Root,
                    ' vendor "X", Device gives "7", "X", "1", each followed by the delimiter, so
                    ' the string ends with an empty element.
                    While Not IsNothing(nodSub)
                        If nodSub.Tag = CTYPE_INTERFACE Or _
                        nodSub.Tag = CTYPE_DEVICE Or _
                        nodSub.Tag = CTYPE_GATEWAY Or _
                        nodSub.Tag = CTYPE_BLOCK Or _
                        nodSub.Tag = CTYPE_ROOT Then
                            strNodePath = nodSub.Tag & CNODE_PATH_DELIMITER & strNodePath
                        Else
                            strNodePath = nodSub.Text & CNODE_PATH_DELIMITER & strNodePath
                        End If
                        nodSub = nodSub.Parent
                        hImage = hImage + 1
                    End While
                    nodSub = Nothing
                End If
            End If

            catalogue = m_PWBO.Catalogue
            ' Hidden nodes are included only when the user asked for them and the role allows it
            ' (flag 4).
            bShowHidden = m_ShowHidden And m_UserFlags(4)
            ' The check-box column appears only in admin mode, where it edits node visibility.
            flxModule.Cols("CheckBox").Visible = m_CatalogueAdmin

            'Drives / Device / Getway
            treeTyp.Sorted = True
            ' Each tree is cleared and refilled with layout suspended. SelectedNode is reset
            ' first, so the clear does not leave a stale selection.
            treeTyp.SuspendLayout()
            treeTyp.SelectedNode = Nothing
            treeTyp.Nodes.Clear()
            nodRoot = treeTyp.Nodes.Add(m_AllDevicesStr)
            With nodRoot
                .ImageIndex = CROOT
                .SelectedImageIndex = CROOT
                .Tag = CTYPE_ROOT
            End With

            With nodRoot.Nodes
                lDevices = 0
                lGateways = 0
                lDrivers = 0
                j = 1
                ' A node with required and supported protocols is a gateway, one with only
                ' required protocols is a device, one with only supported protocols is a driver,
                ' and one with neither is not counted. The scan stops once all three kinds have
                ' been seen, because only presence matters.
                While j <= catalogue.Count
                    Catnode = catalogue.Item(j)
                    If Not Catnode.PrivateNode And (Catnode.Visible Or bShowHidden) Then
                        If Catnode.RequiredProtocols.Count > 0 Then
                            If Catnode.SupportedProtocols.Count > 0 Then
                                lGateways = lGateways + 1
                            Else
                                lDevices = lDevices + 1
                            End If
                        ElseIf Catnode.SupportedProtocols.Count > 0 Then
                            lDrivers = lDrivers + 1
                        End If
                        If lDrivers > 0 And lDevices > 0 And lGateways > 0 Then Exit While
                    End If
                    j = j + 1
                End While

                ' A kind child is added only when at least one catalogue node of that kind was
                ' counted, so empty kinds never appear.
                If lDrivers > 0 Then
                    nodSub = .Add(m_DriverStr)
                    With nodSub
                        .ImageIndex = CTYPE_INTERFACE
                        .SelectedImageIndex = CTYPE_INTERFACE
                        .Tag = CTYPE_INTERFACE
                    End With
                End If
                If lGateways > 0 Then
                    nodSub = .Add(m_GatewayStr)
                    With nodSub
                        .ImageIndex = CTYPE_GATEWAY
                        .SelectedImageIndex = CTYPE_GATEWAY
                        .Tag = CTYPE_GATEWAY
                    End With
                End If

                If lDevices > 0 Then
                    nodSub = .Add(m_DeviceStr)
                    With nodSub
                        .ImageIndex = CTYPE_DEVICE
                        .SelectedImageIndex = CTYPE_DEVICE
                        .Tag = CTYPE_DEVICE
                    End With
                End If
            End With

            nodRoot.Expand()
            treeTyp.ResumeLayout(False)

            ' Drives / Device / Getway
            treeCompany.Sorted = True
            treeCompany.SuspendLayout()
            treeCompany.SelectedNode = Nothing
            treeCompany.Nodes.Clear()
            ' ColVendor.Add returns True only on the first occurrence of a key, which makes it a
            ' distinct-vendor filter.
            ColVendor = New PWUtil3.clsCollection
            nodRoot = treeCompany.Nodes.Add(m_AllDevicesStr)
            With nodRoot
                .ImageIndex = CROOT
                .SelectedImageIndex = CROOT
                .Tag = CTYPE_ROOT
            End With

            With nodRoot.Nodes
                i = 1
                While i <= catalogue.Count
                    Catnode = catalogue.Item(i)
                    If Not Catnode.PrivateNode And (Catnode.Visible Or bShowHidden) Then
                        bNewGroup = ColVendor.Add(Catnode.Vendor, Catnode.Vendor)
                        If bNewGroup Then
                            strVendor = Catnode.Vendor
                            nodSub = .Add(strVendor)
                            ' The vendor icon file name comes from the icon ini file's VENDORICONS
                            ' section. A missing entry or an image that fails to load falls back
                            ' to the fixed image at index CTYPE_COMPANY.
                            strIconName = PWUtil3.clsInifile.GetSettingIni(m_Source.PACTware.Path & "ICONS\ICONS.INI", "VENDORICONS", Catnode.Vendor, "")
                            If strIconName <> "" Then
                                Try
                                    ' The file image is copied into a new Bitmap and the original
                                    ' is disposed, so the file is not kept open by the image list.
                                    Using imgFile As Image = Image.FromFile(m_Source.PACTware.Path & "ICONS\" & strIconName)
                                        img = New Bitmap(imgFile)
                                    End Using
                                    imgTree.Images.Add(img)
                                    lGroupImage = imgTree.Images.Count - 1
                                Catch exImg As Exception
                                    'uebernehme errors
                                    lGroupImage = CTYPE_COMPANY
                                End Try
                            Else
                                lGroupImage = CTYPE_COMPANY
                            End If
                            With nodSub
                                .ImageIndex = lGroupImage
                                .SelectedImageIndex = lGroupImage
                                .Tag = CTYPE_COMPANY
                            End With
                            NodeVendor = nodSub

                            With NodeVendor.Nodes
                                ColGroup = New PWUtil3.clsCollection
                                ColType = New PWUtil3.clsCollection
                                lDevices = 0
                                lGateways = 0
                                lDrivers = 0
                                ' Scanning starts at the vendor's first occurrence i, because
                                ' earlier entries cannot have this vendor. It counts the kinds for
                                ' this vendor and stops early once all three are present.
                                j = i
                                While j <= catalogue.Count
                                    Catnode = catalogue.Item(j)
                                    If Catnode.Vendor = strVendor Then
                                        ' ColGroup and ColType are filled here but not read later
                                        ' in this method.
                                        Call ColGroup.Add(Catnode.Group, Catnode.Group)
                                        ColProt = New PWUtil3.clsCollection
                                        Protocols = Catnode.RequiredProtocols
                                        For ivor = 1 To Protocols.Count
                                            strProtocol = Protocols.Item(ivor).Name
                                            Call ColType.Add(Protocols.Item(ivor), strProtocol)
                                        Next
                                        Protocols = Catnode.SupportedProtocols
                                        For ivor = 1 To Protocols.Count
                                            strProtocol = Protocols.Item(ivor).Name
                                            Call ColType.Add(Protocols.Item(ivor), strProtocol)
                                        Next
                                        If Catnode.RequiredProtocols.Count > 0 Then
                                            If Catnode.SupportedProtocols.Count > 0 Then
                                                lGateways = lGateways + 1
                                            Else
                                                lDevices = lDevices + 1
                                            End If
                                        ElseIf Catnode.SupportedProtocols.Count > 0 Then
                                            lDrivers = lDrivers + 1
                                        End If
                                        If lDrivers > 0 And lDevices > 0 And lGateways > 0 Then
                                            Exit While
                                        End If
                                    End If
                                    j = j + 1
                                End While

                                With NodeVendor.Nodes
                                    If lDrivers > 0 Then
                                        nodSub = .Add(m_DriverStr)
                                        With nodSub
                                            .ImageIndex = CTYPE_INTERFACE
                                            .SelectedImageIndex = CTYPE_INTERFACE
                                            .Tag = CTYPE_INTERFACE
                                        End With
                                    End If
                                    If lGateways > 0 Then
                                        nodSub = .Add(m_GatewayStr)
                                        With nodSub
                                            .ImageIndex = CTYPE_GATEWAY
                                            .SelectedImageIndex = CTYPE_GATEWAY
                                            .Tag = CTYPE_GATEWAY
                                        End With
                                    End If
                                    If lDevices > 0 Then
                                        nodSub = .Add(m_DeviceStr)
                                        With nodSub
                                            .ImageIndex = CTYPE_DEVICE
                                            .SelectedImageIndex = CTYPE_DEVICE
                                            .Tag = CTYPE_DEVICE
                                        End With
                                    End If
                                End With
                            End With
                        End If
                    End If
                    i = i + 1
                End While
            End With

            nodRoot.Expand()
            treeCompany.ResumeLayout(False)

            ' Drives / Device / Getway
            treeProtocoll.Sorted = True
            treeProtocoll.SuspendLayout()
            treeProtocoll.SelectedNode = Nothing
            treeProtocoll.Nodes.Clear()
            ' Collects every distinct protocol, keyed by protocol id, from the required and
            ' supported lists of the listed nodes. Protocols that share a name but differ in id
            ' become separate tree nodes.
            ColProt = New PWUtil3.clsCollection
            nodRoot = treeProtocoll.Nodes.Add(m_AllDevicesStr)
            With nodRoot
                .ImageIndex = CROOT
                .SelectedImageIndex = CROOT
                .Tag = CTYPE_ROOT
            End With

            With nodRoot.Nodes
                i = 1
                While i <= catalogue.Count
                    Catnode = catalogue.Item(i)
                    If Not Catnode.PrivateNode And (Catnode.Visible Or bShowHidden) Then
                        For ivor = 1 To Catnode.RequiredProtocols.Count
                            Prot = Catnode.RequiredProtocols.Item(ivor)
                            ColProt.Add(Prot, Prot.Id)
                        Next ivor
                        For ivor = 1 To Catnode.SupportedProtocols.Count
                            Prot = Catnode.SupportedProtocols.Item(ivor)
                            ColProt.Add(Prot, Prot.Id)
                        Next ivor
                    End If
                    i = i + 1
                End While

                ' m_ColProt gets the protocols in the same order as the tree nodes are added.
                ' GetProtocolIdForTreeNode relies on this to tell same-named protocol nodes apart.
                m_ColProt = New PWUtil3.clsCollection
                For i = 1 To ColProt.Count
                    Prot = ColProt.Item(i)
                    m_ColProt.Add(Prot.Name, Prot.Id)
                    nodSub = .Add(Prot.Name)
                    With nodSub
                        .ImageIndex = CGROUP
                        .SelectedImageIndex = CGROUP
                        .Tag = CTYPE_PROTOCOL
                    End With

                    With nodSub.Nodes
                        lDevices = 0
                        lGateways = 0
                        lDrivers = 0
                        j = 1
                        ' For one protocol P, kinds are counted over the whole catalogue. A node
                        ' requiring P counts as a gateway if it also supports something, otherwise
                        ' as a device. A node that does not require P, or requires nothing, is
                        ' checked against its supported list: it counts as a gateway when it
                        ' requires other protocols, otherwise as a driver.
                        While j <= catalogue.Count
                            Catnode = catalogue.Item(j)
                            bNewGroup = False
                            For ivor = 1 To Catnode.RequiredProtocols.Count
                                If Prot.Id = Catnode.RequiredProtocols.Item(ivor).Id Then
                                    bNewGroup = True
                                    Exit For
                                End If
                            Next
                            If bNewGroup Then
                                If Catnode.SupportedProtocols.Count > 0 Then
                                    lGateways = lGateways + 1
                                Else
                                    lDevices = lDevices + 1
                                End If
                            End If
                            If Catnode.RequiredProtocols.Count = 0 Or Not bNewGroup Then
                                For ivor = 1 To Catnode.SupportedProtocols.Count
                                    If Prot.Id = Catnode.SupportedProtocols.Item(ivor).Id Then
                                        If Catnode.RequiredProtocols.Count > 0 Then
                                            lGateways = lGateways + 1
                                        Else
                                            lDrivers = lDrivers + 1
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                            j = j + 1
                        End While

                        With nodSub.Nodes
                            If lDrivers > 0 Then
                                nodSub = .Add(m_DriverStr)
                                With nodSub
                                    .ImageIndex = CTYPE_INTERFACE
                                    .SelectedImageIndex = CTYPE_INTERFACE
                                    .Tag = CTYPE_INTERFACE
                                End With
                            End If
                            If lGateways > 0 Then
                                nodSub = .Add(m_GatewayStr)
                                With nodSub
                                    .ImageIndex = CTYPE_GATEWAY
                                    .SelectedImageIndex = CTYPE_GATEWAY
                                    .Tag = CTYPE_GATEWAY
                                End With
                            End If
                            If lDevices > 0 Then
                                nodSub = .Add(m_DeviceStr)
                                With nodSub
                                    .ImageIndex = CTYPE_DEVICE
                                    .SelectedImageIndex = CTYPE_DEVICE
                                    .Tag = CTYPE_DEVICE
                                End With
                            End If
                        End With
                    End With
                Next
            End With

            nodRoot.Expand()
            treeProtocoll.ResumeLayout(False)

            ' Drives / Device / Getway
            treeGroup.Sorted = True
            treeGroup.SuspendLayout()
            treeGroup.SelectedNode = Nothing
            treeGroup.Nodes.Clear()
            ColGroup = New PWUtil3.clsCollection
            nodRoot = treeGroup.Nodes.Add(m_AllDevicesStr)
            With nodRoot
                .ImageIndex = CROOT
                .SelectedImageIndex = CROOT
                .Tag = CTYPE_ROOT
            End With

            With nodRoot.Nodes
                i = 1
                While i <= catalogue.Count
                    Catnode = catalogue.Item(i)
                    If Not Catnode.PrivateNode And (Catnode.Visible Or bShowHidden) Then
                        ' Nodes with their own icon get an appended image slot, mapped by node id,
                        ' for UpdateNode to use in the grid.
                        If Not Catnode.Icon Is Nothing Then
                            imgTree.Images.Add(Catnode.Icon)
                            lGroupImage = imgTree.Images.Count - 1
                            m_ImageMapCol.Add(lGroupImage, DirectCast(Catnode, PWID.IPACTwareDescriptor).id)
                        End If
                        ' Group nodes are made once per distinct group name, in the same way as
                        ' vendors above; their kind children are counted from the first occurrence
                        ' onward.
                        bNewGroup = ColGroup.Add(Catnode.Group, Catnode.Group)
                        If bNewGroup Then
                            strGroup = Catnode.Group
                            nodSub = .Add(strGroup)
                            With nodSub
                                .ImageIndex = CTYPE_GROUP
                                .SelectedImageIndex = CTYPE_GROUP
                                .Tag = CTYPE_GROUP
                            End With

                            With nodSub.Nodes
                                lDevices = 0
                                lGateways = 0
                                lDrivers = 0
                                j = i
                                While j <= catalogue.Count
                                    Catnode = catalogue.Item(j)
                                    If Catnode.Group = strGroup Then
                                        If Catnode.RequiredProtocols.Count > 0 Then
                                            If Catnode.SupportedProtocols.Count > 0 Then
                                                lGateways = lGateways + 1
                                            Else
                                                lDevices = lDevices + 1
                                            End If
                                        ElseIf Catnode.SupportedProtocols.Count > 0 Then
                                            lDrivers = lDrivers + 1
                                        End If
                                        If lDrivers > 0 And lDevices > 0 And lGateways > 0 Then
                                            Exit While
                                        End If
                                    End If
                                    j = j + 1
                                End While

                                With nodSub.Nodes
                                    If lDrivers > 0 Then
                                        nodSub = .Add(m_DriverStr)
                                        With nodSub
                                            .ImageIndex = CTYPE_INTERFACE
                                            .SelectedImageIndex = CTYPE_INTERFACE
                                            .Tag = CTYPE_INTERFACE
                                        End With
                                    End If
                                    If lGateways > 0 Then
                                        nodSub = .Add(m_GatewayStr)
                                        With nodSub
                                            .ImageIndex = CTYPE_GATEWAY
                                            .SelectedImageIndex = CTYPE_GATEWAY
                                            .Tag = CTYPE_GATEWAY
                                        End With
                                    End If
                                    If lDevices > 0 Then
                                        nodSub = .Add(m_DeviceStr)
                                        With nodSub
                                            .ImageIndex = CTYPE_DEVICE
                                            .SelectedImageIndex = CTYPE_DEVICE
                                            .Tag = CTYPE_DEVICE
                                        End With
                                    End If
                                End With
                            End With
                        End If
                    End If
                    i = i + 1
                End While
            End With

            nodRoot.Expand()
            treeGroup.ResumeLayout(False)

            ' Add-device mode always opens on the kind tab. Otherwise the current tab is kept, and
            ' setting it again gives GetActivatedTree a tree to use in SelectNode.
            If m_AddDevice Then
                Call SelectTab(TabPageTyp)
            Else
                Call SelectTab(tabSort.SelectedTab)
            End If

            m_bDirty = False

            ' Tries to restore the previous path. If it no longer exists, e.g. the vendor was
            ' hidden, the root is selected instead, which lists all shown devices.
            If Not SelectNode(strNodePath) Then Call SelectNode("")

            Call Interact(False)
            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Activare tab
    ''' </summary>
    ''' <param name="Tab"></param>
    Private Sub SelectTab(ByVal Tab As Crownwood.DotNetMagic.Controls.TabPage)
        ' Sets the active tab; GetActivatedTree maps its index to a tree.
        tabSort.SelectedTab = Tab
    End Sub

    ''' <summary>
    ''' gets active tree 
    ''' </summary>
    ''' <returns></returns>
    Private Function GetActivatedTree() As TreeView
        ' Tab order is vendor, group, kind, protocol. Any other index yields Nothing.
        Select Case tabSort.SelectedIndex
            Case 0 : Return treeCompany
            Case 1 : Return treeGroup
            Case 2 : Return treeTyp
            Case 3 : Return treeProtocoll
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Selects node
    ''' </summary>
    ''' <param name="path">Path to node</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SelectNode(ByVal path As String) As Boolean
        ' Walks a path made by RefreshCataloague down the active tree from its root and selects
        ' the node reached, or no node if a level has no match. It returns True when a node was
        ' found and always refreshes the device list afterwards. An empty path selects the root.
        Dim NodePath() As String
        Dim Node As TreeNode
        Dim Tree As TreeView
        Dim SubCatType As Integer
        Dim SubStr As String
        Dim iPnt As Integer
        Dim bOk As Boolean

        Try
            Call TraceIn()
            bOk = False
            Tree = GetActivatedTree()

            If Tree.GetNodeCount(False) > 0 Then

                NodePath = path.Split(CNODE_PATH_DELIMITER)

                Node = Tree.Nodes(0)

                ' Numeric elements match a child by kind tag and other elements match by text. The
                ' root tag and empty elements leave the current node unchanged, which absorbs the
                ' leading root tag and the trailing empty element.
                For iPnt = 0 To NodePath.Length - 1
                    If IsNumeric(NodePath(iPnt)) Then
                        SubCatType = Integer.Parse(NodePath(iPnt))
                        If SubCatType <> CTYPE_ROOT Then
                            Node = Node.FirstNode
                            While Not IsNothing(Node)
                                If Node.Tag = SubCatType Then
                                    Exit While
                                Else
                                    Node = Node.NextNode
                                End If
                            End While
                        End If
                    Else
                        SubStr = NodePath(iPnt)
                        If SubStr.Length > 0 Then
                            Node = Node.FirstNode
                            While Not IsNothing(Node)
                                If Node.Text = SubStr Then
                                    Exit While
                                Else
                                    Node = Node.NextNode
                                End If
                            End While
                        End If
                    End If
                    ' Once a level has no matching child, the walk stops and the selection is
                    ' cleared.
                    If IsNothing(Node) Then Exit For
                Next iPnt

                bOk = Not IsNothing(Node)

                ' The assignment is skipped when the node is already selected, so no extra
                ' AfterSelect event is raised.
                If Tree.SelectedNode IsNot Node Then
                    Tree.SelectedNode = Node
                End If
            End If

            Call UpdateNode(Tree)

            Return bOk
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Desects Node
    ''' </summary>
    Private Sub DisselectNode()
        ' Clears the active tree's selection and empties the list through UpdateNode.
        Try
            Call TraceIn()
            Dim Tree As TreeView

            Tree = GetActivatedTree()
            Tree.SelectedNode = Nothing

            Call UpdateNode(Tree)

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' UPdates node
    ''' </summary>
    ''' <param name="tree"></param>
    ''' <remarks></remarks>
    Private Sub UpdateNode(ByRef tree As TreeView)
        ' Rebuilds the device grid for the selected tree node. The path to the node becomes
        ' filters on vendor, group, protocol id and kind, and every shown catalogue node that
        ' passes them gets a row. Afterwards the grid is re-sorted and the kernel's selected
        ' catalogue node is reselected.
        Dim hGroup As Integer
        Dim flxRow As C1.Win.C1FlexGrid.Row
        Dim ivor As Integer
        Dim icat As Integer
        Dim ide As Integer
        Dim Catnode As PWID.IPACTwareCatalogueNode
        Dim catalogue As PWID.IPACTwareCatalogueNodeCollection
        Dim strParent As String
        Dim lGroup As Long
        Dim strGroup As String
        Dim lProtocol As Long
        Dim bShowHidden As Boolean
        Dim strPath As String
        Dim DevTyp As PWUtil3.clsXml
        Dim strProtocols As String
        Dim Prot As PWID.IPACTwareProtocol
        Dim SelectedProt As PWID.IPACTwareProtocol
        Dim Protocols As PWID.IPACTwareProtocolCollection
        Dim sVersDate As String
        Dim bSelect As Boolean

        Try
            Call TraceIn()

            Call SetTreeInfo(tree)

            flxModule.SuspendLayout()
            ' Keeps only the header row; with no tree selection the grid stays empty.
            flxModule.Rows.Count = 1
            If Not tree.SelectedNode Is Nothing Then
                bShowHidden = m_ShowHidden And m_UserFlags(4)
                strGroup = ""
                strParent = ""
                lGroup = -1
                strPath = ""
                ' Filter derivation: a vendor node sets strGroup, a group node sets strParent, a
                ' protocol node sets strPath to the protocol id, and a kind node sets lGroup to
                ' its tag. The parent of a kind node adds its own filter. Device under vendor "X"
                ' gives strGroup "X" and lGroup 1; the root sets nothing.
                With tree.SelectedNode
                    If Not .Parent Is Nothing Then
                        If .Parent.Tag = CTYPE_ROOT Then
                            If .Tag = CTYPE_COMPANY Then
                                strGroup = .Text
                            ElseIf .Tag = CTYPE_GROUP Then
                                strParent = .Text
                            ElseIf .Tag = CTYPE_PROTOCOL Then
                                strPath = GetProtocolIdForTreeNode(tree.SelectedNode)
                            Else
                                lGroup = .Tag
                            End If
                        Else
                            If .Tag = CTYPE_GROUP Then
                                strParent = .Text
                            ElseIf .Tag = CTYPE_PROTOCOL Then
                                strPath = GetProtocolIdForTreeNode(tree.SelectedNode)
                            Else
                                lGroup = .Tag
                            End If
                            If .Parent.Tag = CTYPE_COMPANY Then
                                strGroup = .Parent.Text
                            ElseIf .Parent.Tag = CTYPE_GROUP Then
                                strParent = .Parent.Text
                            ElseIf .Parent.Tag = CTYPE_PROTOCOL Then
                                strPath = GetProtocolIdForTreeNode(tree.SelectedNode.Parent)
                            End If
                        End If
                    End If
                End With

                catalogue = m_PWBO.Catalogue
                For icat = 1 To catalogue.Count
                    Catnode = catalogue.Item(icat)
                    bSelect = False
                    If Not Catnode.PrivateNode And (Catnode.Visible Or bShowHidden) Then
                        ' With a protocol filter, the node must support or require that protocol
                        ' id; without one, every node passes this step.
                        If Not strPath = "" Then
                            For ide = 1 To Catnode.SupportedProtocols.Count
                                If Catnode.SupportedProtocols.Item(ide).Id = strPath Then
                                    bSelect = True
                                    Exit For
                                End If
                            Next ide
                            If Not bSelect Then
                                For ide = 1 To Catnode.RequiredProtocols.Count
                                    If Catnode.RequiredProtocols.Item(ide).Id = strPath Then
                                        bSelect = True
                                        Exit For
                                    End If
                                Next ide
                            End If
                        Else
                            bSelect = True
                        End If

                        If bSelect Then
                            bSelect = False
                            ' Vendor is compared case-insensitively and group exactly. An empty
                            ' filter accepts any value.
                            If (strGroup = "" Or String.Compare(strGroup, Catnode.Vendor, True) = 0) And _
                                (strParent = "" Or strParent = Catnode.Group) Then
                                ' Kind code 0 is driver, 1 device, 2 gateway and -1 no protocols,
                                ' matching the tags used as lGroup. A node with no protocols
                                ' passes any kind filter.
                                lProtocol = -1
                                If Catnode.RequiredProtocols.Count > 0 Then
                                    If Catnode.SupportedProtocols.Count > 0 Then
                                        lProtocol = 2
                                    Else
                                        lProtocol = 1
                                    End If
                                ElseIf Catnode.SupportedProtocols.Count > 0 Then
                                    lProtocol = 0
                                End If
                                If lGroup >= 0 And lProtocol >= 0 Then
                                    If lProtocol = lGroup Then bSelect = True
                                Else
                                    bSelect = True
                                End If
                            End If
                        End If

                        ' In add-device mode a row is kept only if the node requires a protocol
                        ' that the selected project node's device supports. With no project node
                        ' selected, only nodes that require nothing are offered.
                        If bSelect And m_AddDevice Then
                            Protocols = Nothing
                            If m_PWBO.SelectedProjectNode IsNot Nothing Then Protocols = m_PWBO.SelectedProjectNode.CatalogueObject.SupportedProtocols
                            If Not Protocols Is Nothing Then
                                bSelect = False
                                For ide = 1 To Protocols.Count
                                    SelectedProt = Protocols.Item(ide)
                                    For ivor = 1 To Catnode.RequiredProtocols.Count
                                        Prot = Catnode.RequiredProtocols.Item(ivor)
                                        If SelectedProt.Id = Prot.Id Then
                                            bSelect = True
                                            Exit For
                                        End If
                                    Next ivor
                                    If bSelect Then Exit For
                                Next
                            Else
                                bSelect = Catnode.RequiredProtocols.Count = 0
                            End If
                        End If
                    End If

                    If bSelect Then
                        flxRow = flxModule.Rows.Add
                        ' The row carries the catalogue node itself; selection, drag and check
                        ' handling read it back from UserData.
                        flxRow.UserData = Catnode
                        flxModule.SetData(flxRow.SafeIndex, "DevName", Catnode.Name)
                        ' A pending admin choice takes precedence over the node's current Visible
                        ' flag. ValidateCheck then restyles the row when that choice differs from
                        ' Visible.
                        If m_ChangedCatNodesHTable.Contains(Catnode) Then
                            If CBool(m_ChangedCatNodesHTable(Catnode)) Then
                                flxModule.SetCellCheck(flxRow.SafeIndex, flxModule.Cols("CheckBox").SafeIndex, C1.Win.C1FlexGrid.CheckEnum.Checked)
                            Else
                                flxModule.SetCellCheck(flxRow.SafeIndex, flxModule.Cols("CheckBox").SafeIndex, C1.Win.C1FlexGrid.CheckEnum.Unchecked)
                            End If
                            Call ValidateCheck(flxRow)
                        Else
                            If Catnode.Visible Then
                                flxModule.SetCellCheck(flxRow.SafeIndex, flxModule.Cols("CheckBox").SafeIndex, C1.Win.C1FlexGrid.CheckEnum.Checked)
                            Else
                                flxModule.SetCellCheck(flxRow.SafeIndex, flxModule.Cols("CheckBox").SafeIndex, C1.Win.C1FlexGrid.CheckEnum.Unchecked)
                            End If
                        End If
                        If Not Catnode.Icon Is Nothing Then
                            ' An own icon was registered by node id in RefreshCataloague, so
                            ' UpdateNode relies on a refresh having run since the image list
                            ' changed.
                            hGroup = m_ImageMapCol(DirectCast(Catnode, PWID.IPACTwareDescriptor).id)
                            flxModule.SetCellImage(flxRow.SafeIndex, flxModule.Cols("DevName").SafeIndex, imgTree.Images(hGroup))
                        Else
                            ' Without an own icon, the kind code selects a fixed image; no
                            ' protocols (-1) uses the device image.
                            Select Case lProtocol
                                Case -1 : hGroup = CTYPE_DEVICE
                                Case 0 : hGroup = CTYPE_INTERFACE
                                Case 1 : hGroup = CTYPE_DEVICE
                                Case 2 : hGroup = CTYPE_GATEWAY
                            End Select
                            flxModule.SetCellImage(flxRow.SafeIndex, flxModule.Cols("DevName").SafeIndex, imgTree.Images(hGroup))
                        End If

                        ' Required names are joined with "; ", then supported names follow after "
                        ' - ". Required A and B with supported C give "A; B - C"; a driver
                        ' supporting only C gives "C".
                        strProtocols = ""
                        For ivor = 1 To Catnode.RequiredProtocols.Count
                            If ivor > 1 Then strProtocols = strProtocols & "; "
                            strProtocols = strProtocols & Catnode.RequiredProtocols.Item(ivor).Name
                        Next
                        For ivor = 1 To Catnode.SupportedProtocols.Count
                            If ivor > 1 Then
                                strProtocols = strProtocols & "; "
                            ElseIf strProtocols <> "" Then
                                strProtocols = strProtocols & " - "
                            End If
                            strProtocols = strProtocols & Catnode.SupportedProtocols.Item(ivor).Name
                        Next
                        flxModule.SetData(flxRow.SafeIndex, "Protocol", strProtocols)
                        flxModule.SetData(flxRow.SafeIndex, "Vendor", Catnode.Vendor)
                        flxModule.SetData(flxRow.SafeIndex, "DevGroup", Catnode.Group)
                        ' The device-type XML gives "version / date". If it cannot be read the
                        ' column stays empty, and the rest of the row is kept.
                        If Catnode.DeviceTypeid <> "" Then
                            Try
                                DevTyp = New PWUtil3.clsXml
                                DevTyp.XmlStream = Catnode.DeviceTypeid
                                sVersDate = DevTyp.GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/version") & _
                                " / " & DevTyp.GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/date")
                            Catch ex As Exception
                                sVersDate = ""
                            End Try
                        Else
                            sVersDate = ""
                        End If
                        flxModule.SetData(flxRow.SafeIndex, "DevVersion", sVersDate)
                    End If
                Next

            End If

            ' The user's last sort is reapplied because rows were appended unsorted.
            flxModule.Sort(m_SortOrder, flxModule.Cols(m_SortColName).SafeIndex)
            flxModule.ResumeLayout(False)
            Call SelectModule(m_PWBO.SelectedCatalogueNode, False)

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets Protocl Id for tree node
    ''' </summary>
    ''' <param name="protNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetProtocolIdForTreeNode(ByVal protNode As TreeNode) As String
        ' Maps a protocol tree node back to its protocol id, because several protocols can share a
        ' display name. It finds the node's rank among same-named siblings and returns the key of
        ' the entry with that rank among same-named entries in m_ColProt. For the second of two
        ' "P" nodes it returns the id of the second "P" in m_ColProt. It returns an empty string
        ' when no entry matches.
        Dim cnt As Integer = 0
        Dim subNode As TreeNode
        Dim protIndex As Integer

        'for backwards compatibility the treenode text is used for protocol selection
        'get the nth entry in the collection, where n is the index position of the node
        'identical protocols with different id but same name are stored in the m_ColProt separately.
        For Each subNode In protNode.Parent.Nodes
            'at what index of the same name is the selected node
            If subNode.Text = protNode.Text Then
                cnt = cnt + 1
                If subNode Is protNode Then
                    Exit For
                End If
            End If
        Next

        'search in the stored collection for the same protocol
        For protIndex = 1 To m_ColProt.Count
            If m_ColProt.Item(protIndex) = protNode.Text Then
                'is this the one found earlier
                cnt = cnt - 1
                If cnt = 0 Then
                    'return the id for the found protocol from m_ColProt
                    Return m_ColProt.Key(protIndex)
                End If
            End If
        Next

        Return ""
    End Function


    ''' <summary>
    ''' Selects item
    ''' </summary>
    ''' <param name="catnode"></param>
    ''' <param name="bStrict"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SelectModule(ByVal catnode As PWID.IPACTwareCatalogueNode, ByVal bStrict As Boolean) As Boolean
        ' Selects the grid row holding catnode and reports success. Nothing clears the selection
        ' and succeeds. A row already singly selected succeeds without change. If no row holds the
        ' node, non-strict mode clears the selection and succeeds, while strict mode fails and
        ' leaves the selection unchanged. The info label and buttons are always refreshed.
        Dim bOk As Boolean
        Dim flxRow As C1.Win.C1FlexGrid.Row
        Dim iRow As Integer

        Try
            Call TraceIn()
            bOk = False

            If IsNothing(catnode) Then
                If flxModule.Rows.Selected.Count > 0 Then
                    For Each flxRow In flxModule.Rows.Selected
                        flxRow.Selected = False
                    Next
                End If
                bOk = True
            Else
                If flxModule.Rows.Selected.Count = 1 Then
                    bOk = (CType(flxModule.Rows.Selected(0).UserData, PWID.IPACTwareCatalogueNode) Is catnode)
                End If
                If Not bOk Then
                    For Each flxRow In flxModule.Rows
                        If CType(flxRow.UserData, PWID.IPACTwareCatalogueNode) Is catnode Then
                            iRow = flxRow.SafeIndex
                            bOk = True
                            Exit For
                        End If
                    Next
                    If Not bOk And Not bStrict Then
                        bOk = True
                        ' A row index of 0 means no row is selected after the clear, since row 0
                        ' is the header.
                        iRow = 0
                    End If
                    If bOk Then
                        For Each flxRow In flxModule.Rows.Selected
                            flxRow.Selected = False
                        Next
                        If iRow > 0 Then
                            flxModule.Rows(iRow).Selected = True
                            flxModule.ShowCell(iRow, 0)
                        End If
                    End If
                End If
            End If
            Call UpdateModule()

            Return bOk

        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows the description of a single selected device. When only the header row exists it shows
    ''' the no-devices text; for a multi-selection or none it is blank. The check buttons are
    ''' enabled when any row is selected, and the menu states are recomputed.
    ''' </summary>
    Private Sub UpdateModule()
        Try
            Dim CatNode As PWID.IPACTwareCatalogueNode

            Call TraceIn()
            If flxModule.Rows.Selected.Count = 1 Then
                CatNode = CType(flxModule.Rows.Selected(0).UserData, PWID.IPACTwareCatalogueNode)
                lblModule.Text = CatNode.Description
            Else
                If flxModule.Rows.Count <= 1 Then
                    lblModule.Text = m_NoDevicesStr
                Else
                    lblModule.Text = ""
                End If
            End If
            btCheck.Enabled = (flxModule.Rows.Selected.Count > 0)
            btUncheck.Enabled = (flxModule.Rows.Selected.Count > 0)

            Call SetMenuState()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets menus state
    ''' </summary>
    Private Sub SetMenuState()
        ' Enables the context menu from the kernel's current selections. Info needs a control that
        ' provides an about dialog. Add needs a catalogue node that either requires nothing when
        ' no project node is selected, or requires a protocol the selected project node's device
        ' supports. Both also require plain catalogue mode, and add also needs role flag 3.
        Dim node As PWID.IPACTwareCatalogueNode
        Dim prjnode As PWID.IPACTwareProjectNode
        Dim bEnabled As Boolean
        Dim hAdd As Integer
        Dim i As Integer

        node = m_PWBO.SelectedCatalogueNode
        prjnode = m_PWBO.SelectedProjectNode

        bEnabled = False
        If Not node Is Nothing Then
            Dim ctl As PWID.IPACTwareControlInformation
            Dim strProgId As String

            If TypeOf (node) Is PWID.IPACTwareControlInformation Then
                ctl = DirectCast(node, PWID.IPACTwareControlInformation)
            Else
                ctl = Nothing
            End If
            If Not ctl Is Nothing Then
                ' An empty program id means the node has no about dialog to show.
                strProgId = ctl.GetUserInterfaceProgId(PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")
                bEnabled = (Not strProgId = "")
            End If
        End If
        mnModuleInfo.Enabled = bEnabled And m_DevCatalogue

        bEnabled = True
        If node Is Nothing Then
            bEnabled = False
        ElseIf prjnode Is Nothing Then
            If node.RequiredProtocols.Count > 0 Then
                bEnabled = False
            End If
        Else
            bEnabled = False
            For hAdd = 1 To node.RequiredProtocols.Count
                For i = 1 To prjnode.CatalogueObject.SupportedProtocols.Count
                    If node.RequiredProtocols.Item(hAdd).Id = prjnode.CatalogueObject.SupportedProtocols.Item(i).Id Then
                        bEnabled = True
                        Exit For
                    End If
                Next
                If bEnabled Then Exit For
            Next
        End If
        mnModuleAdd.Enabled = bEnabled And m_UserFlags(3) And m_DevCatalogue
    End Sub

    ''' <summary>
    ''' Starts or stop interaction
    ''' </summary>
    ''' <param name="Start"></param>
    ''' <returns></returns>
    Private Function Interact(ByVal Start As Boolean) As Boolean

        ' Starting succeeds only when no guarded operation is running: it sets the flag, remembers
        ' the cursor and shows the wait cursor. Ending succeeds only when one is running, and
        ' restores the cursor. A caller must pair a successful start with an end, including on
        ' exceptions, or every later guarded handler silently does nothing.
        If Start Then
            If Not m_InteractionBlocked Then
                m_InteractionBlocked = True
                m_LastCursor = Cursor.Current
                Cursor.Current = Cursors.WaitCursor
                Return True
            Else
                Return False
            End If
        Else
            If m_InteractionBlocked Then
                m_InteractionBlocked = False
                If Not IsNothing(m_LastCursor) Then
                    Cursor.Current = m_LastCursor
                End If
                m_LastCursor = Nothing
                Return True
            Else
                Return False
            End If
        End If
    End Function

#Region "IPACTwareInfomation"
    ''' <summary>
    ''' Get Name 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            ' Each of the three modes reports its own fixed identifier.
            If m_AddDevice Then
                Return "{2B9452B1-1C0B-4836-8E30-DA78F9175F59}"
            ElseIf m_CatalogueAdmin Then
                Return "{4EFCDD6B-1DF9-4EE6-8040-BD733F7CA97A}"
            Else
                Return "{BE1C0D03-51CB-4727-8CE7-3ABE197A13A2}"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets Get Name 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return Me.m_NameStr
        End Get
    End Property
#End Region

#Region "IPACTwareActionEvents"
    ''' <summary>
    ''' Change state
    ''' </summary>
    ''' <param name="id">id</param>
    ''' <param name="state">state</param>
    ''' <remarks>Must be implemented</remarks>
    Public Sub OnChangeState(ByVal id As String, ByVal state As Boolean) Implements PWID.IPACTwareActionEvents.OnChangeState
        ' Required by the action-event interface; the body only traces.
        Try
            Call TraceIn()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub
#End Region

#Region "IPACTwareKernelEvents"
    ''' <summary>
    '''  Is fired on a new project
    ''' </summary>
    ''' <param name="success"></param>
    ''' <remarks>Must be implemented</remarks>
    Public Sub OnNewProject(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents.OnNewProject
        Try
            Call TraceIn()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    '''  Is fired on opening of a project
    ''' </summary>
    ''' <param name="success"></param>
    ''' <remarks>Must be implemented</remarks>
    Public Sub OnOpenProject(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents.OnOpenProject
        Try
            Call TraceIn()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is fired on saving a project
    ''' </summary>
    ''' <remarks>Must be implemented</remarks>
    Public Sub OnSaveProject() Implements PWID.IPACTwareActionEvents.OnSaveProject
        Try
            Call TraceIn()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    '''  Is fired on scanning and refreshing the device catalogue
    ''' </summary>
    ''' <param name="success"></param>
    ''' <remarks>Must be implemented</remarks>
    Public Sub OnScanDeviceCatalgue(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents.OnScanDeviceCatalgue
        ' A catalogue rescan invalidates all trees and icons, so they are rebuilt at once.
        Try
            Call TraceIn()
            Call RefreshCataloague()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns true if an rescan and refresh 
    ''' is allowed or returns false if not.
    ''' </summary>
    ''' <returns>Returns true or false</returns>
    ''' <remarks>Must be implemented</remarks>
    Public Function ScanDeviceCatalogueValid() As Boolean Implements PWID.IPACTwareActionEvents.ScanDeviceCatalogueValid
        Dim ret As Boolean = False

        Try
            Call TraceIn()

            ' Rescans are always allowed by this control.
            ret = True

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try

        Return ret
    End Function
#End Region

#Region "IControl"
    ''' <summary>
    ''' Initialises Modul following Interfaces are supported
    ''' <ul><li>IGeneric</li>
    ''' <li>IControl</li>
    ''' <li>IControlInformation</li>
    ''' <li>IRequest</li></ul>
    ''' </summary>
    ''' <param name="eventsink">Reference to the Application. This entry
    ''' must be inmplementeted and used as a TWindow interface. </param>
    ''' <param name="srcobj">Reference to the Source object. This Parameter
    ''' must be inmplementeted and used as a TAddin interface. </param>
    ''' <param name="typ">Type of request</param>
    ''' <param name="typinfo">Info about Request</param>
    ''' <returns>Returns True on initialise</returns>
    ''' <remarks>Must be implemented</remarks>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, _
                               ByVal srcobj As PWID.IPACTwareDescriptor, _
                               ByVal typ As PWID.PACTwareEnumUserinterfaceType, _
                               ByVal typinfo As String) As Boolean
        ' Wires the control to the kernel and picks the mode from typinfo. It then loads settings
        ' and texts, registers for kernel, action and per-node events, and sets up the controls
        ' for the mode. Settings are loaded before the language texts, and both happen before the
        ' control is shown.
        Dim col As PWID.IPACTwareCatalogueNodeCollection
        Dim atn As PWID.IPACTwareCatalogueNode
        Dim h As Integer

        m_PWEvent = eventsink
        m_PWWindow = DirectCast(eventsink, PWID.IPACTwareWindow)
        m_Source = DirectCast(srcobj, clsAddin)
        m_PWBO = m_Source.PWPOUiKernel.PACTwareKernel

        m_AddDevice = typinfo = CUIADDDEVICE
        m_CatalogueAdmin = typinfo = CUICATALOGUEADMIN
        m_DevCatalogue = Not (m_AddDevice Or m_CatalogueAdmin)

        ' Entry n is True when the role is at least n+1; e.g. role 4 sets entries 0 to 3 and
        ' leaves entry 4 False.
        m_UserFlags(0) = CInt(m_PWBO.UserRole) >= 1
        m_UserFlags(1) = CInt(m_PWBO.UserRole) >= 2
        m_UserFlags(2) = CInt(m_PWBO.UserRole) >= 3
        m_UserFlags(3) = CInt(m_PWBO.UserRole) >= 4
        m_UserFlags(4) = CInt(m_PWBO.UserRole) >= 5

        Call LoadSettings()

        m_Language = New PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, Me, ToolTip)
        ' Trees are built here only in the two dialog modes.
        Call SetLanguage(m_AddDevice Or m_CatalogueAdmin)

        ' Registered on both the action and kernel interfaces; Unload removes both.
        DirectCast(m_PWBO, PWID.IPACTwareAction).AddEventSink(Me)
        m_PWBO.AddEventSink(Me)

        col = m_PWBO.Catalogue
        ' Each catalogue node reports its own visibility changes through OnVisible, so every node
        ' gets this control as a sink.
        For h = 1 To col.Count
            atn = col.Item(h)
            atn.AddEventSink(Me)
        Next
        mnModuleAdd.Enabled = m_UserFlags(3) And m_DevCatalogue
        pnlShowHidden.Visible = m_UserFlags(4)
        pnlButtons.Visible = (m_AddDevice Or m_CatalogueAdmin)
        ' In admin mode there is no fixed column, so the check-box column can be edited.
        flxModule.Cols.Fixed = IIf(m_CatalogueAdmin, 0, 1)
        lblModule.Visible = Not m_CatalogueAdmin
        lblDesc.Visible = Not m_CatalogueAdmin
        btCheck.Visible = m_CatalogueAdmin
        btUncheck.Visible = m_CatalogueAdmin
        btCheckAll.Visible = m_CatalogueAdmin
        btUncheckAll.Visible = m_CatalogueAdmin
        pnlDesc.Visible = m_AddDevice
        pnlModule.Visible = Not (m_DevCatalogue)
        pnlModule.Height = IIf(m_CatalogueAdmin, BOTTOMAREA_ADMIN_HEIGHT, BOTTOMAREA_NORMAL_HEIGHT)

        ' Add-device mode starts with no catalogue selection, so a device chosen earlier is not
        ' carried into the dialog.
        If m_AddDevice Then
            m_PWBO.SelectedCatalogueNode = Nothing
        End If

        Return True

    End Function

    ''' <summary>
    ''' Unloads the modules. It will be called before unload.
    ''' </summary>
    ''' <returns>Returns True if the unload is successful else False</returns>
    ''' <remarks>Must be implemented</remarks>
    Public Overrides Function IPACTwareControl_Unload() As Boolean
        ' Persists the layout, removes all event sinks and tells the host that the control has
        ' unloaded. Per-node sinks are removed only when the Interact guard can be taken.
        Dim atn As PWID.IPACTwareCatalogueNode
        Dim col As PWID.IPACTwareCatalogueNodeCollection
        Dim h As Integer

        Call SaveSettings()

        If Interact(True) Then
            col = m_PWBO.Catalogue
            For h = 1 To col.Count
                atn = col.Item(h)
                Call atn.RemoveEventSink(Me)
            Next
            Call Interact(False)
        End If

        m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Source = Nothing

        DirectCast(m_PWBO, PWID.IPACTwareAction).RemoveEventSink(Me)
        m_PWBO.RemoveEventSink(Me)

        Return True
    End Function

    ''' <summary>
    ''' Sets or gets the language LCID
    ''' ( in Contrary to the IGeneric interface, the property
    '''   is RW! )
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks> Must/ could be implemented</remarks>
    Public Overrides Property IPACTwareControl_Language() As Integer

        Get
            ' The language is shared through the add-in's main language object, so setting it also
            ' affects other users of that object.
            Return m_Source.MainLanguage.SelectedLCID
        End Get

        Set(ByVal Value As Integer)
            ' Switches the language and reloads all texts, which rebuilds the trees.
            Try
                Call TraceIn()
                m_Source.MainLanguage.SetLanguageLcid(Value)
                Call SetLanguage()
                Call TraceOut()
            Catch ex As Exception
                Call ShowExeption(ex)
            End Try
        End Set
    End Property
#End Region

#Region "PACTwareCatalogueNodeEvents"

    ''' <summary>
    ''' Follows a selection made elsewhere: it refreshes first if visibility changed, then tries to
    ''' select the device in the current list. If the device is not listed, the tree is reset to the
    ''' root, whose full list includes it unless it is hidden.
    ''' </summary>
    Public Sub OnSelectCatalogueNode(ByVal catnode As PWID.IPACTwareCatalogueNode) Implements PWID.IPACTwareKernelEvents.OnSelectCatalogueNode

        Try
            Call TraceIn()

            If m_bDirty Then Call RefreshCataloague()

            If Me.Interact(True) Then

                If Not SelectModule(catnode, True) Then Call SelectNode("")

                Call Interact(False)
            End If

            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A different project node changes which devices can be added, so only the menu states need
    ''' recomputing.
    ''' </summary>
    Public Sub OnSelectProjectNode(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareKernelEvents.OnSelectProjectNode
        Try
            Call TraceIn()
            Call SetMenuState()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnSelectClipboardNode(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareKernelEvents.OnSelectClipboardNode
        Try
            Call TraceIn()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnChange(ByVal descriptor As PWID.IPACTwareDescriptor) Implements PWID.IPACTwareCatalogueNodeEvents.OnChange
        Try
            Call TraceIn()
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only marks the trees as stale; the next tree selection, tab click or catalogue selection
    ''' rebuilds them. If another guarded operation is running, e.g. the admin OK applying
    ''' visibility, the flag stays unchanged.
    ''' </summary>
    Public Sub OnVisible(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal flag As Boolean) Implements PWID.IPACTwareCatalogueNodeEvents.OnVisible
        Try
            Call TraceIn()

            If Interact(True) Then
                m_bDirty = True
                Interact(False)
            End If

            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try
    End Sub

#End Region

#Region "Form"

    ''' <summary>
    ''' Defaults before settings load: sort by device name ascending, with the check-box column
    ''' showing only the check.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        Me.flxModule.Cols("CheckBox").ImageAndText = False

        m_SortColName = "DevName"
        m_SortOrder = C1.Win.C1FlexGrid.SortFlags.Ascending
        m_ChangedCatNodesHTable = New Hashtable

    End Sub

    ''' <summary>
    ''' Shared by all four trees. It refreshes stale trees first, because RefreshCataloague takes
    ''' the guard and would otherwise be blocked inside this handler, then rebuilds the grid for the
    ''' tree that raised the event.
    ''' </summary>
    Private Sub Tree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeCompany.AfterSelect, treeGroup.AfterSelect, treeProtocoll.AfterSelect, treeTyp.AfterSelect
        Dim Tree As TreeView

        Try
            Call TraceIn()

            If m_bDirty Then Call RefreshCataloague()

            If Interact(True) Then
                Tree = sender
                Call UpdateNode(Tree)
                sender = Tree
                Call Interact(False)
            End If

            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the node under the mouse for any button, so a right-click also changes the selection
    ''' before a menu appears.
    ''' </summary>
    Private Sub TreeMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeCompany.MouseDown, treeGroup.MouseDown, treeProtocoll.MouseDown, treeTyp.MouseDown
        Dim tree As TreeView
        Dim node As TreeNode

        tree = sender
        node = tree.GetNodeAt(New Point(e.X, e.Y))
        If Not IsNothing(node) Then tree.SelectedNode = node
    End Sub

    ''' <summary>
    ''' The title-bar button and the separate button both toggle the tree panel.
    ''' </summary>
    Private Sub ShowTreeView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btShowTreeView.Click, TitleBar1.ButtonClick
        m_TreeViewVisible = Not m_TreeViewVisible
        Call UpdateTreeView()
    End Sub

    ''' <summary>
    ''' Hiding stores the panel width in m_TreeViewWidth and collapses the panel to width 0. Showing
    ''' restores the stored width and resets it to 0, so a nonzero value means a width is waiting to
    ''' be applied.
    ''' </summary>
    Private Sub UpdateTreeView()
        Me.splitVertical.Enabled = m_TreeViewVisible
        If m_TreeViewVisible Then
            If m_TreeViewWidth > 0 Then
                Me.pnlLeft.Width = m_TreeViewWidth
                m_TreeViewWidth = 0
            End If
            Me.pnlTree.Visible = True
        Else
            If m_TreeViewWidth = 0 Then m_TreeViewWidth = Me.pnlLeft.Width
            Me.pnlLeft.Width = 0
            Me.pnlTree.Visible = False
        End If
        Me.TitleBar1.ArrowButton = IIf(m_TreeViewVisible, CType(3, Crownwood.DotNetMagic.Controls.ArrowButton), CType(4, Crownwood.DotNetMagic.Controls.ArrowButton))
        Me.btShowTreeView.ImageIndex = IIf(m_TreeViewVisible, 0, 1)
    End Sub

    ''' <summary>
    ''' A single selected row becomes the pending choice in add-device mode, or the kernel's
    ''' selected catalogue node in plain mode. In admin mode nothing is published. Any other
    ''' selection count clears the choice.
    ''' </summary>
    Private Sub flxModule_SelChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxModule.SelChange
        Dim catnode As PWID.IPACTwareCatalogueNode

        Try
            Call TraceIn()
            If Me.Interact(True) Then
                If Me.flxModule.Rows.Selected.Count = 1 Then
                    catnode = CType(Me.flxModule.Rows.Selected(0).UserData, PWID.IPACTwareCatalogueNode)
                    If m_AddDevice Then
                        m_CatalogNode = catnode
                    ElseIf m_DevCatalogue Then
                        m_PWBO.SelectedCatalogueNode = catnode
                    End If
                Else
                    If m_AddDevice Then
                        m_CatalogNode = Nothing
                    ElseIf m_DevCatalogue Then
                        m_PWBO.SelectedCatalogueNode = Nothing
                    End If
                End If
                Call UpdateModule()
                Call Interact(False)
            End If
            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In add-device mode a double-click confirms like OK. In plain mode a left double-click adds
    ''' the device, posted with BeginInvoke so it runs after the grid's own event handling finishes.
    ''' </summary>
    Private Sub flxModule_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxModule.DoubleClick
        Try
            Call TraceIn()
            If m_AddDevice Then
                Call btOk_Click(sender, e)
            ElseIf m_DevCatalogue Then
                If m_LastMouseButton = MouseButtons.Left Then
                    Me.BeginInvoke(New AddNodeDelegate(AddressOf AddNode))
                End If
            End If
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enforces the minimum column widths as soon as a resize ends.
    ''' </summary>
    Private Sub flxModule_AfterResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles flxModule.AfterResizeColumn
        If flxModule.Cols(e.Col).Name = "DevName" Or flxModule.Cols(e.Col).Name = "Vendor" Then
            If flxModule.Cols(e.Col).Width < BROAD_COL_MINWIDTH Then flxModule.Cols(e.Col).Width = BROAD_COL_MINWIDTH
        Else
            If flxModule.Cols(e.Col).Width < NARROW_COL_MINWIDTH Then flxModule.Cols(e.Col).Width = NARROW_COL_MINWIDTH
        End If
    End Sub

    ''' <summary>
    ''' Records the user's sort so it survives rebuilds and sessions.
    ''' </summary>
    Private Sub flxModule_AfterSort(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.SortColEventArgs) Handles flxModule.AfterSort
        m_SortColName = flxModule.Cols(e.Col).Name
        m_SortOrder = e.Order
    End Sub

    ''' <summary>
    ''' A drag starts only for users with the add permission, with the left button held, once the
    ''' mouse leaves the system drag box around the press point, and only from a data row. The node
    ''' id is passed as text with the Copy effect, and the armed row is cleared first so one press
    ''' starts at most one drag.
    ''' </summary>
    Private Sub flxModule_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles flxModule.MouseMove
        If m_UserFlags(3) AndAlso e.Button = MouseButtons.Left AndAlso (m_DragBox <> Rectangle.Empty _
            And (Not m_DragBox.Contains(e.X, e.Y))) AndAlso m_DragMouseRow > 0 Then
            Dim aNode As PWID.IPACTwareCatalogueNode = DirectCast(flxModule.Rows(m_DragMouseRow).UserData, PWID.IPACTwareCatalogueNode)
            m_DragMouseRow = -1
            Me.flxModule.DoDragDrop(DirectCast(aNode, PWID.IPACTwareDescriptor).id, DragDropEffects.Copy)
        End If
    End Sub

    ''' <summary>
    ''' Releasing the button disarms the drag.
    ''' </summary>
    Private Sub flxModule_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles flxModule.MouseUp
        m_DragMouseRow = -1
        m_DragBox = Rectangle.Empty
    End Sub

    ''' <summary>
    ''' Remembers the button for the double-click handler and arms a drag for left presses, with a
    ''' box of the system drag size centred on the press point.
    ''' </summary>
    Private Sub flxModule_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles flxModule.MouseDown
        m_LastMouseButton = e.Button
        If e.Button = MouseButtons.Left Then
            m_DragMouseRow = flxModule.MouseRow
            m_DragBox = New Rectangle(New Point(e.X - (SystemInformation.DragSize.Width / 2), e.Y - (SystemInformation.DragSize.Height / 2)), SystemInformation.DragSize)
        Else
            m_DragMouseRow = -1
            m_DragBox = Rectangle.Empty
        End If
    End Sub

    ''' <summary>
    ''' While a drag is armed, grid selection changes are cancelled, so pressing and dragging a row
    ''' does not alter the current selection.
    ''' </summary>
    Private Sub flxModule_BeforeSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles flxModule.BeforeSelChange
        If m_DragMouseRow > 0 Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' A check-box edit updates the pending visibility and row style.
    ''' </summary>
    Private Sub flxModule_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles flxModule.AfterEdit
        Dim flxRow As C1.Win.C1FlexGrid.Row

        Try
            Call TraceIn()
            If Interact(True) Then
                flxRow = flxModule.Rows(e.Row)
                Call ValidateCheck(flxRow)
                Call Interact(False)
            End If
            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Check and Uncheck act on the selected rows, and Check all and Uncheck all act on every row.
    ''' The header row is always skipped. Each change goes through ValidateCheck, so the pending
    ''' table and row styles stay in step.
    ''' </summary>
    Private Sub Check_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCheck.Click, btUncheck.Click, btCheckAll.Click, btUncheckAll.Click
        Dim bChecked As Boolean
        Dim bAll As Boolean
        Dim flxRow As C1.Win.C1FlexGrid.Row

        Try
            Call TraceIn()
            If Interact(True) Then
                bChecked = (sender Is Me.btCheck Or sender Is Me.btCheckAll)
                bAll = (sender Is Me.btCheckAll Or sender Is Me.btUncheckAll)

                For Each flxRow In Me.flxModule.Rows
                    If bAll Or flxRow.Selected Then
                        If Not flxRow.SafeIndex = 0 Then
                            Me.flxModule.SetCellCheck(flxRow.SafeIndex, Me.flxModule.Cols("CheckBox").SafeIndex, IIf(bChecked, C1.Win.C1FlexGrid.CheckEnum.Checked, C1.Win.C1FlexGrid.CheckEnum.Unchecked))
                            Call ValidateCheck(flxRow)
                        End If
                    End If
                Next

                Call Interact(False)
            End If
            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the row's check state as the pending visibility of its node. It marks the row with
    ''' the changed style when that differs from the node's current Visible flag and sets
    ''' m_CatalogChanged, which nothing clears. Rows without a node are ignored.
    ''' </summary>
    Private Sub ValidateCheck(ByVal flxRow As C1.Win.C1FlexGrid.Row)
        Dim Node As PWID.IPACTwareCatalogueNode
        Dim Visible As Boolean

        Node = CType(flxRow.UserData, PWID.IPACTwareCatalogueNode)
        If Not IsNothing(Node) Then
            Visible = (Me.flxModule.GetCellCheck(flxRow.SafeIndex, Me.flxModule.Cols("CheckBox").SafeIndex) = C1.Win.C1FlexGrid.CheckEnum.Checked)
            If Not Node.Visible = Visible Then
                flxRow.Style = Me.flxModule.Styles("CellChanged")
                m_CatalogChanged = True
            Else
                flxRow.Style = Me.flxModule.Styles.Normal
            End If
            If Not m_ChangedCatNodesHTable.Contains(Node) Then
                m_ChangedCatNodesHTable.Add(Node, Visible)
            Else
                m_ChangedCatNodesHTable(Node) = Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Over the header row the menu offers the column toggles; over a data row it offers info and
    ''' add.
    ''' </summary>
    Private Sub cmnModule_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnModule.Popup
        Me.mnModuleInfo.Visible = Me.flxModule.MouseRow <> 0
        Me.mnModuleAdd.Visible = Me.flxModule.MouseRow <> 0
        Me.mnColumnProtocol.Visible = Me.flxModule.MouseRow = 0
        Me.mnColumnVendor.Visible = Me.flxModule.MouseRow = 0
        Me.mnColumnGroup.Visible = Me.flxModule.MouseRow = 0
        Me.mnColumnDevVersion.Visible = Me.flxModule.MouseRow = 0
    End Sub

    Private Sub mnModuleInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnModuleInfo.Click
        Try
            Call TraceIn()

            ' Opens the about dialog of the kernel's selected catalogue node as a modal window.
            m_Source.PWPOUiKernel.ShowModalWindow(DirectCast(m_PWBO.SelectedCatalogueNode, PWID.IPACTwareDescriptor), _
                    PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    Private Sub mnModuleAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnModuleAdd.Click
        Try
            Call TraceIn()

            Call AddNode()

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each column menu item toggles its own check, and UpdateMenus then applies all four to the
    ''' grid.
    ''' </summary>
    Private Sub mnColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnColumnProtocol.Click, mnColumnVendor.Click, _
                                mnColumnGroup.Click, mnColumnDevVersion.Click
        Try
            Call TraceIn()

            If sender Is Me.mnColumnProtocol Then
                Me.mnColumnProtocol.Checked = Not Me.mnColumnProtocol.Checked
            ElseIf sender Is Me.mnColumnVendor Then
                Me.mnColumnVendor.Checked = Not Me.mnColumnVendor.Checked
            ElseIf sender Is Me.mnColumnGroup Then
                Me.mnColumnGroup.Checked = Not Me.mnColumnGroup.Checked
            ElseIf sender Is Me.mnColumnDevVersion Then
                Me.mnColumnDevVersion.Checked = Not Me.mnColumnDevVersion.Checked
            End If
            Call UpdateMenus()

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The column visibility follows the check marks of the menu items; DevName has no toggle and
    ''' stays as it is.
    ''' </summary>
    Private Sub UpdateMenus()
        Try
            Call TraceIn()
            Me.flxModule.SuspendLayout()
            Me.flxModule.Cols("Protocol").Visible = Me.mnColumnProtocol.Checked
            Me.flxModule.Cols("Vendor").Visible = Me.mnColumnVendor.Checked
            Me.flxModule.Cols("DevGroup").Visible = Me.mnColumnGroup.Checked
            Me.flxModule.Cols("DevVersion").Visible = Me.mnColumnDevVersion.Checked
            Me.flxModule.ResumeLayout(True)
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds only on a real change, because a refresh reloads every tree and icon.
    ''' </summary>
    Private Sub chkShowHidden_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowHidden.Click
        Try
            Call TraceIn()
            If m_ShowHidden <> Me.chkShowHidden.Checked Then
                m_ShowHidden = Me.chkShowHidden.Checked
                Call RefreshCataloague()
            End If
            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In add-device mode, OK publishes the pending choice as the kernel's selected catalogue node.
    ''' In admin mode it writes every pending visibility that differs from the node and saves the
    ''' catalogue, but only after a change and when the guard is free. Every mode then closes the
    ''' window.
    ''' </summary>
    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
        Dim Node As PWID.IPACTwareCatalogueNode
        Dim CatalogueNodeEnum As IEnumerator

        If m_AddDevice Then
            m_PWBO.SelectedCatalogueNode = m_CatalogNode
        ElseIf m_CatalogueAdmin Then
            If m_CatalogChanged AndAlso Interact(True) Then
                CatalogueNodeEnum = m_ChangedCatNodesHTable.Keys.GetEnumerator
                While CatalogueNodeEnum.MoveNext()
                    Node = DirectCast(CatalogueNodeEnum.Current, PWID.IPACTwareCatalogueNode)
                    If Not Node.Visible = CBool(m_ChangedCatNodesHTable(Node)) Then
                        Node.Visible = CBool(m_ChangedCatNodesHTable(Node))
                    End If
                End While
                DirectCast(m_PWBO, PWID.IPACTwareKernelInt).SaveDeviceCatalogue()
                Call Interact(False)
            End If
        End If
        m_PWWindow.Unload()
    End Sub

    ''' <summary>
    ''' Closes the window and drops pending choices and visibility edits.
    ''' </summary>
    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        m_PWWindow.Unload()
    End Sub

    ''' <summary>
    ''' Refreshes stale trees before taking the guard, then shows the new tab's tree. A tree with no
    ''' selection selects its root, which lists all shown devices; otherwise the grid is rebuilt for
    ''' the kept selection.
    ''' </summary>
    Private Sub tabSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabSort.Click
        Dim Tree As TreeView

        Try
            Call TraceIn()

            If m_bDirty Then Call RefreshCataloague()

            If Interact(True) Then

                SelectTab(Me.tabSort.SelectedTab)

                Tree = GetActivatedTree()

                If IsNothing(Tree.SelectedNode) Then
                    Call SelectNode("")
                Else
                    Call UpdateNode(Tree)
                End If
                Call Interact(False)
            End If

            Call TraceOut()
        Catch ex As Exception
            Call Interact(False)
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the layout for the current mode from its own settings section, using the current
    ''' values as defaults. That includes control size (admin only), tree panel visibility and
    ''' width, the show-hidden flag, column layout and sort. It then applies the column toggles and
    ''' sort to the grid.
    ''' </summary>
    Private Sub LoadSettings()
        Dim strSection As String
        Dim strShowTreeView As String
        Dim strShowCatalogueAdmin As String
        Dim strHeight As String
        Dim strWidth As String

        Try
            Call TraceIn()

            ' Default when nothing is stored: the tree is shown only in plain mode, and hidden
            ' devices are shown only in admin mode.
            strShowTreeView = IIf(m_DevCatalogue, "1", "0")
            strShowCatalogueAdmin = IIf(m_CatalogueAdmin, "1", "0")
            If m_AddDevice Then
                strSection = "Settings\{D30941F3-FB02-4f94-9F13-B617A8B1E100}\AddDevice"
            ElseIf m_CatalogueAdmin Then
                strSection = "Settings\{D30941F3-FB02-4f94-9F13-B617A8B1E100}\CatAdmin"
            Else
                strSection = "Settings\{D30941F3-FB02-4f94-9F13-B617A8B1E100}\Catalog"
            End If

            ' Admin mode restores its size from the "width x height" text written by SaveSettings,
            ' e.g. "800x600". Either part that is not numeric is left as it is.
            If m_CatalogueAdmin Then
                strHeight = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", strSection, "ControlSize", "")
                strWidth = PWUtil3.clsStringUtil.NextString(strHeight, "x", "", False)
                If IsNumeric(strWidth) Then Me.Width = Val(strWidth)
                If IsNumeric(strHeight) Then Me.Height = Val(strHeight)
            End If
            ' Plain catalogue mode always starts with the tree shown; the stored flag only applies
            ' to the dialogs.
            If m_DevCatalogue Then
                m_TreeViewVisible = True
            Else
                m_TreeViewVisible = Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", strSection, "TreeViewVisible", strShowTreeView)) <> 0
            End If
            m_TreeViewWidth = Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", strSection, "TreeViewWidth", Me.pnlLeft.Width))
            ' Caps the tree width at 70 percent of the primary screen's working width, e.g. 1344
            ' pixels on a 1920-pixel-wide area.
            m_TreeViewWidth = Math.Min(Screen.PrimaryScreen.WorkingArea.Width * CDbl(0.7), CDbl(m_TreeViewWidth))
            m_ShowHidden = Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", strSection, "ShowHiddenDevices", strShowCatalogueAdmin)) <> 0

            Call GetColumnSettings("DevName", strSection, Nothing)
            Call GetColumnSettings("Protocol", strSection, Me.mnColumnProtocol)
            Call GetColumnSettings("Vendor", strSection, Me.mnColumnVendor)
            Call GetColumnSettings("DevGroup", strSection, Me.mnColumnGroup)
            Call GetColumnSettings("DevVersion", strSection, Me.mnColumnDevVersion)

            m_SortColName = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", strSection, "SortColName", m_SortColName)
            m_SortOrder = Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", strSection, "SortOrder", CStr(m_SortOrder)))

            Me.chkShowHidden.Checked = m_ShowHidden

            Call UpdateMenus()

            Call flxModule.Sort(m_SortOrder, flxModule.Cols(m_SortColName).SafeIndex)

            Call TraceOut()

        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores one column's width, position and, when it has a menu item, visibility. Each value
    ''' defaults to the column's current state.
    ''' </summary>
    Private Sub GetColumnSettings(ByVal ColName As String, ByVal Section As String, ByVal mnItem As Windows.Forms.MenuItem)
        Dim flxCol As C1.Win.C1FlexGrid.Column

        flxCol = Me.flxModule.Cols(ColName)
        flxCol.Width = Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", Section, "Column" & ColName & "Width", flxCol.Width))
        flxCol.Move(Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", Section, "Column" & ColName & "Index", flxCol.Index)))
        If Not mnItem Is Nothing Then mnItem.Checked = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", Section, "Column" & ColName & "Visible", flxCol.Visible)
    End Sub

    ''' <summary>
    ''' Writes the layout to the same per-mode section that LoadSettings reads. The tree width saved
    ''' is the live panel width when the panel is shown, or the stored width when it is collapsed,
    ''' because the panel itself is 0 wide then.
    ''' </summary>
    Private Sub SaveSettings()
        Dim strSection As String

        Try
            Call TraceIn()

            If m_AddDevice Then
                strSection = "Settings\{D30941F3-FB02-4f94-9F13-B617A8B1E100}\AddDevice"
            ElseIf m_CatalogueAdmin Then
                strSection = "Settings\{D30941F3-FB02-4f94-9F13-B617A8B1E100}\CatAdmin"
            Else
                strSection = "Settings\{D30941F3-FB02-4f94-9F13-B617A8B1E100}\Catalog"
            End If
            If m_CatalogueAdmin Then PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", strSection, "ControlSize", CStr(Me.Width) & "x" & CStr(Me.Height))
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", strSection, "TreeViewVisible", IIf(m_TreeViewVisible, "1", "0"))
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", strSection, "TreeViewWidth", IIf(m_TreeViewVisible, Me.pnlLeft.Width, m_TreeViewWidth))
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", strSection, "ShowHiddenDevices", IIf(m_ShowHidden, "1", "0"))

            Call SetColumnSettings("DevName", strSection, Nothing)
            Call SetColumnSettings("Protocol", strSection, Me.mnColumnProtocol)
            Call SetColumnSettings("Vendor", strSection, Me.mnColumnVendor)
            Call SetColumnSettings("DevGroup", strSection, Me.mnColumnGroup)
            Call SetColumnSettings("DevVersion", strSection, Me.mnColumnDevVersion)

            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", strSection, "SortColName", m_SortColName)
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", strSection, "SortOrder", CStr(m_SortOrder))

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one column's width and position, and its visibility as "1" or "0" when a menu item
    ''' controls it.
    ''' </summary>
    Private Sub SetColumnSettings(ByVal ColName As String, ByVal Section As String, ByVal mnItem As Windows.Forms.MenuItem)
        Dim flxCol As C1.Win.C1FlexGrid.Column

        flxCol = Me.flxModule.Cols(ColName)
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", Section, "Column" & ColName & "Width", CStr(flxCol.Width))
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", Section, "Column" & ColName & "Index", CStr(flxCol.Index))
        If Not mnItem Is Nothing Then PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", Section, "Column" & ColName & "Visible", IIf(mnItem.Checked, "1", "0"))
    End Sub

    ''' <summary>
    ''' In admin mode Enter and Escape on the hosting form act as OK and Cancel.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            Call TraceIn()

            If m_CatalogueAdmin Then
                Me.ParentForm.AcceptButton = Me.btOk
                Me.ParentForm.CancelButton = Me.btCancel
            End If

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try

        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnParentVisibleChanged(ByVal e As System.EventArgs)
        Try
            Call TraceIn()

            MyBase.OnParentVisibleChanged(e)

            ' Applies the loaded tree visibility and width once, on the first parent-visibility
            ' change, when the panel layout exists.
            If m_TrewViewWidthInit Then
                m_TrewViewWidthInit = False
                UpdateTreeView()
            End If

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

#End Region '"Form"

End Class
