' Acts as a host plugin for user authentication. Initialise wires up the kernel interfaces and the
' language, then reads from the registry which users are enabled and refuses loading when none
' are. Login either grants the administrator role directly or opens the modal login window, then
' returns whatever m_UserRole holds afterwards. UserName turns that role into localized text.
' Initialise must run before Login, UserName or Language, because they use objects it creates, and
' Terminate releases those shared references.
Imports Microsoft.Win32
Imports PWID
Imports PWUtil3
Public Class clsPWUA
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareUserAuthentication
    Implements PWID.IPACTwareControlInformation
    ''' <summary>
    ''' Name of the language description file handed to clsLanguage.
    ''' </summary>
    Const LANGDESFILE As String = "PWUALNG"
    ''' <summary>
    ''' Six slots, 0 to 5: slots 0 to 3 come from the UserAvail registry flags and slot 4 from the
    ''' Password4 check in Initialise; no shown code writes slot 5, and the indexer cannot reach it.
    ''' </summary>
    Dim m_UserAvailable(5) As Boolean
    Dim m_UserRole As PWID.PACTwareEnumUserRole
    Dim m_ExtendedSettings As String

#Region "Public Properties (Class Group User Authentification)"

    Default Friend Property [UserAvailable](ByVal index As Integer) As Boolean
        Get
            ' And binds tighter than AndAlso, so an index outside 0 to 4 yields False without
            ' touching the array; for example, index 7 gives False instead of an exception.
            [UserAvailable] = (index >= 0) And (index <= 4) AndAlso m_UserAvailable(index)
        End Get
        Set(ByVal Value As Boolean)
            ' Out-of-range writes are ignored silently.
            If (index >= 0) And (index <= 4) Then
                m_UserAvailable(index) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The interface property does not read this stored value back; it always returns an empty
    ''' string.
    ''' </summary>
    Friend WriteOnly Property ExtendedSettings() As String
        Set(ByVal Value As String)
            m_ExtendedSettings = Value
        End Set
    End Property
    ''' <summary>
    ''' Setter through which the role that Login later returns can be changed after construction.
    ''' </summary>
    Public WriteOnly Property UserRole() As PWID.PACTwareEnumUserRole
        Set(ByVal Value As PWID.PACTwareEnumUserRole)

            m_UserRole = Value

        End Set
    End Property
#End Region
#Region "IPACTwareControlInformation"
    Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        ' Preset so that unknown requests, or an exception, return an empty string.
        GetUserInterfaceProgId = ""
        Try
            TraceIn()


            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW
                    ' Only the USERLOGIN key under this window type is answered; Login asks for
                    ' exactly this window.
                    Select Case typinfo
                        Case "USERLOGIN"
                            GetUserInterfaceProgId = "ctrlUserLogin"
                    End Select
                ' The options page is returned whatever typinfo holds.
                Case PACTwareEnumUserinterfaceType.PW_FRM_OPTIONS
                    GetUserInterfaceProgId = "ctrlOptions"
            End Select


            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

#End Region

