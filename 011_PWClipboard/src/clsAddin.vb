' Registers a clipboard view with the host UI kernel: it offers a View menu entry that either
' loads or unloads the clipboard window, maps the load token to a control name, and closes the
' window through the kernel's window collection when the unload token arrives. Initialise must run
' first, since it creates the language object, stores the kernel, subscribes to its events and
' loads the localized menu text. The window id written through ClipboardWndId is the shared state:
' while it is non-empty the menu entry carries the unload token. Unload saves whether the window
' was open and not minimized, and OnInitialisedFinished reads that setting to reopen the window on
' the next start.
Option Strict On
Option Explicit On 

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.VisualBasic
Imports PWID

Public Class clsAddin
    Inherits PWUtil3.clsPWBase
    Implements IPACTwareAddinKernel
    Implements IPACTwareControlInformation
    Implements IPACTwareUIKernelEvents

    ''' <summary>
    ''' Tokens passed as typinfo in menu entries and ShowWindow calls; GetUserInterfaceProgId and
    ''' StartApplication compare typinfo against them.
    ''' </summary>
    Private Const CUICLIPBOARDLOAD As String = "####CLIPBOARDLOAD####"
    Private Const CUICLIPBOARDUNLOAD As String = "####CLIPBOARDUNLOAD####"

    Private m_MenuClipboardStr As String

    ''' <summary>
    ''' Empty or Nothing means no clipboard window is open, because VB string comparison treats
    ''' Nothing as equal to "".
    ''' </summary>
    Private m_ClipboardWndId As String
    Private m_PACTware As PWUtil3.clsPACTware
    Private m_PWPOUiKernel As IPACTwareUIKernel
    Private m_MainLanguage As PWUtil3.clsLanguage
    Private m_NameStr As String

    ''' <summary>
    ''' Looks strings up under the runtime type name and falls back to the given defaults;
    ''' m_MainLanguage must already exist, so this only works after Initialise has created it.
    ''' </summary>
    Private Sub SetLanguage()
        Dim strKey As String
        strKey = TypeName(Me)
        m_MenuClipboardStr = m_MainLanguage.GetString(strKey, "MenuClipboard", "&Clipboard")
        m_NameStr = m_MainLanguage.GetString(strKey, strKey, "Clipboard")
    End Sub

    Friend ReadOnly Property PWPOUiKernel() As IPACTwareUIKernel
        Get
            Return m_PWPOUiKernel
        End Get
    End Property

    Friend ReadOnly Property MainLanguage() As PWUtil3.clsLanguage
        Get
            Return m_MainLanguage
        End Get
    End Property

    ''' <summary>
    ''' Stores the id and then asks the host to rebuild the View menu, so that GetMenu is queried
    ''' again and switches the entry's token; if the kernel lacks the events interface, the id is
    ''' still stored but the menu is not refreshed.
    ''' </summary>
    Public WriteOnly Property ClipboardWndId() As String
        Set(ByVal Value As String)
            m_ClipboardWndId = Value
            If Not TypeOf m_PWPOUiKernel Is IPACTwareAddinKernelEvents Then Exit Property
            Dim events As IPACTwareAddinKernelEvents
            events = CType(m_PWPOUiKernel, IPACTwareAddinKernelEvents)
            events.OnMenuChanged(Me, PACTwareEnumMenuTyp.ID_MENU_VIEW)
        End Set
    End Property

    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return m_NameStr
        End Get
    End Property

    ''' <summary>
    ''' Standard add-in form with the load token gives "ctrlClipboard", "Test" gives "ctrlAbout",
    ''' and the about form gives "ctrlAbout"; any other combination, or an exception, returns the
    ''' empty string.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Dim strRes As String = ""
        Try
            Call modDebug.TraceIn()

            Dim strKey As String
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
                    strKey = typinfo
                    Select Case strKey
                        Case CUICLIPBOARDLOAD : strRes = "ctrlClipboard"
                        Case "Test" : strRes = "ctrlAbout"
                    End Select
                Case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT : strRes = "ctrlAbout"
            End Select

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
        Return strRes
    End Function

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{C8BADB3D-FC06-4c8b-9219-7715DD652B6D}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            Return PACTwareEnumObjectTyp.ID_PWADDIN
        End Get
    End Property

    ''' <summary>
    ''' Only the View menu gets an entry; for every other menu type the result stays Nothing.
    ''' </summary>
    Public Function GetMenu(ByVal typ As PWID.PACTwareEnumMenuTyp, _
                            ByVal node As PWID.IPACTwareProjectNode) As PWID.IPACTwareMenu Implements PWID.IPACTwareAddinKernel.GetMenu
        Dim menuForm As PWUtil3.clsMenu
        Dim oMenuEntry As PWUtil3.clsMenuItem
        Dim res As PWID.IPACTwareMenu = Nothing
        Try
            Call modDebug.TraceIn()

            menuForm = Nothing
            Select Case typ

                Case PACTwareEnumMenuTyp.ID_MENU_VIEW
                    menuForm = New PWUtil3.clsMenu()
                    ' IIf returns Object, so Option Strict needs the CType. Example: with no
                    ' window id, the Boolean argument is False and the entry carries the load
                    ' token; once an id is set, it is True and carries the unload token, so
                    ' choosing the entry again closes the window.
                    oMenuEntry = New PWUtil3.clsMenuItem(m_MenuClipboardStr, _
                                                         m_ClipboardWndId <> "", True, CType(Nothing, Icon), _
                                                         Nothing, _
                                                         PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, _
                                                         CType(IIf(m_ClipboardWndId <> "", CUICLIPBOARDUNLOAD, CUICLIPBOARDLOAD), String))
                    menuForm.Add(oMenuEntry)
            End Select
            res = menuForm

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns True only if every step succeeds; a kernel that does not implement the error handler
    ''' or log interface makes CType throw, which is caught and leaves the result False.
    ''' </summary>
    Public Function Initialise(ByVal kernel As PWID.IPACTwareUIKernel) As Boolean Implements PWID.IPACTwareAddinKernel.Initialise
        Dim res As Boolean = False
        Try
            Call modDebug.TraceIn()

            m_PACTware = New PWUtil3.clsPACTware
            ' Must come before the Language assignment, because that setter calls into
            ' m_MainLanguage.
            m_MainLanguage = New PWUtil3.clsLanguage(m_PACTware, "PWCLPLNG", "PWCLPGER.CHM", _
              "GER", "Deutsch", &H407)
            ' The setter applies the host's LCID and reloads the menu and name strings through
            ' SetLanguage.
            Language = kernel.Language
            m_PWPOUiKernel = kernel
            ' Subscribes this object to the kernel's UI events; Unload removes the same sink.
            m_PWPOUiKernel.AddEventSink(Me)

            modGlobalVariables.PWBOError = CType(kernel.PACTwareKernel(), PWID.IPACTwareErrorHandler)
            modGlobalVariables.PWBOLog = CType(kernel.PACTwareKernel(), PWID.IPACTwareLog)
            Call Me.SetLanguage()

            res = True

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Records whether the clipboard window should reopen, then unsubscribes from kernel events.
    ''' </summary>
    Public Function Unload() As Boolean Implements PWID.IPACTwareAddinKernel.Unload
        Dim res As Boolean = False
        Try
            Call modDebug.TraceIn()

            ' "1" only when the id resolves to a window that is not a minimized Form; a failed
            ' lookup counts as closed.
            Dim strActiv As String = "0"
            If m_ClipboardWndId <> "" Then
                Dim wnd As IPACTwareWindow
                Try
                    wnd = CType(Me.PWPOUiKernel, IPACTwareWindowCollection).Item(m_ClipboardWndId)
                Catch
                    wnd = Nothing
                End Try
                If Not wnd Is Nothing Then
                    strActiv = "1"
                    If TypeOf (wnd) Is Form Then
                        If CType(wnd, System.Windows.Forms.Form).WindowState = FormWindowState.Minimized Then
                            strActiv = "0"
                        End If
                    End If
                End If
            End If
            ' Read back by OnInitialisedFinished with "0" as its default.
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmClipboard", strActiv)
            ' If Initialise never ran, this throws after the setting is already saved, and the
            ' method returns False.
            m_PWPOUiKernel.RemoveEventSink(Me)
            res = True

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' The getter also depends on Initialise having created m_MainLanguage.
    ''' </summary>
    Public Property Language() As Integer Implements PWID.IPACTwareAddinKernel.Language
        Get
            Return m_MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Call m_MainLanguage.SetLanguageLcid(Value, False)
            Call Me.SetLanguage()
        End Set
    End Property

    ''' <summary>
    ''' Acts only on the unload token, closing the open clipboard window if the id still resolves.
    ''' The returned text is CStr of a Boolean that stays False, so it is "False" on every path.
    ''' </summary>
    Public Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, _
                                     ByVal typinfo As String) As String Implements PWID.IPACTwareAddinKernel.StartApplication
        Dim res As Boolean = False
        Try
            Call modDebug.TraceIn()

            Dim wnd As IPACTwareWindow
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
                    Select Case typinfo
                        Case CUICLIPBOARDUNLOAD
                            If m_ClipboardWndId <> "" Then
                                Try
                                    wnd = CType(Me.PWPOUiKernel, IPACTwareWindowCollection).Item(m_ClipboardWndId)
                                Catch
                                    wnd = Nothing
                                End Try
                                If Not wnd Is Nothing Then
                                    wnd.Unload()
                                End If
                            End If
                    End Select
            End Select

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
        Return CStr(res)
    End Function

    ''' <summary>
    ''' Only traces and returns False.
    ''' </summary>
    Public Function TerminateApplication(ByVal refid As String) As Boolean Implements PWID.IPACTwareAddinKernel.TerminateApplication
        Dim res As Boolean = False
        Try
            Call modDebug.TraceIn()

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
        Return res
    End Function

    Public ReadOnly Property Typ() As PWID.PACTwareEnumAddinTyp Implements PWID.IPACTwareAddinKernel.Typ
        Get
            Return PACTwareEnumAddinTyp.ID_ADDIN_GENERAL
        End Get
    End Property

    Public Sub OnInitialisedFinished() Implements PWID.IPACTwareUIKernelEvents.OnInitialisedFinished
        Try
            Call modDebug.TraceIn()

            ' Val turns the stored text into a number, so "1" reopens the window and "0" or a
            ' missing value does not; the request goes through the kernel with the load token,
            ' which GetUserInterfaceProgId maps to "ctrlClipboard".
            If Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmClipboard", "0")) <> 0 Then
                PWPOUiKernel.ShowWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, CUICLIPBOARDLOAD)
            End If

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This handler and the following UI event handlers only trace entry and exit; each one still
    ''' catches and reports exceptions, so nothing propagates back to the kernel.
    ''' </summary>
    Public Sub OnShowDeviceMenu(ByVal seqid As String, _
                                ByVal item As PWID.IPACTwareMenuItem) Implements PWID.IPACTwareUIKernelEvents.OnShowDeviceMenu
        Try
            Call modDebug.TraceIn()

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnShowModalWindow(ByVal seqid As String, _
                                 ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowModalWindow
        Try
            Call modDebug.TraceIn()

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnShowProgressWindow(ByVal seqid As String, _
                                    ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowProgressWindow
        Try
            Call modDebug.TraceIn()

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnShowWindow(ByVal seqid As String, _
                            ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowWindow
        Try
            Call modDebug.TraceIn()

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call modDebug.ShowExeption(ex)
        End Try
    End Sub

End Class
