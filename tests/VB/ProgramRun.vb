Imports PWID
Imports PWPO

''' <summary>
''' The program as its start (019 modMain.Main) joins it, for the job tests: the settings file of
''' program/, the frame, the kernel and every registered part; the user of the given role logs in
''' through the login window with an empty password (or logon, the test's own, logs in). Modal
''' windows take the actions queued in Modal, one each, once shown (a window still open after its
''' action is closed); a progress window takes OnProgress once. The captions of the modal windows
''' shown are in Shown.
''' </summary>
Public Class ProgramRun
    Implements IDisposable, IPACTwareUIKernelEvents

    Public Const CPLANNINGENGINEER As Integer = 3
    Public Const CADMINISTRATOR As Integer = 4
    Public ReadOnly Folder As String
    Public ReadOnly Main As New frmMain
    Public ReadOnly UI As clsUIKernel
    Public ReadOnly Modal As New Queue(Of Action(Of Form))
    Public ReadOnly Shown As New List(Of String)
    Public OnProgress As Action(Of Form)
    Private ReadOnly m_Passwords As String()

    Public Sub New(Optional ByVal role As Integer = CPLANNINGENGINEER, Optional ByVal logon As Action(Of Form) = Nothing)
        Folder = ApplyProgramSettings()
        UI = New clsUIKernel(Main)
        Main.UIKernel = UI
        ' The HART scan add-in reads its texts beside its assembly, which xunit may run from a copy.
        Dim texts As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PWHARTScan.clsAddin).Assembly.Location), "Localization.xml")
        If IO.Path.GetFullPath(texts) <> IO.Path.GetFullPath(IO.Path.Combine(Folder, "Localization.xml")) Then IO.File.Copy(IO.Path.Combine(Folder, "Localization.xml"), texts, True)
        ' As in the program, answers come back through the window thread's message loop.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        m_Passwords = Enumerable.Range(0, 5).Select(Function(r) Password(r)).ToArray()
        ' No administrator unless the test logs in as one; a test's own login keeps the passwords.
        If logon Is Nothing Then
            Password(CADMINISTRATOR, "")
            Password(role, CEMPTYPASSWORD)
            logon = Sub(f) LogIn(f, role, "")
        End If
        Modal.Enqueue(logon)
        UI.AddEventSink(Me)
        ' Without a catalogue file the start scans the device catalogue itself and writes the file
        ' at the scan's end; else it is scanned again (the file may be older than the parts).
        Dim catalogue As New IO.FileInfo(IO.Path.Combine(Folder, "PACTWARE.CAT"))
        Dim scanned As Boolean = Not catalogue.Exists
        ' A logon that leaves the login window without a login ends the start: no kernel, no frame.
        If Not UI.Start(New PWBO.clsPWBO) Then Return
        Assert.Empty(Modal)
        Main.Show()
        If scanned Then
            Pump(Function()
                     catalogue.Refresh()
                     Return catalogue.Exists AndAlso catalogue.Length > 0
                 End Function)
        Else
            Assert.True(CType(Kernel, IPACTwareAction).ScanDeviceCatalogue())
        End If
        Pump()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Kernel IsNot Nothing Then CType(Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO)
        UI.ExitProgram()
        Main.Dispose()
        For r As Integer = 0 To 4
            Password(r, m_Passwords(r))
        Next
    End Sub

    Public ReadOnly Property Kernel As IPACTwareKernel
        Get
            Return UI.PACTwareKernel()
        End Get
    End Property

    ''' <summary>The add-in with the class id.</summary>
    Public Function Addin(ByVal id As String) As IPACTwareAddinKernel
        Return UI.Addins.Single(Function(a) CType(a, IPACTwareDescriptor).id = id)
    End Function

    ''' <summary>Adds the catalogue entry of that name below the node (Nothing: at the root); gives the new node.</summary>
    Public Function AddNode(ByVal name As String, Optional ByVal parent As IPACTwareProjectNode = Nothing) As IPACTwareProjectNode
        Dim nodes As IPACTwareProjectNodeCollection = Kernel.Project.Collection
        Dim before As Integer = nodes.Count
        Assert.True(Kernel.Project.AddProjectNode(If(parent Is Nothing, "", CType(parent, IPACTwareDescriptor).id), "", CType(CatalogueEntry(Kernel, name), IPACTwareDescriptor).id, Guid.NewGuid().ToString("B").ToUpper()))
        Pump()
        Return nodes.Item(before + 1)
    End Function

    ''' <summary>Runs the message loop until done (at most 20 s); without done, a short while.</summary>
    Public Shared Sub Pump(Optional ByVal done As Func(Of Boolean) = Nothing)
        Dim stopAt As Date = Date.Now.AddSeconds(If(done Is Nothing, 0.2, 20))
        Do Until (done IsNot Nothing AndAlso done()) OrElse Date.Now > stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>Chooses the role in the login window, types the password and clicks OK.</summary>
    Public Shared Sub LogIn(ByVal wnd As Form, ByVal role As Integer, ByVal password As String)
        Dim users As ComboBox = Find(Of ComboBox)(wnd, "cmbUser")
        users.SelectedItem = users.Items.Cast(Of Object)().Single(Function(i) CInt(CallByName(i, "Id", CallType.Get)) = role)
        Find(Of TextBox)(wnd, "txtPassword").Text = password
        Click(wnd, "btOk")
    End Sub

    ''' <summary>Clicks the menu item of the main window's top menu as a user does (its captions without "&amp;"; a path goes down the submenus).</summary>
    Public Sub Menu(ByVal top As PACTwareEnumMenuTyp, ByVal ParamArray path As String())
        Dim item As ToolStripMenuItem = Main.TopMenu(top)
        Main.BuildMenu(item)
        For Each caption As String In path
            item = item.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text.Replace("&", "") = caption)
        Next
        Assert.True(item.Enabled, String.Join(" > ", path) & " is disabled")
        item.PerformClick()
        Pump()
    End Sub

    ''' <summary>The control of that name in the window.</summary>
    Public Shared Function Find(Of T As Control)(ByVal wnd As Control, ByVal name As String) As T
        Return CType(wnd.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Clicks the button (or check box) of that name as a user does, whether or not its panel is shown.</summary>
    Public Shared Sub Click(ByVal wnd As Control, ByVal name As String)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Find(Of Control)(wnd, name), {EventArgs.Empty})
    End Sub

    ''' <summary>The text of a message box (Mono's message box form keeps it in a private field).</summary>
    Public Shared Function MessageText(ByVal box As Form) As String
        Return CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
    End Function

    ''' <summary>Answers the next message box with the button captioned text.</summary>
    Public Shared Sub Answer(ByVal text As String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   Dim b As Button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = text)
                                   If b IsNot Nothing Then
                                       t.Dispose()
                                       b.PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Types the file's name into the next file window and clicks its Open or Save.</summary>
    Public Shared Sub FileName(ByVal file As String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault()
                               Dim names As ComboBox() = f.Controls.OfType(Of ComboBox).Where(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).ToArray()
                               If names.Length = 0 Then Return
                               t.Dispose()
                               names(0).Text = file
                               f.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
                           End Sub
        t.Start()
    End Sub

    ' The frame's events.
    Public Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowModalWindow
        Dim f As Form = CType(wnd, Form)
        Shown.Add(wnd.Caption)
        If Modal.Count = 0 Then Return
        Dim act As Action(Of Form) = Modal.Dequeue()
        AddHandler f.Shown, Sub()
                                Try
                                    act(f)
                                Finally
                                    If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                                End Try
                            End Sub
    End Sub
    Public Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowProgressWindow
        Dim act As Action(Of Form) = OnProgress
        OnProgress = Nothing
        If act IsNot Nothing Then AddHandler CType(wnd, Form).Shown, Sub() act(CType(wnd, Form))
    End Sub
    Public Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowWindow
    End Sub
    Public Sub OnInitialisedFinished() Implements IPACTwareUIKernelEvents.OnInitialisedFinished
    End Sub
    Public Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem) Implements IPACTwareUIKernelEvents.OnShowDeviceMenu
    End Sub
End Class