#Region "IPACTwareInitialize"

    Function Initialise(ByVal kernel As PWID.IPACTwareKernel) As Boolean Implements PWID.IPACTwareUserAuthentication.Initialise
        ' -----------------------------------------------------------
        ' Funktion: InitializePlugIn wird einmal beim Start des PlugIns
        '           aufgerufen.
        ' -----------------------------------------------------------
        Dim pwError As PWID.IPACTwareErrorHandler
        Dim pwLog As PWID.IPACTwareLog
        Dim i As Integer
        Dim emptyPWPresent As Boolean

        ' Initialise is set to False first, so an exception caught below also reports that the
        ' plugin should not load.
        Try
            TraceIn()

            ' Wenn kein Benutzer definiert ist,
            ' soll das PlugIn nicht geladen werden
            ' Rückgabewerte:    True = PlugIn laden, False=Nicht laden


            Initialise = False

            ' Creates the shared helper and language objects that Login, UserName and Language
            ' depend on; calling those before this line has run would hit Nothing.
            PACTware = New PWUtil3.clsPACTware

            MainLanguage = New PWUtil3.clsLanguage(PACTware, LANGDESFILE, "PWUAGER.HLP", "GER", "Deutsch", 1031)
            ' Switches strings to the kernel's current language right away.
            MainLanguage.SetLanguageLcid(kernel.Language, False)


            PWBO = kernel
            ' The kernel object itself also serves as the error handler and the log, so it is cast
            ' rather than looked up.
            PWBOError = CType(kernel, PWID.IPACTwareErrorHandler)
            PWBOLog = CType(kernel, PWID.IPACTwareLog)

            PWPOUiKernel = PWBO.UserInterface

            PWPOWindowCol = PWPOUiKernel

            Dim strTemp As String
            ' Appending four zeros lets Mid find a character for positions 1 to 4 even if the
            ' value is short or missing: "1" becomes "10000", which enables only user 0.
            strTemp = CStr(PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "Users", "UserAvail", "") + "0000")
            Dim l As Integer
            l = 0
            For i = 0 To 3
                ' Only a literal "1" enables a slot; any other character counts as disabled.
                m_UserAvailable(i) = CStr(Mid(strTemp, i + 1, 1)) = "1"
                If m_UserAvailable(i) Then l = l + 1
            Next

            ' The decrypted text is discarded; only the emptyPWPresent flag set by Decrypt matters
            ' here.
            modEncryption.Decrypt(CStr(PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "Users", "Password4", "")), emptyPWPresent)
            If Not emptyPWPresent Then
                l = l + 1
                ' After the For loop ends, i equals 4, so this writes slot 4 and the password
                ' decides the fifth user.
                m_UserAvailable(i) = True
            Else
                m_UserAvailable(i) = False
            End If

            ' With no enabled user, message 1000 is shown and Initialise stays False, so the host
            ' does not load the plugin; one enabled user is enough to return True.
            If l = 0 Then
                Dim strMessage As String
                Dim lngReturn As Long
                Dim messageType As PWID.PACTwareEnumMessageTypes

                strMessage = ""

                messageType = PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION
                lngReturn = 0
                modMessage.ShowMessage(1000, messageType, lngReturn, strMessage)
            Else
                Initialise = True
            End If

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function
#End Region

#Region "IPACTwareTerminate"
    Sub Terminate() Implements PWID.IPACTwareUserAuthentication.Terminate
        ' -----------------------------------------------------------
        ' Funktion: TerminatePlugIn wird beim Stoppen des PlugIns
        '           aufgerufen.
        ' -----------------------------------------------------------

        Try
            TraceIn()


            ' Drops every reference Initialise set, so later calls to Login, UserName or Language
            ' would find Nothing until Initialise runs again.
            PWBO = Nothing
            PWBOError = Nothing
            PWBOLog = Nothing
            PWPOUiKernel = Nothing
            PWPOWindowCol = Nothing
            MainLanguage = Nothing
            PACTware = Nothing


            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
#End Region
#Region "IPACTwareLanguage"

    ''' <summary>
    ''' Reads and writes go straight to MainLanguage, so the property only works between Initialise
    ''' and Terminate.
    ''' </summary>
    Property Language() As Integer Implements PWID.IPACTwareUserAuthentication.Language

        Get

            '---------------------------------------
            'Rückgabewerte: Language Id
            '---------------------------------------

            Language = MainLanguage.SelectedLCID

        End Get
        Set(ByVal Value As Integer)

            '---------------------------------------
            'Funktion:      Set Language
            '---------------------------------------

            MainLanguage.SetLanguageLcid(Value, False)

        End Set
    End Property
