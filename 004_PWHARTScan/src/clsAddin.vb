' Hooks a HART scan add-in into the host. Initialise stores the kernel objects in shared globals,
' registers this object as UI-kernel, action, project and persistence sink, and builds a clsBO
' that holds the scan state. Host callbacks are then passed to that clsBO, which handles node
' events, saves and loads project data as one string, and can refuse disconnects while a scan
' runs. The Extras menu item, the startup path and the project-open path all open the same window
' through the tag "####HART_SCAN####", which GetUserInterfaceProgId maps to a control name. Unload
' undoes the registrations and clears the globals.
Option Strict Off
Option Explicit On

Imports PWID

''' <summary>
''' Entry point of the add-in. It registers itself for UI-kernel, action and project events, and for
''' project persistence. It only becomes active for the maintenance or planning engineer user roles.
''' </summary>
Public Class clsAddin
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareAddinKernel
    Implements PWID.IPACTwareControlInformation
    Implements PWID.IPACTwareUIKernelEvents
    Implements PWID.IPACTwareProjectEvents
    Implements PWID.IPACTwarePersistentData
    Implements PWID.IPACTwareActionEvents

#Region "  Declarations  "

    ''' <summary>
    ''' Menu caption filled by SetLanguage; it stays Nothing until Initialise has called
    ''' SetLanguage.
    ''' </summary>
    Private m_MenuExtHartScanStr As String
    ''' <summary>
    ''' Id of the main window, given through MainWndId; Unload looks the window up by it only when
    ''' it is not empty.
    ''' </summary>
    Private m_MainWndId As String
    ''' <summary>
    ''' Holds the scan data and logic. It is created in Initialise and destroyed in Unload, so it is
    ''' Nothing before, after, and whenever Initialise rejected the user role.
    ''' </summary>
    Private m_oBO As clsBO
    ''' <summary>
    ''' Set by SetData when project data arrives and cleared by OnOpenProject, so the auto-start
    ''' window opens at most once per loaded project.
    ''' </summary>
    Private m_bProjectLoaded As Boolean

