' Provides an error-monitor add-in to the host UI kernel, which it stores and subscribes to in
' Initialise; Initialise must run first because every other member relies on the language object
' or the kernel it sets up. GetMenu offers a View menu entry that carries either the load or the
' unload token, depending on whether a monitor window id is known. GetUserInterfaceProgId maps the
' load token to a control, and StartApplication handles the unload token by closing the window.
' Whether the monitor was open and not minimized is written to the registry in Unload and read
' back in OnInitialisedFinished to reopen it.
Option Strict Off
Option Explicit On 

Public Class clsAddin
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareAddinKernel
    Implements PWID.IPACTwareControlInformation
    Implements PWID.IPACTwareUIKernelEvents

    ''' <summary>
    ''' These tokens travel as typinfo between GetMenu, ShowWindow, GetUserInterfaceProgId and
    ''' StartApplication, so each comparison only matches the exact string.
    ''' </summary>
    Private Const CUIERRORMONITORLOAD As String = "####ERRORMONITORLOAD####"
    Private Const CUIERRORMONITORUNLOAD As String = "####ERRORMONITORUNLOAD####"

    Private m_MenuViewMonitorStr As String
    ''' <summary>
    ''' An empty string means no monitor window is known; a non-empty id checks the menu entry and
    ''' switches it to the unload token.
    ''' </summary>
    Private m_MonitorWndId As String

    'language file
    Private m_MainLanguage As PWUtil3.clsLanguage

    Private m_PWUiKernel As PWID.IPACTwareUIKernel

    'PACTware
    Private m_PACTware As PWUtil3.clsPACTware

    Private m_NameStr As String

    ''' <summary>
    ''' Strings are looked up under the section TypeName(Me), and the third argument is the German
    ''' fallback. Only the Language setter calls this.
    ''' </summary>
    Private Sub SetLanguage()
        Dim Name As String

        Name = TypeName(Me)
        m_MenuViewMonitorStr = m_MainLanguage.GetString(Name, "MenuViewMonitor", "&Fehler-Monitor")
        m_NameStr = m_MainLanguage.GetString(Name, Name, "Fehler-Monitor")
    End Sub

    Friend ReadOnly Property MainLanguage() As PWUtil3.clsLanguage
        Get
            MainLanguage = m_MainLanguage
        End Get
    End Property

    ''' <summary>
    ''' After storing the id, the host is asked to rebuild the View menu so the check mark and token
    ''' follow the new state. This happens only if the kernel also implements the add-in events
    ''' interface.
    ''' </summary>
    Public WriteOnly Property MonitorWndId() As String
        Set(ByVal Value As String)
            m_MonitorWndId = Value

            If TypeOf m_PWUiKernel Is PWID.IPACTwareAddinKernelEvents Then
                CType(m_PWUiKernel, PWID.IPACTwareAddinKernelEvents).OnMenuChanged(Me, PWID.PACTwareEnumMenuTyp.ID_MENU_VIEW)
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            IPACTwareInfomation_Name = m_NameStr
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for any other combination, including the unload token, or if tracing
    ''' throws.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        Dim RetVal As String

        RetVal = ""

        Try
            TraceIn()

            Select Case typ
                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
                    Select Case typinfo
                        Case CUIERRORMONITORLOAD
                            RetVal = "ctrlErrorMonitor"
                    End Select
                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
                    RetVal = "ctrlAbout"
            End Select

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
        GetUserInterfaceProgId = RetVal
    End Function

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            IPACTwareDescriptor_id = "{78C576A9-7A11-4661-AD43-7D11BFF41E0B}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            IPACTwareDescriptor_typ = PWID.PACTwareEnumObjectTyp.ID_PWADDIN
        End Get
    End Property

    ''' <summary>
    ''' Menu types other than View return Nothing. For example, with m_MonitorWndId = "" the entry
    ''' is unchecked (Not ("" = "") is False) and carries the load token; with "abc" it is checked
    ''' and carries the unload token.
    ''' </summary>
    Public Function GetMenu(ByVal typ As PWID.PACTwareEnumMenuTyp, ByVal node As PWID.IPACTwareProjectNode) As PWID.IPACTwareMenu Implements PWID.IPACTwareAddinKernel.GetMenu
        Dim RetVal As PWID.IPACTwareMenu
        Dim Menu As PWUtil3.clsMenu
        Dim Item As PWUtil3.clsMenuItem

        RetVal = Nothing

        Try
            TraceIn()

            Menu = Nothing

            Select Case typ
                Case PWID.PACTwareEnumMenuTyp.ID_MENU_VIEW
                    'view menu
                    Menu = New PWUtil3.clsMenu

                    ' IIf returns Object, and Option Strict Off lets it pass as the String
                    ' argument.
                    Item = New PWUtil3.clsMenuItem(m_MenuViewMonitorStr, (Not (m_MonitorWndId = "")), True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, IIf(m_MonitorWndId <> "", CUIERRORMONITORUNLOAD, CUIERRORMONITORLOAD))
                    Menu.Add(Item)
            End Select

            RetVal = Menu

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
        GetMenu = RetVal
    End Function

    ''' <summary>
    ''' Returns True only if every step completes; any exception is shown and leaves False.
    ''' </summary>
    Public Function Initialise(ByVal kernel As PWID.IPACTwareUIKernel) As Boolean Implements PWID.IPACTwareAddinKernel.Initialise
        Dim RetVal As Boolean

        RetVal = False

        Try
            TraceIn()

            m_PACTware = New PWUtil3.clsPACTware

            'init language
            m_MainLanguage = New PWUtil3.clsLanguage(m_PACTware, "PWEMOLNG", "PWHLPGER.CHM", "GER", "Deutsch", 1031)

            'set language
            CType(Me, PWID.IPACTwareAddinKernel).Language = kernel.Language

            m_PWUiKernel = kernel
            m_PWUiKernel.AddEventSink(Me)

            ' The same kernel object is assigned to both base-class members.
            PWBOError = kernel.PACTwareKernel()
            PWBOLog = kernel.PACTwareKernel()

            RetVal = True

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try

        Initialise = RetVal
    End Function

    ''' <summary>
    ''' Writes "1" only when the monitor window is found and not minimized. Otherwise it writes "0",
    ''' including when no id is known or the lookup fails.
    ''' </summary>
    Public Function Unload() As Boolean Implements PWID.IPACTwareAddinKernel.Unload
        Dim RetVal As Boolean
        Dim WndSaved As String
        Dim Wnd As PWID.IPACTwareWindow

        RetVal = False

        Try
            TraceIn()

            WndSaved = "0"

            If m_MonitorWndId <> "" Then
                Try
                    ' An id missing from the window collection may throw; that is treated the same
                    ' as having no window.
                    Wnd = CType(m_PWUiKernel, PWID.IPACTwareWindowCollection).Item(m_MonitorWndId)
                Catch
                    Wnd = Nothing
                End Try

                If Not (Wnd Is Nothing) Then
                    WndSaved = "1"
                    If (TypeOf Wnd Is Form) Then
                        'a minimized monitor is not reopened at the next start
                        If CType(Wnd, Form).WindowState = FormWindowState.Minimized Then
                            WndSaved = "0"
                        End If
                    End If
                End If
            End If

            ' OnInitialisedFinished reads this value at the next start. It is saved before the
            ' window is unloaded.
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmErrorMonitor", WndSaved)

            ' Wnd is still Nothing when no id was known, so nothing is unloaded in that case.
            If Not (Wnd Is Nothing) Then
                Wnd.Unload()
            End If

            ' Removes the sink added in Initialise, so no kernel events arrive after unloading.
            m_PWUiKernel.RemoveEventSink(Me)

            RetVal = True

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
        Unload = RetVal
    End Function

    Public Property Language() As Integer Implements PWID.IPACTwareAddinKernel.Language
        Get
            Language = m_MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            'set language
            m_MainLanguage.SetLanguageLcid(Value, False)

            'set all language depending stuff
            SetLanguage()
        End Set
    End Property

    ''' <summary>
    ''' Only the unload token does anything here, and the result is the Boolean turned into a string
    ''' by CStr.
    ''' </summary>
    Public Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareAddinKernel.StartApplication
        Dim RetVal As Boolean
        Dim Wnd As PWID.IPACTwareWindow

        RetVal = False

        Try
            TraceIn()

            Select Case typ
                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
                    Select Case typinfo
                        Case CUIERRORMONITORUNLOAD
                            ' Uses the same tolerant lookup as Unload: a missing window is simply
                            ' skipped.
                            If m_MonitorWndId <> "" Then
                                Try
                                    Wnd = CType(m_PWUiKernel, PWID.IPACTwareWindowCollection).Item(m_MonitorWndId)
                                Catch
                                    Wnd = Nothing
                                End Try

                                If Not (Wnd Is Nothing) Then
                                    Wnd.Unload()
                                End If
                            End If
                    End Select
            End Select

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try

        StartApplication = CStr(RetVal)
    End Function

    ''' <summary>
    ''' Traces only and returns False.
    ''' </summary>
    Public Function TerminateApplication(ByVal refid As String) As Boolean Implements PWID.IPACTwareAddinKernel.TerminateApplication
        Dim RetVal As Boolean

        RetVal = False

        Try
            TraceIn()

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try

        TerminateApplication = RetVal
    End Function

    Public ReadOnly Property Typ() As PWID.PACTwareEnumAddinTyp Implements PWID.IPACTwareAddinKernel.Typ
        Get
            Typ = PWID.PACTwareEnumAddinTyp.ID_ADDIN_GENERAL
        End Get
    End Property

    Public Sub OnInitialisedFinished() Implements PWID.IPACTwareUIKernelEvents.OnInitialisedFinished
        Try
            TraceIn()

            With m_PWUiKernel
                ' Val turns the stored text into a number. "1" opens the monitor, while "0", the
                ' default for a missing key, or non-numeric text gives 0 and leaves it closed.
                If Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmErrorMonitor", "0")) <> 0 Then
                    .ShowWindow(Me, PWID.PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, CUIERRORMONITORLOAD)
                End If
            End With

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Only traces; the modal, progress and window handlers below do the same, to satisfy the event
    ''' interface.
    ''' </summary>
    Public Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As PWID.IPACTwareMenuItem) Implements PWID.IPACTwareUIKernelEvents.OnShowDeviceMenu
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
    End Sub

    Public Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowModalWindow
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
    End Sub

    Public Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowProgressWindow
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
    End Sub

    Public Sub OnShowWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowWindow
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch exp As Exception
            ShowExeption(exp)
        End Try
    End Sub

End Class
