''' <summary>
''' The main window: an MDI container whose menus File, View, Device, Extras and Help are built each
''' time they open, from the frame's own items (those only the frame can start), the selected
''' project node's menus (Device), the add-ins' About windows (Help) and every add-in's GetMenu.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>typinfo values the catalogue control opens with (add device, administration).</summary>
    Private Const CUIADDDEVICE As String = "####ADDDEVICE####"
    Private Const CUICATALOGUEADMIN As String = "####CATALOGUEADMIN####"

    ''' <summary>
    ''' Stays Nothing until the UIKernel property is set; BuildMenu and OnFormClosing test for that,
    ''' but the click handlers and the helpers they call assume it is set.
    ''' </summary>
    Private m_UI As clsUIKernel
    ''' <summary>
    ''' Maps each top-level menu created in New to its menu type; BuildMenu reads it as
    ''' m_Menus(top), so passing a ToolStripMenuItem not registered here throws
    ''' KeyNotFoundException.
    ''' </summary>
    Private m_Menus As New Dictionary(Of ToolStripMenuItem, PACTwareEnumMenuTyp)

    Public Sub New()
        Dim strip As New MenuStrip
        Text = "PWPO"
        IsMdiContainer = True
        Size = New Size(1000, 700)
        StartPosition = FormStartPosition.CenterScreen
        ' The five top menus, in the order they appear on the strip.
        For Each m As KeyValuePair(Of String, PACTwareEnumMenuTyp) In New KeyValuePair(Of String, PACTwareEnumMenuTyp)() { _
                New KeyValuePair(Of String, PACTwareEnumMenuTyp)("&File", PACTwareEnumMenuTyp.ID_MENU_FILE), _
                New KeyValuePair(Of String, PACTwareEnumMenuTyp)("&View", PACTwareEnumMenuTyp.ID_MENU_VIEW), _
                New KeyValuePair(Of String, PACTwareEnumMenuTyp)("&Device", PACTwareEnumMenuTyp.ID_MENU_DEVICE), _
                New KeyValuePair(Of String, PACTwareEnumMenuTyp)("E&xtras", PACTwareEnumMenuTyp.ID_MENU_EXTRAS), _
                New KeyValuePair(Of String, PACTwareEnumMenuTyp)("&Help", PACTwareEnumMenuTyp.ID_MENU_HELP)}
            Dim top As New ToolStripMenuItem(m.Key)
            ' one item so that the menu opens; DropDownOpening fills it
            top.DropDownItems.Add("-")
            AddHandler top.DropDownOpening, AddressOf Menu_DropDownOpening
            ' Registering the item here is what lets BuildMenu find the menu type when the
            ' drop-down opens.
            m_Menus.Add(top, m.Value)
            strip.Items.Add(top)
        Next
        MainMenuStrip = strip
        Controls.Add(strip)
    End Sub

    Public Property UIKernel() As clsUIKernel
        Get
            Return m_UI
        End Get
        Set(ByVal value As clsUIKernel)
            m_UI = value
        End Set
    End Property

    ''' <summary>
    ''' Reverse lookup by linear scan; a type that is not one of the five top menus, such as
    ''' ID_MENU_DEVICE_MAIN, gives Nothing.
    ''' </summary>
    Public ReadOnly Property TopMenu(ByVal typ As PACTwareEnumMenuTyp) As ToolStripMenuItem
        Get
            For Each m As KeyValuePair(Of ToolStripMenuItem, PACTwareEnumMenuTyp) In m_Menus
                If m.Value = typ Then Return m.Key
            Next
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property Kernel() As IPACTwareKernel
        Get
            ' Fails if m_UI is Nothing, which is why BuildMenu tests m_UI before Kernel with
            ' OrElse.
            Return m_UI.PACTwareKernel()
        End Get
    End Property

    Private Sub Menu_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        BuildMenu(CType(sender, ToolStripMenuItem))
    End Sub

    ''' <summary>Fills one top menu from scratch.</summary>
    Public Sub BuildMenu(ByVal top As ToolStripMenuItem)
        Dim typ As PACTwareEnumMenuTyp = m_Menus(top)
        Dim items As ToolStripItemCollection = top.DropDownItems
        Dim node As IPACTwareProjectNode = Nothing

        ' Clearing first removes the "-" placeholder and the previous opening's entries; without
        ' it, items would pile up on each opening. An early exit below leaves the drop-down empty,
        ' without the "(empty)" entry.
        items.Clear()
        If m_UI Is Nothing OrElse Kernel Is Nothing Then Exit Sub
        ' Nothing when no project node is selected; it is still passed on, so add-ins' GetMenu
        ' receives it as is.
        node = Kernel.SelectedProjectNode
        Select Case typ
            Case PACTwareEnumMenuTyp.ID_MENU_FILE
                items.Add("&New", Nothing, Sub() CType(Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
                items.Add("&Open...", Nothing, AddressOf OpenProject)
                items.Add("&Save", Nothing, Sub() SaveProject(False))
                items.Add("Save &as...", Nothing, Sub() SaveProject(True))
                ' The add-ins' entries go between the frame's project commands and Exit, so Exit
                ' is always the last entry of File.
                AddMenuItems(items, node, typ, Nothing)
                items.Add(New ToolStripSeparator)
                items.Add("E&xit", Nothing, Sub() Close())
            Case PACTwareEnumMenuTyp.ID_MENU_DEVICE
                AddMenuItems(items, node, typ, Nothing)
            Case PACTwareEnumMenuTyp.ID_MENU_VIEW
                ' Enabled is set on the item that Add returns; the entry is greyed out whenever no
                ' add-in has the catalogue type.
                items.Add("Device &catalogue", Nothing, AddressOf ShowCatalogueView).Enabled = CatalogueAddin() IsNot Nothing
                AddMenuItems(items, node, typ, Nothing)
            Case PACTwareEnumMenuTyp.ID_MENU_EXTRAS
                items.Add("&Update device catalogue", Nothing, Sub() CType(Kernel, IPACTwareAction).ScanDeviceCatalogue())
                items.Add("&Catalogue administration...", Nothing, Sub() ShowCatalogue(CUICATALOGUEADMIN)).Enabled = CatalogueAddin() IsNot Nothing
                items.Add("U&ser administration...", Nothing, Sub() m_UI.ShowModalWindow(CType(Kernel.UserAuthentication(), IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_OPTIONS, ""))
                AddMenuItems(items, node, typ, Nothing)
            Case PACTwareEnumMenuTyp.ID_MENU_HELP
                ' each add-in's About, named by the add-in, opened as the catalogue opens an entry's Info
                For Each addin As IPACTwareAddinKernel In m_UI.Addins
                    items.Add(CType(addin, IPACTwareInfomation).Name, Nothing, Sub() m_UI.ShowModalWindow(CType(addin, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, ""))
                Next
                AddMenuItems(items, node, typ, Nothing)
            Case Else
                AddMenuItems(items, node, typ, Nothing)
        End Select
        ' Shown only when neither the frame nor any add-in contributed an entry.
        If items.Count = 0 Then items.Add("(empty)").Enabled = False
    End Sub

    ''' <summary>
    ''' Adds the Device menu's node and frame items (for ID_MENU_DEVICE) and the add-ins' items of
    ''' menu typ. Items with a Parent go below the parent's entry; "-" is a separator. With a
    ''' seqid (ShowDeviceMenu) a click also goes to the sinks' OnShowDeviceMenu.
    ''' </summary>
    Friend Sub AddMenuItems(ByVal items As ToolStripItemCollection, ByVal node As IPACTwareProjectNode, ByVal typ As PACTwareEnumMenuTyp, ByVal seqid As String)
        ' Stays "" when no node is selected, and the Connect, Disconnect, Download and Upload
        ' lambdas then pass "" to the project.
        Dim id As String = ""
        If typ = PACTwareEnumMenuTyp.ID_MENU_DEVICE Then
            If node IsNot Nothing Then
                AddMenu(items, node, NodeMenu(node, PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN), seqid)
                AddMenu(items, node, NodeMenu(node, PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL), seqid)
                ' Separates the node's own entries from the frame's; with no node entries, no
                ' leading separator is added.
                If items.Count > 0 Then items.Add(New ToolStripSeparator)
                ' The lambdas below capture id itself, so they see this value when clicked.
                id = node.id
            End If
            items.Add("&Connect", Nothing, Sub() Kernel.Project.ConnectNode(id, True))
            items.Add("&Disconnect", Nothing, Sub() Kernel.Project.DisconnectNode(id))
            items.Add("Do&wnload", Nothing, Sub() Kernel.Project.DownloadNode(id, True))
            items.Add("&Upload", Nothing, Sub() Kernel.Project.UploadNode(id, True))
            items.Add("&Properties", Nothing, Sub() m_UI.ShowWindow(CType(node, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, "")).Enabled = node IsNot Nothing
            items.Add(New ToolStripSeparator)
            items.Add("&Add device...", Nothing, Sub() ShowCatalogue(CUIADDDEVICE)).Enabled = CatalogueAddin() IsNot Nothing
        End If
        ' ToArray gives a separate array, so the loop does not depend on the add-in list staying
        ' unchanged while each GetMenu runs.
        For Each addin As IPACTwareAddinKernel In m_UI.Addins.ToArray()
            AddMenu(items, addin, addin.GetMenu(typ, node), seqid)
        Next
    End Sub

    Private Function NodeMenu(ByVal node As IPACTwareProjectNode, ByVal typ As PACTwareEnumMenuTyp) As IPACTwareMenu
        ' Nodes without the internal interface contribute no menu; AddMenu treats Nothing as an
        ' empty menu.
        If Not TypeOf node Is IPACTwareProjectNodeInt Then Return Nothing
        Return CType(node, IPACTwareProjectNodeInt).GetMenu(typ)
    End Function

    Private Sub AddMenu(ByVal items As ToolStripItemCollection, ByVal owner As Object, ByVal menu As IPACTwareMenu, ByVal seqid As String)
        ' Records each created ToolStripMenuItem so that later children can find their parent's
        ' entry. Separators are not recorded, so a child of a separator is added at the top level.
        Dim made As New Dictionary(Of IPACTwareMenuItem, ToolStripMenuItem)
        Dim item As IPACTwareMenuItem
        Dim entry As ToolStripItem
        Dim i As Long

        If menu Is Nothing Then Exit Sub
        ' The menu is read 1-based, from 1 to Count inclusive.
        For i = 1 To menu.Count
            item = menu.Item(CInt(i))
            If item.Caption = "-" Then
                entry = New ToolStripSeparator
            Else
                Dim mi As New ToolStripMenuItem(item.Caption)
                mi.Enabled = item.Enabled
                mi.Checked = item.Checked
                If item.Icon IsNot Nothing Then mi.Image = item.Icon.ToBitmap()
                ' item is declared outside the loop, so a handler capturing it would see the last
                ' item of the menu. clicked is declared inside the loop body, so each handler
                ' keeps its own item.
                Dim clicked As IPACTwareMenuItem = item
                AddHandler mi.Click, Sub()
                                         m_UI.MenuClick(owner, clicked)
                                         ' BuildMenu passes seqid as Nothing, so for the main
                                         ' menus only MenuClick runs.
                                         If seqid IsNot Nothing Then m_UI.OnDeviceMenuClick(seqid, clicked)
                                     End Sub
                made(item) = mi
                entry = mi
            End If
            ' A parent must come earlier in the menu's order. With order A, then B whose parent is
            ' A, B goes under A. With B listed before A, B is added at the top level.
            If item.Parent IsNot Nothing AndAlso made.ContainsKey(item.Parent) Then
                made(item.Parent).DropDownItems.Add(entry)
            Else
                items.Add(entry)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first add-in of catalogue type, or Nothing; the catalogue entries are enabled
    ''' from this result.
    ''' </summary>
    Private Function CatalogueAddin() As IPACTwareAddinKernel
        For Each addin As IPACTwareAddinKernel In m_UI.Addins
            If addin.Typ = PACTwareEnumAddinTyp.ID_ADDIN_CATALOGUE Then Return addin
        Next
        Return Nothing
    End Function

    ''' <summary>The catalogue's docked view; it fills its lists once it is given the language.</summary>
    Private Sub ShowCatalogueView()
        ' An empty id means no window was opened, so there is no window whose language needs
        ' setting.
        Dim id As String = m_UI.ShowWindow(CType(CatalogueAddin(), IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, "")
        If id <> "" Then m_UI.Item(id).Language = m_UI.Language
    End Sub

    ''' <summary>
    ''' Opens the catalogue modally; the add-device picker leaves the chosen entry as the kernel's
    ''' selected catalogue node (Nothing on Cancel), which is then added under the selected project node.
    ''' </summary>
    Private Sub ShowCatalogue(ByVal typinfo As String)
        m_UI.ShowModalWindow(CType(CatalogueAddin(), IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, typinfo)
        ' Catalogue administration returns here; add-device stops when nothing was picked.
        If typinfo <> CUIADDDEVICE OrElse Kernel.SelectedCatalogueNode Is Nothing Then Exit Sub
        ' The parent id is "" when no project node is selected. The new node's id is a fresh GUID
        ' in braces with hyphens, upper-cased, e.g. "{0A1B...}".
        Kernel.Project.AddProjectNode(If(Kernel.SelectedProjectNode Is Nothing, "", CType(Kernel.SelectedProjectNode, IPACTwareDescriptor).id), "", CType(Kernel.SelectedCatalogueNode, IPACTwareDescriptor).id, Guid.NewGuid().ToString("B").ToUpper())
    End Sub

    Private Sub OpenProject()
        Using dlg As New OpenFileDialog
            dlg.Filter = "Projects (*.PW3;*.PW)|*.PW3;*.PW|All files (*.*)|*.*"
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                CType(Kernel, IPACTwareAction).OpenProject(dlg.FileName, PACTwareEnumSaveMode.ID_SAVE_ASK)
            End If
        End Using
    End Sub

    ''' <summary>Save keeps the project's name; an unnamed project, or Save as, asks for one.</summary>
    Private Sub SaveProject(ByVal saveas As Boolean)
        Dim name As String = Kernel.Project.Name
        ' An unnamed project goes through the dialog even with plain Save. For example, Name ""
        ' with saveas False still asks for a file.
        If saveas OrElse name = "" Then
            Using dlg As New SaveFileDialog
                dlg.Filter = "Projects (*.PW3)|*.PW3"
                dlg.DefaultExt = "PW3"
                ' Cancelling the dialog saves nothing.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                name = dlg.FileName
            End Using
        End If
        CType(Kernel, IPACTwareAction).SaveProject(name)
    End Sub

    ''' <summary>Closing the main window runs the exit sequence, which may stop it.</summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' ExitProgram returning False keeps the window open; without a UI kernel, closing goes
        ' ahead. Cancel is set before the base call, so FormClosing handlers see the decision.
        If m_UI IsNot Nothing Then e.Cancel = Not m_UI.ExitProgram()
        MyBase.OnFormClosing(e)
    End Sub

End Class