#End Region

    Private Sub SetLanguage()
        ' The text is looked up under this class's name, which TypeName(Me) gives as "clsAddin",
        ' and the key "MenuExtHartScan".
        m_MenuExtHartScanStr = MainLanguage.GetString(TypeName(Me), "MenuExtHartScan", "&Hart Advanced Scan")
    End Sub

    WriteOnly Property MainWndId() As String
        Set(ByVal value As String)
            m_MainWndId = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a window request to the control that implements it. Only the tag "####HART_SCAN####"
    ''' with the standard add-in type, and the About type, give a name. Any other combination, or an
    ''' exception, yields an empty string.
    ''' </summary>
    Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        Dim sProgId As String = ""
        Try
            TraceIn()
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
                    Select Case typinfo
                        Case "####HART_SCAN####"
                            sProgId = "ctrlMainHartScan"
                        Case Else
                    End Select
                Case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
                    sProgId = "ctrlHartScanAbout"
                Case Else
            End Select
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        GetUserInterfaceProgId = sProgId
    End Function

#Region " IPACTwareDescriptor "

    Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            IPACTwareDescriptor_id = "{1595CDAE-B828-438b-96C3-731627ED702D}"
        End Get
    End Property

    Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            IPACTwareDescriptor_typ = PACTwareEnumObjectTyp.ID_PWADDIN
        End Get
    End Property

    Overrides ReadOnly Property IPACTwareInfomation_Description() As String
        Get
            Return "PACtware 3.0 Hart Scan Addin"
        End Get
    End Property

    Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return "ZX Hart Scan Addin"
        End Get
    End Property

#End Region

#Region "  Properties "

    'Must not be changed! - POs link to this property!!!!
    ReadOnly Property BusinessObject() As clsBO
        Get
            Return m_oBO
        End Get
    End Property

    'Must not be changed! - POs link to this property!!!!
    ReadOnly Property WorkDir() As String
        Get
            Dim oAssembly As System.Reflection.Assembly
            Dim Pos As Integer

            Try
                oAssembly = System.Reflection.Assembly.GetExecutingAssembly()
                WorkDir = oAssembly.Location
                ' Strips the file name but keeps the trailing separator. Example: "C:\App\x.dll"
                ' has Pos = 6, so Remove(7, 5) gives "C:\App\". With no separator, or one only at
                ' index 0, the full location is returned.
                Pos = WorkDir.LastIndexOf(IO.Path.DirectorySeparatorChar)
                If Pos > 0 Then
                    WorkDir = WorkDir.Remove(Pos + 1, WorkDir.Length - Pos - 1)
                End If
            Catch ex As Exception
                ' On failure the error goes to the host error list and WorkDir returns what it
                ' held so far: Nothing if the location could not be read, or the full location if
                ' the trimming failed.
                PWBOError.Add(Me, ex.Message)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Adds one item to the Extras menu and returns Nothing for every other menu type or on error.
    ''' The item carries the same type and tag that GetUserInterfaceProgId maps to ctrlMainHartScan.
    ''' </summary>
    Function GetMenu(ByVal typ As PACTwareEnumMenuTyp, ByVal node As IPACTwareProjectNode) As PWID.IPACTwareMenu Implements PWID.IPACTwareAddinKernel.GetMenu
        Dim oMenu As clsMenu
        Dim oItem As PWUtil3.clsMenuItem

        GetMenu = Nothing
        Try
            TraceIn()
            oMenu = Nothing
            Select Case typ
                Case PACTwareEnumMenuTyp.ID_MENU_EXTRAS
                    oMenu = New clsMenu
                    ' The icon is read from a resource embedded in this assembly, named relative
                    ' to this type's namespace.
                    oItem = New clsMenuItem(m_MenuExtHartScanStr, False, True, New System.Drawing.Icon(Me.GetType, "HartScan.ICO"), Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, "####HART_SCAN####")
                    oMenu.Add(oItem)
                Case Else
            End Select

            GetMenu = oMenu

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function


#End Region

#Region "  Methods "

    ''' <summary>
    ''' Returns True only when the kernel's user role is maintenance or planning engineer. For any
    ''' other role nothing is created or registered, and the add-in stays inactive.
    ''' </summary>
    Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean Implements IPACTwareAddinKernel.Initialise
        Initialise = False
        Try
            TraceIn()
            ' PWBO must be set first because the role check reads it.
            PWBO = kernel.PACTwareKernel
            If PWBO.UserRole = PACTwareEnumUserRole.ID_USER_MAINTENANCE Or PWBO.UserRole = PACTwareEnumUserRole.ID_USER_PLANNINGENGINEER Then
                PACTware = New clsPACTware
                MainLanguage = New clsLanguage(PACTware, "PWLNG", "PWGER.HLP", "GER", "Deutsch", 1031)
                ' m_oBO is created before any sink is registered, since the project, action and
                ' persistence handlers use it without a Nothing check.
                m_oBO = New clsBO

                m_oBO.NewData()

                PWPOUiKernel = kernel
                ' The same kernel object is stored in two globals, one as UI kernel and one as
                ' window collection.
                PWPOWindowCol = kernel

                m_bProjectLoaded = False

                PWPOUiKernel.AddEventSink(Me)

                ' In the same way, the business-object kernel serves as error sink, log and action
                ' source.
                PWBOError = PWBO
                PWBOLog = PWBO
                PWBOAction = PWBO
                PWBOAction.AddEventSink(Me)
                PWAddin = Me

                PWBO.Database.AddPersistentObject(Me)

                ' SetLanguage needs MainLanguage from above, and SetProjectEventsHandler needs
                ' PWAddin, so both calls must stay after those assignments.
                SetLanguage()
                SetProjectEventsHandler()
                Localization = New clsLanguageMessages

                m_oBO.FirstStart = True

                Initialise = True
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shuts down in steps. It closes the main window, then removes every event and persistence
    ''' registration before m_oBO is destroyed, so no callback reaches a Nothing m_oBO. Then it
    ''' clears the globals. Returns True only if all of this ran without an exception.
    ''' </summary>
    Function Unload() As Boolean Implements PWID.IPACTwareAddinKernel.Unload
        Dim WndId As String
        Dim Wnd As PWID.IPACTwareWindow

        Unload = False
        Try
            TraceIn()
            WndId = "0"
            If m_MainWndId <> "" Then
                Try
                    Wnd = PWPOWindowCol.Item(m_MainWndId)
                Catch
                    Wnd = Nothing
                End Try
                If Wnd Is Nothing = False Then WndId = "1"
            End If
            m_oBO.CloseMainWindowRequest()

            PWPOUiKernel.RemoveEventSink(Me)
            PWBOAction.RemoveEventSink(Me)
            m_oBO.Asyncronizer = Nothing
            m_oBO.OnlineAsyncronizer = Nothing
            PWBO.Database.RemovePersistentObject(Me)
            m_oBO.Destroy()
            m_oBO = Nothing

            ' Must run before PWBO and PWAddin are cleared below, because it reads both.
            ClearProjectEventsHandler()

            PWAddin = Nothing
            PWPOUiKernel = Nothing
            PWPOWindowCol = Nothing
            PWBO = Nothing
            PWBOError = Nothing
            PWBOLog = Nothing
            PWBOAction = Nothing
            PACTware = Nothing
            Localization.Destroy()
            Localization = Nothing

            Unload = True

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the setter does work. It stores the locale id in the shared clsLanguageMessages.LCID
    ''' and lets m_oBO refresh its texts. The check guards against m_oBO being Nothing outside an
    ''' active Initialise–Unload span.
    ''' </summary>
    Property Language() As Integer Implements PWID.IPACTwareAddinKernel.Language
        Get

        End Get
        Set(ByVal RHS As Integer)
            clsLanguageMessages.LCID = RHS
            If Not m_oBO Is Nothing Then m_oBO.LanguageUpdated()
        End Set
    End Property

    Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareAddinKernel.StartApplication
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        ' CStr(False) yields the string "False".
        StartApplication = CStr(False)
    End Function

    Function TerminateApplication(ByVal refid As String) As Boolean Implements PWID.IPACTwareAddinKernel.TerminateApplication
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    ReadOnly Property AddinTyp() As PWID.PACTwareEnumAddinTyp Implements PWID.IPACTwareAddinKernel.Typ
        Get
            AddinTyp = PACTwareEnumAddinTyp.ID_ADDIN_GENERAL
        End Get
    End Property

#Region " IPACTwareUIKernelEvents "

    ''' <summary>
    ''' After the host finishes starting, reopens the scan window if the setting frmHARTScan, read
    ''' by GetSettingExt with default "0", converts to a non-zero number. For example, Val("0")
    ''' gives 0 and nothing opens, while Val("1") gives 1 and the window opens.
    ''' </summary>
    Sub OnInitialisedFinished() Implements PWID.IPACTwareUIKernelEvents.OnInitialisedFinished
        Try
            TraceIn()

            '//HART SCAN
            If Val(GetSettingExt("Software\PACTware\PACTware 3.0\", "Settings", "frmHARTScan", "0")) Then
                PWPOUiKernel.ShowWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, "####HART_SCAN####")
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As PWID.IPACTwareMenuItem) Implements PWID.IPACTwareUIKernelEvents.OnShowDeviceMenu
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowModalWindow
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowProgressWindow
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Sub OnShowWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowWindow
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