#End Region
#Region "IUserAuthentication"
    Function Login(ByRef name As String, ByVal password As String, ByVal connect As String) As PWID.PACTwareEnumUserRole Implements PWID.IPACTwareUserAuthentication.Login
        ' -----------------------------------------------------------
        ' Funktion: IUserAuthentication_Login fragt über die Kernel-
        '           Benutzermaske einen Benutzer ab.
        ' -----------------------------------------------------------

        Dim uitype As PWID.PACTwareEnumUserinterfaceType
        uitype = PWID.PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW
        Try
            TraceIn()

            Dim displayMask As Boolean

            displayMask = True
            Dim String1 As String
            Dim emptyPWPresent As Boolean
            ' An empty registry value skips decryption and always leads to the login window.
            String1 = CType(PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "Users", "Password4", ""), String)

            If String1 <> "" Then
                String1 = modEncryption.Decrypt(String1, emptyPWPresent)
                ' A stored value that decrypts to empty text, while Decrypt reports no empty
                ' password, grants role 5 without prompting; 5 is the value that UserName shows as
                ' Administrator.
                If String1 = "" And Not emptyPWPresent Then
                    m_UserRole = 5
                    displayMask = False
                End If
            End If

            ' The window is modal, so Login continues only once it closes; the window type and the
            ' USERLOGIN key match the case that GetUserInterfaceProgId maps to ctrlUserLogin.
            If displayMask Then PWPOUiKernel.ShowModalWindow(CType(Me, PWID.IPACTwareDescriptor), PWID.PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, "USERLOGIN")


            ' The result is whatever m_UserRole holds now, which persists from earlier calls
            ' unless changed; if an exception is caught before this line, the function returns the
            ' enum's default value.
            Login = m_UserRole


            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    ReadOnly Property UserName() As String Implements PWID.IPACTwareUserAuthentication.UserName
        Get

            UserName = ""

            Dim myClassName As String
            ' The runtime class name is the section key for the string lookup, with the German
            ' texts as fallbacks.
            myClassName = TypeName(Me)


            ' Roles 1 to 5 map to names; any other value leaves the empty string.
            Select Case m_UserRole
                Case 5
                    UserName = MainLanguage.GetString(myClassName, "Administrator", "Administrator")
                Case 3
                    UserName = MainLanguage.GetString(myClassName, "Maintenance", "Wartungs-Personal")
                Case 1
                    UserName = MainLanguage.GetString(myClassName, "Observer", "Beobachter")
                Case 2
                    UserName = MainLanguage.GetString(myClassName, "Operator", "Bediener")
                Case 4
                    UserName = MainLanguage.GetString(myClassName, "Planning", "Planungs Ingenieur")

            End Select

        End Get
    End Property
    Private ReadOnly Property IPACTwareUserAuthentication_ExtendedSettings() As String Implements PWID.IPACTwareUserAuthentication.ExtendedSettings
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Reports the role held after the last Login or setter call.
    ''' </summary>
    Private ReadOnly Property IPACTwareUserAuthentication_UserRole() As PWID.PACTwareEnumUserRole Implements PWID.IPACTwareUserAuthentication.UserRole
        Get
            IPACTwareUserAuthentication_UserRole = m_UserRole
        End Get
    End Property
#End Region

#Region "IPACTwareDescriptor"


    ''' <summary>
    ''' Fixed identifier the host uses for this plugin, paired with the ID_PWUA object type below.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            IPACTwareDescriptor_id = "{F23058D1-6C6B-4442-A7D9-850A0CCB4523}"
        End Get
    End Property
    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            IPACTwareDescriptor_typ = PWID.PACTwareEnumObjectTyp.ID_PWUA
        End Get
    End Property

#End Region
#Region "Class Maintenance"

    Public Sub New()
        MyBase.New()
        Dim i As Integer
        ' Clears slots 0 to 4; slot 5 keeps its default False.
        For i = 0 To 4
            m_UserAvailable(i) = False
        Next

        ' Login returns ID_USER_NOTHING unless the login window or the administrator shortcut sets
        ' another role.
        m_UserRole = PWID.PACTwareEnumUserRole.ID_USER_NOTHING

    End Sub
#End Region
End Class
