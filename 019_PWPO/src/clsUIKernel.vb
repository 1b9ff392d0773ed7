Imports System.Reflection

''' <summary>
''' The one UI-kernel object of the frame. The kernel and every part get it through
''' IPACTwareKernelInt.Initialise and IPACTwareAddinKernel.Initialise and cast it to the interfaces
''' below. Windows are kept in the order they were opened; Item takes a 1-based position or a window
''' id, and an id not found gives Nothing.
''' </summary>
Public Class clsUIKernel
    Implements IPACTwareUIKernel, IPACTwareUIKernel3, IPACTwareUIKernel4, IPACTwareWindowCollection, _
        IPACTwareGUIThreadInvoker, IPACTwareUIKernelAction, IPACTwareProgramParameter, IPACTwareDescriptor

    Public Const CCLASSID_PWPO As String = "{6E0C1A52-3B7D-4C0E-9A51-2F8D4E6B7C19}"
    Public Const CREGPATH As String = "Software\PACTware\PACTware 3.5\"
    ''' <summary>German, the language of the parts' built-in texts.</summary>
    Public Const CDEFLANGUAGEID As Integer = 1031
    ''' <summary>Program parameters as read by the add-ins (the default xmlns is taken as "x").</summary>
    Private Const CDEFPARAMETER As String = "<PACTware xmlns=""x-schema:PWPOParameterSchema.xml""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""1""/></Parameters></PACTware>"

    Private m_Main As Form
    Private m_Kernel As IPACTwareKernel
    Private m_Addins As New List(Of IPACTwareAddinKernel)
    Private m_Windows As New List(Of frmWindow)
    Private m_Sinks As New List(Of IPACTwareUIKernelEvents)
    Private m_Sinks3 As New List(Of IPACTwareUIKernelEvents3)
    Private m_Sinks4 As New List(Of IPACTwareUIKernelEvents4)
    Private m_WindowSinks As New List(Of IPACTwareWindowCollectionEvents)
    Private m_ParameterSinks As New List(Of IPACTwareProgramParameterEvents)
    Private m_Parameter As String = CDEFPARAMETER
    Private m_Exited As Boolean

    ''' <summary>
    ''' The main window's handle is made here, so BeginInvoke works before the message loop runs.
    ''' </summary>
    Public Sub New(ByVal main As Form)
        m_Main = main
        Dim h As IntPtr = m_Main.Handle
    End Sub

    Public ReadOnly Property MainWindow() As Form
        Get
            Return m_Main
        End Get
    End Property

    Public ReadOnly Property Addins() As List(Of IPACTwareAddinKernel)
        Get
            Return m_Addins
        End Get
    End Property

#Region "Start and exit"
    ''' <summary>
    ''' Initialises the kernel with this object, loads the add-ins and raises OnInitialisedFinished
    ''' once. A False from the kernel's Initialise returns False with nothing else loaded.
    ''' </summary>
    Public Function Start(ByVal kernel As IPACTwareKernelInt) As Boolean
        m_Kernel = TryCast(kernel, IPACTwareKernel)
        If Not kernel.Initialise(Me) Then
            m_Kernel = Nothing
            Return False
        End If
        LoadAddins()
        For Each sink As IPACTwareUIKernelEvents In m_Sinks.ToArray()
            ' an add-in failing here is reported; the start goes on
            Try
                sink.OnInitialisedFinished()
            Catch ex As Exception
                ReportError(Me, ex.Message)
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Loads every add-in registered under PWADDIN (PATH and OBJECT, as the kernel loads PWDB) and
    ''' keeps those whose Initialise returns True.
    ''' </summary>
    Private Sub LoadAddins()
        Dim addin As IPACTwareAddinKernel
        Dim names As Collection

        names = PWUtil3.clsRegistry.EnumerateSections(Microsoft.Win32.Registry.LocalMachine, CREGPATH & "\PWADDIN")
        If names Is Nothing Then Exit Sub
        For Each name As String In names
            addin = CType(LoadObject("PWADDIN\" & name, "PWID.IPACTwareAddinKernel"), IPACTwareAddinKernel)
            If addin IsNot Nothing Then
                Try
                    If addin.Initialise(Me) Then m_Addins.Add(addin)
                Catch ex As Exception
                    ReportError(Me, "PWADDIN\" & name & ": " & ex.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads PATH and OBJECT under the given key below CREGPATH as the kernel does. PATH may start with
    ''' $(PACTwarePath), the program folder. Without OBJECT the first type implementing
    ''' objecttype is created; with it, the class assemblyname.OBJECT. Failures are reported and
    ''' give Nothing.
    ''' </summary>
    Public Function LoadObject(ByVal registrypath As String, ByVal objecttype As String) As Object
        Dim pathname, objecttypename As String
        Dim asm As Assembly

        pathname = CStr(PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, CREGPATH, registrypath, "PATH", ""))
        objecttypename = CStr(PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, CREGPATH, registrypath, "OBJECT", ""))
        pathname = Replace(pathname, "$(PACTwarePath)", ProgramPath())
        If pathname = "" OrElse Not IO.File.Exists(pathname) Then
            ReportError(Me, registrypath & ": " & pathname & " not found")
            Return Nothing
        End If
        Try
            asm = Assembly.LoadFrom(pathname)
            If objecttypename <> "" Then
                Return asm.CreateInstance(asm.GetName().Name & "." & objecttypename)
            End If
            For Each t As Type In asm.GetTypes()
                If t.IsClass AndAlso Not t.IsAbstract AndAlso t.GetInterface(objecttype) IsNot Nothing Then
                    Return Activator.CreateInstance(t)
                End If
            Next
            ReportError(Me, registrypath & ": no " & objecttype & " in " & pathname)
        Catch ex As Exception
            ReportError(Me, registrypath & ": " & pathname & ": " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>The program folder with a trailing separator, as the registry's PATH holds it.</summary>
    Public Shared Function ProgramPath() As String
        Dim p As String = CStr(PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, CREGPATH, "", "PATH", ""))
        If p = "" Then p = AppDomain.CurrentDomain.BaseDirectory
        If Not p.EndsWith(IO.Path.DirectorySeparatorChar) Then p &= IO.Path.DirectorySeparatorChar
        Return p
    End Function

    ''' <summary>
    ''' The exit sequence: the kernel asks to save a changed project (through NewProject with Ask,
    ''' which shows its save dialog; Cancel stops the exit), the add-ins unload, then the windows
    ''' left, then the kernel terminates. Once the add-ins are gone the exit goes on past a window
    ''' that refuses to unload. Returns False when the exit was stopped.
    ''' </summary>
    Public Function ExitProgram() As Boolean
        If m_Exited Then Return True
        If m_Kernel IsNot Nothing Then
            If Not CType(m_Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK) Then Return False
        End If
        For Each addin As IPACTwareAddinKernel In m_Addins.ToArray()
            Try
                addin.Unload()
            Catch ex As Exception
                ReportError(Me, ex.Message)
            End Try
        Next
        m_Addins.Clear()
        For Each wnd As frmWindow In m_Windows.ToArray()
            If Not CType(wnd, IPACTwareWindow).Unload() Then wnd.CloseUnasked()
        Next
        If m_Kernel IsNot Nothing Then CType(m_Kernel, IPACTwareKernelInt).Terminate()
        m_Kernel = Nothing
        m_Exited = True
        Return True
    End Function
#End Region

#Region "Windows"
    ''' <summary>
    ''' Finds the control class for a ProgId: a bare class name in the source's assembly,
    ''' "assembly.class", or "path|assembly.class" with the assembly loaded from path. Gives
    ''' Nothing when no class is found.
    ''' </summary>
    Public Function ResolveProgId(ByVal progid As String, ByVal src As Object) As Type
        Dim asm As Assembly = src.GetType().Assembly
        Dim name As String = progid
        Dim p As Integer = progid.IndexOf("|"c)
        Dim t As Type

        If p >= 0 Then
            asm = Assembly.LoadFrom(progid.Substring(0, p))
            name = progid.Substring(p + 1)
        End If
        t = FindType(asm, name)
        If t Is Nothing AndAlso p < 0 AndAlso name.Contains(".") Then
            ' "assembly.class": the assembly named by the first part, from the program folder
            Dim asmname As String = name.Substring(0, name.IndexOf("."c))
            For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If a.GetName().Name = asmname Then asm = a : Exit For
            Next
            If asm.GetName().Name <> asmname AndAlso IO.File.Exists(ProgramPath() & asmname & ".dll") Then
                asm = Assembly.LoadFrom(ProgramPath() & asmname & ".dll")
            End If
            t = FindType(asm, name)
        End If
        Return t
    End Function

    ''' <summary>The full name, else a class whose name is the last part of it.</summary>
    Private Shared Function FindType(ByVal asm As Assembly, ByVal name As String) As Type
        Dim t As Type = asm.GetType(name, False, True)
        If t IsNot Nothing Then Return t
        Dim last As String = name.Substring(name.LastIndexOf("."c) + 1)
        For Each t In asm.GetTypes()
            If String.Compare(t.Name, last, True) = 0 AndAlso GetType(IPACTwareControl).IsAssignableFrom(t) Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a window for src. Other than progress windows it hosts the control the source names
    ''' through GetUserInterfaceProgId; an empty ProgId opens nothing, one that names no control is
    ''' reported to the kernel's error handler. Modal and progress windows block until closed. Gives
    ''' the window id, or "" when nothing was opened.
    ''' </summary>
    Public Function OpenWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String, ByVal wtyp As PACTwareEnumWindowTyp, Optional ByVal modal As Boolean = True) As String
        Dim ctrl As Control = Nothing
        Dim progid As String = ""
        Dim wnd As frmWindow
        Dim id As String

        ' An MDI window open for the same source, type and info is brought to the front, not opened twice.
        If wtyp = PACTwareEnumWindowTyp.ID_WINDOW_MDI Then
            wnd = m_Windows.Find(Function(w) w.WindowTyp = wtyp AndAlso w.Source Is src AndAlso w.UiTyp = uityp AndAlso w.UiTypInfo = typinfo)
            If wnd IsNot Nothing Then
                wnd.Activate()
                Return wnd.id
            End If
        End If
        If wtyp <> PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS Then
            If TypeOf src Is IPACTwareControlInformation Then
                progid = CType(src, IPACTwareControlInformation).GetUserInterfaceProgId(uityp, typinfo)
            End If
            If progid = "" Then Return ""
            Try
                Dim t As Type = ResolveProgId(progid, src)
                If t IsNot Nothing Then ctrl = TryCast(Activator.CreateInstance(t), Control)
            Catch ex As Exception
                ReportError(src, progid & ": " & ex.Message)
                Return ""
            End Try
            If Not TypeOf ctrl Is IPACTwareControl Then
                ReportError(src, "No control for ProgId " & progid)
                Return ""
            End If
        End If

        id = Guid.NewGuid().ToString("B").ToUpper()
        wnd = New frmWindow(Me, id, src, wtyp, uityp, typinfo, ctrl)
        If TypeOf src Is IPACTwareWindowEvents Then CType(wnd, IPACTwareWindow).AddEventSink(CType(src, IPACTwareWindowEvents))
        m_Windows.Add(wnd)
        For Each sink As IPACTwareWindowCollectionEvents In m_WindowSinks.ToArray()
            sink.OnAdd(id)
        Next
        If ctrl IsNot Nothing Then
            If Not CType(ctrl, IPACTwareControl).Initialise(wnd, src, uityp, typinfo) Then
                RemoveWindow(wnd)
                wnd.Dispose()
                Return ""
            End If
        End If

        Select Case wtyp
            Case PACTwareEnumWindowTyp.ID_WINDOW_MDI
                For Each sink As IPACTwareUIKernelEvents In m_Sinks.ToArray()
                    sink.OnShowWindow(id, wnd)
                Next
                wnd.MdiParent = m_Main
                wnd.Show()
            Case Else
                If wtyp = PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS Then
                    For Each sink As IPACTwareUIKernelEvents In m_Sinks.ToArray()
                        sink.OnShowProgressWindow(id, wnd)
                    Next
                Else
                    For Each sink As IPACTwareUIKernelEvents In m_Sinks.ToArray()
                        sink.OnShowModalWindow(id, wnd)
                    Next
                End If
                If Not modal Then
                    wnd.Owner = m_Main
                    wnd.Show()
                ElseIf m_Main.Visible Then
                    wnd.ShowDialog(m_Main)
                    wnd.Dispose()
                Else
                    wnd.ShowDialog()
                    wnd.Dispose()
                End If
        End Select
        Return id
    End Function

    Friend Sub RemoveWindow(ByVal wnd As frmWindow)
        If m_Windows.Remove(wnd) Then
            For Each sink As IPACTwareWindowCollectionEvents In m_WindowSinks.ToArray()
                sink.OnRemove(CType(wnd, IPACTwareDescriptor).id)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds an error to the kernel's error handler, which passes it to its sinks; without a kernel
    ''' the error goes to the trace.
    ''' </summary>
    Public Sub ReportError(ByVal src As IPACTwareDescriptor, ByVal desc As String)
        Trace.WriteLine("PWPO: " & desc)
        If TypeOf m_Kernel Is IPACTwareErrorHandler Then CType(m_Kernel, IPACTwareErrorHandler).Add(src, desc)
    End Sub
#End Region

#Region "Menu click"
    ''' <summary>
    ''' The click of a menu item from owner (an add-in or a project node): a non-empty ProgId for
    ''' the item's UiTyp and UiTypInfo opens that window, else owner.StartApplication runs. Gives
    ''' the window id or what StartApplication returns.
    ''' </summary>
    Public Function MenuClick(ByVal owner As Object, ByVal item As IPACTwareMenuItem) As String
        Return DoAction(owner, item.UiTyp, item.UiTypInfo)
    End Function

    Private Function DoAction(ByVal owner As Object, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
        Dim progid As String = ""
        If TypeOf owner Is IPACTwareControlInformation Then
            progid = CType(owner, IPACTwareControlInformation).GetUserInterfaceProgId(uityp, typinfo)
        End If
        If progid <> "" Then Return ShowWindow(CType(owner, IPACTwareDescriptor), uityp, typinfo)
        If TypeOf owner Is IPACTwareAddinKernel Then Return CType(owner, IPACTwareAddinKernel).StartApplication(uityp, typinfo)
        If TypeOf owner Is IPACTwareProjectNodeInt Then Return CType(owner, IPACTwareProjectNodeInt).StartApplication(uityp, typinfo)
        Return ""
    End Function
#End Region

#Region "IPACTwareUIKernel"
    Public ReadOnly Property Language() As Integer Implements IPACTwareUIKernel.Language
        Get
            Return CDEFLANGUAGEID
        End Get
    End Property

    Public Function AddEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.AddEventSink
        If m_Sinks.Contains(sink) Then Return False
        m_Sinks.Add(sink)
        Return True
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.RemoveEventSink
        Return m_Sinks.Remove(sink)
    End Function

    Public Function PACTwareKernel() As IPACTwareKernel Implements IPACTwareUIKernel.PACTwareKernel
        Return m_Kernel
    End Function

    Public Function ShowWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernel.ShowWindow
        Return OpenWindow(src, uityp, typinfo, PACTwareEnumWindowTyp.ID_WINDOW_MDI)
    End Function

    Public Function ShowModalWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernel.ShowModalWindow
        Return OpenWindow(src, uityp, typinfo, PACTwareEnumWindowTyp.ID_WINDOW_MODAL)
    End Function

    ''' <summary>MsgBox values are those of PACTwareEnumMessageTypes and PACTwareEnumMessageReturn.</summary>
    Public Function ShowMessageBox(ByVal src As IPACTwareDescriptor, ByVal message As String, ByVal Title As String, ByVal typ As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.ShowMessageBox
        Return CType(MessageBox.Show(message, Title, CType(typ And 7, MessageBoxButtons), CType(typ And &H70, MessageBoxIcon), CType(typ And &H300, MessageBoxDefaultButton)), PACTwareEnumMessageReturn)
    End Function

    ''' <summary>
    ''' Pops up the selected node's Device menu at the mouse; a click also goes to the sinks'
    ''' OnShowDeviceMenu with the returned id.
    ''' </summary>
    Public Function ShowDeviceMenu(ByVal node As IPACTwareProjectNode) As String Implements IPACTwareUIKernel.ShowDeviceMenu
        Dim seqid As String = Guid.NewGuid().ToString("B").ToUpper()
        Dim menu As New ContextMenuStrip
        CType(m_Main, frmMain).AddMenuItems(menu.Items, node, PACTwareEnumMenuTyp.ID_MENU_DEVICE, seqid)
        menu.Show(Cursor.Position)
        Return seqid
    End Function

    Friend Sub OnDeviceMenuClick(ByVal seqid As String, ByVal item As IPACTwareMenuItem)
        For Each sink As IPACTwareUIKernelEvents In m_Sinks.ToArray()
            sink.OnShowDeviceMenu(seqid, item)
        Next
    End Sub

    Public Function ShowProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String Implements IPACTwareUIKernel.ShowProgressWindow
        Return OpenWindow(src, PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, title, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS)
    End Function

    Public Function ShowNonModalProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String Implements IPACTwareUIKernel.ShowNonModalProgressWindow
        Return OpenWindow(src, PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, title, PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS, False)
    End Function
#End Region

#Region "IPACTwareUIKernel3, IPACTwareUIKernel4"
    Public Function AddEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.AddEventSink3
        If m_Sinks3.Contains(sink) Then Return False
        m_Sinks3.Add(sink)
        Return True
    End Function

    Public Function RemoveEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.RemoveEventSink3
        Return m_Sinks3.Remove(sink)
    End Function

    ''' <summary>No part offers plant node menus, so nothing is shown.</summary>
    Public Function ShowPlantNodeMenu(ByVal node As IPACTwarePlantNode3) As String Implements IPACTwareUIKernel3.ShowPlantNodeMenu
        Return ""
    End Function

    ''' <summary>
    ''' Runs the providers one after another behind a progress window and blocks until the last
    ''' has reported OnEndAction; the sinks then get OnStartAsyncAction with True only when every
    ''' provider ended with success.
    ''' </summary>
    Public Function StartAsyncAction(ByVal refid As String, ByVal title As String, ByVal actioncol As IPACTwareAsyncActionProviderCollection) As Boolean Implements IPACTwareUIKernel3.StartAsyncAction
        Dim action As New clsAsyncAction(Me, refid, actioncol)
        If ShowProgressWindow(action, title) = "" Then Return False
        For Each sink As IPACTwareUIKernelEvents3 In m_Sinks3.ToArray()
            sink.OnStartAsyncAction(refid, action.Success)
        Next
        Return True
    End Function

    Public Function AddEventSink4(ByVal sink As IPACTwareUIKernelEvents4) As Boolean Implements IPACTwareUIKernel4.AddEventSink4
        If m_Sinks4.Contains(sink) Then Return False
        m_Sinks4.Add(sink)
        Return True
    End Function

    Public Function RemoveEventSink4(ByVal sink As IPACTwareUIKernelEvents4) As Boolean Implements IPACTwareUIKernel4.RemoveEventSink4
        Return m_Sinks4.Remove(sink)
    End Function

    ''' <summary>The command line of a later start, handed over to this running program, goes to the sinks.</summary>
    Public Sub OnSingleInstanceReloaded(ByVal cmdline As String)
        For Each sink As IPACTwareUIKernelEvents4 In m_Sinks4.ToArray()
            sink.OnSingleInstanceReloaded(cmdline)
        Next
    End Sub
#End Region

#Region "IPACTwareWindowCollection"
    Public Function WindowCol_AddEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.AddEventSink
        If m_WindowSinks.Contains(sink) Then Return False
        m_WindowSinks.Add(sink)
        Return True
    End Function

    Public Function WindowCol_RemoveEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.RemoveEventSink
        Return m_WindowSinks.Remove(sink)
    End Function

    Public Function Item(ByVal index As Object) As IPACTwareWindow Implements IPACTwareWindowCollection.Item
        If TypeOf index Is String Then
            For Each wnd As IPACTwareWindow In m_Windows
                If wnd.id = CStr(index) Then Return wnd
            Next
        ElseIf CInt(index) >= 1 AndAlso CInt(index) <= m_Windows.Count Then
            Return m_Windows(CInt(index) - 1)
        End If
        Return Nothing
    End Function

    Public ReadOnly Property Count() As Integer Implements IPACTwareWindowCollection.Count
        Get
            Return m_Windows.Count
        End Get
    End Property
#End Region

#Region "IPACTwareGUIThreadInvoker"
    ''' <summary>Queues dlgt to the GUI thread; Nothing when the main window is gone.</summary>
    Public Function BeginInvoke(ByVal dlgt As System.Delegate) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        Return BeginInvoke(dlgt, New Object() {})
    End Function

    Public Function BeginInvoke(ByVal dlgt As System.Delegate, ByVal ParamArray args As Object()) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        If m_Main.IsDisposed Then Return Nothing
        Return m_Main.BeginInvoke(dlgt, args)
    End Function

    Public Function Invoke(ByVal dlgt As System.Delegate) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return Invoke(dlgt, New Object() {})
    End Function

    Public Function Invoke(ByVal dlgt As System.Delegate, ByVal ParamArray args As Object()) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return m_Main.Invoke(dlgt, args)
    End Function
#End Region

#Region "IPACTwareUIKernelAction"
    Public Function DoProjectNodeAction(ByVal projectnode As IPACTwareProjectNode, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernelAction.DoProjectNodeAction
        Return DoAction(projectnode, uityp, typinfo)
    End Function
#End Region

#Region "IPACTwareProgramParameter"
    Public Function Parameter_AddEventSink(ByVal sink As IPACTwareProgramParameterEvents) As Boolean Implements IPACTwareProgramParameter.AddEventSink
        If m_ParameterSinks.Contains(sink) Then Return False
        m_ParameterSinks.Add(sink)
        Return True
    End Function

    Public Function Parameter_RemoveEventSink(ByVal sink As IPACTwareProgramParameterEvents) As Boolean Implements IPACTwareProgramParameter.RemoveEventSink
        Return m_ParameterSinks.Remove(sink)
    End Function

    Public Function GetParameter() As String Implements IPACTwareProgramParameter.GetParameter
        Return m_Parameter
    End Function

    ''' <summary>Any sink can refuse; otherwise the parameters are kept and every sink is told.</summary>
    Public Function SetParameter(ByVal xmlstream As String) As Boolean Implements IPACTwareProgramParameter.SetParameter
        For Each sink As IPACTwareProgramParameterEvents In m_ParameterSinks.ToArray()
            If Not sink.SetParameterValid(xmlstream) Then Return False
        Next
        m_Parameter = xmlstream
        For Each sink As IPACTwareProgramParameterEvents In m_ParameterSinks.ToArray()
            sink.OnSetParameter(xmlstream)
        Next
        Return True
    End Function
#End Region

#Region "IPACTwareDescriptor"
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return CCLASSID_PWPO
        End Get
    End Property

    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
        Get
            Return "3.5"
        End Get
    End Property

    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_PWPO
        End Get
    End Property
#End Region

End Class