#End Region

#Region " IPACTwareProjectEvents "

    Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean Implements PWID.IPACTwareProjectEvents.AddProjectNodeValid
        AddProjectNodeValid = True
    End Function

    ''' <summary>
    ''' Refuses to disconnect any node while m_oBO reports a running scan; otherwise allows it.
    ''' </summary>
    Function DisconnectNodeValid(ByVal id As String) As Boolean Implements PWID.IPACTwareProjectEvents.DisconnectNodeValid
        DisconnectNodeValid = True
        If m_oBO.IsScanStarted Then DisconnectNodeValid = False
    End Function

    ''' <summary>
    ''' Node add, connect, disconnect, remove and upload notifications are passed on to m_oBO with
    ''' the node id.
    ''' </summary>
    Sub OnAddProjectNode(ByVal refid As String, ByVal id As String) Implements PWID.IPACTwareProjectEvents.OnAddProjectNode
        m_oBO.OnNodeAdded(refid, id)
    End Sub

    Sub OnConnectNode(ByVal id As String) Implements PWID.IPACTwareProjectEvents.OnConnectNode
        m_oBO.OnNodeConnected(id)
    End Sub

    Sub OnDisconnectNode(ByVal id As String) Implements PWID.IPACTwareProjectEvents.OnDisconnectNode
        m_oBO.OnNodeDisconnected(id)
    End Sub

    Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents.OnDownloadNode

    End Sub

    Sub OnProjectNameChanged(ByVal name As String) Implements PWID.IPACTwareProjectEvents.OnProjectNameChanged

    End Sub

    Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String) Implements PWID.IPACTwareProjectEvents.OnRemoveProjectNode
        m_oBO.OnNodeDeleted(id)
    End Sub

    Sub OnUploadNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents.OnUploadNode
        m_oBO.OnNodeUploaded(id)
    End Sub

    Sub OnChanged(ByVal changed As Boolean) Implements PWID.IPACTwareProjectEvents.OnChanged

    End Sub

    Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean Implements PWID.IPACTwareProjectEvents.RemoveProjectNodeValid
        RemoveProjectNodeValid = True
    End Function

    Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String) Implements PWID.IPACTwareProjectEvents.OnMoveProjectNode

    End Sub

    Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents.OnSaveProjectNode

    End Sub

#End Region

#Region " IPACTwarePersistentData "

    ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
        Get
            Return m_oBO.Changed
        End Get
    End Property

    ''' <summary>
    ''' Project data is one string built by m_oBO.SaveData; SetData passes such a string to
    ''' m_oBO.LoadData.
    ''' </summary>
    Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData
        GetData = m_oBO.SaveData()
    End Function

    Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
        LockData = True
    End Function

    ''' <summary>
    ''' Reports the UI kernel as the owner of this persistent data.
    ''' </summary>
    ReadOnly Property ParentNode() As IPACTwareDescriptor Implements PWID.IPACTwarePersistentData.ParentNode
        Get
            ParentNode = PWPOUiKernel
        End Get
    End Property

    ''' <summary>
    ''' Flags the load so that the next OnOpenProject may open the scan window automatically.
    ''' </summary>
    Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData
        m_bProjectLoaded = True
        m_oBO.LoadData(data)
    End Sub

    Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData
        UnlockData = True
    End Function

#End Region

#Region " IPACTwareActionEvents "


    Sub OnChangeState(ByVal id As String, ByVal state As Boolean) Implements PWID.IPACTwareActionEvents.OnChangeState

    End Sub

    ''' <summary>
    ''' A new project resets m_oBO only when the host reports success.
    ''' </summary>
    Sub OnNewProject(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents.OnNewProject
        If success Then m_oBO.NewData()
    End Sub

    ''' <summary>
    ''' Opens the scan window only when auto start is configured and project data has been loaded
    ''' since the last automatic open. FirstStart is set first, and the flag is cleared afterwards,
    ''' so a second open without new data does nothing.
    ''' </summary>
    Sub OnOpenProject(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents.OnOpenProject
        If m_oBO.Config_AutoStartScan And m_bProjectLoaded Then
            m_oBO.FirstStart = True
            PWPOUiKernel.ShowWindow(PWAddin, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, "####HART_SCAN####")
            m_bProjectLoaded = False
        End If
    End Sub

    Sub OnSaveProject() Implements PWID.IPACTwareActionEvents.OnSaveProject
        m_oBO.OnProjSaved()
    End Sub

    Sub OnScanDeviceCatalgue(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents.OnScanDeviceCatalgue

    End Sub


    Function ScanDeviceCatalogueValid() As Boolean Implements PWID.IPACTwareActionEvents.ScanDeviceCatalogueValid
        ScanDeviceCatalogueValid = True
    End Function


#End Region

    ''' <summary>
    ''' Registers PWAddin, which Initialise sets to this object, for project events;
    ''' ClearProjectEventsHandler removes the same reference.
    ''' </summary>
    Sub SetProjectEventsHandler()
        PWBO.Project.AddEventSink(PWAddin)
    End Sub

    Sub ClearProjectEventsHandler()
        PWBO.Project.RemoveEventSink(PWAddin)
    End Sub

#End Region

End Class
