' Acts as the host-facing object of a device catalogue add-in. The host calls Initialise with its
' UI kernel, which creates the PACTware helper and the shared language object, then applies the
' host's language and takes the error handler and log from the host kernel. Controls reach the
' language object and kernel again through the Friend properties, and GetUserInterfaceProgId tells
' the host which control to create for each user interface type. Each kernel entry point runs its
' work between TraceIn and TraceOut and hands any exception to ShowExeption, so the caller gets
' the default result.
Option Strict On
Option Explicit On 

Imports PACTware

Public Class clsAddin
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareAddinKernel, PWID.IPACTwareControlInformation


    ''' <summary>
    ''' Created in Initialise and passed to the clsLanguage constructor, so it is Nothing until
    ''' Initialise has run.
    ''' </summary>
    Private m_PACTware As PWUtil3.clsPACTware
    Private m_PWPOUiKernel As PWID.IPACTwareUIKernel
    ''' <summary>
    ''' Shared with the controls through MainLanguage; ctrlAbout reads and switches the language on
    ''' this same object.
    ''' </summary>
    Private m_MainLanguage As PWUtil3.clsLanguage

    ''' <summary>
    ''' Set only by the Language setter, so the reported name stays Nothing until a language has
    ''' been applied.
    ''' </summary>
    Private m_NameStr As String


#Region "Properties"
#End Region 'Properties

#Region "Methods"

    Friend ReadOnly Property PWPOUiKernel() As PWID.IPACTwareUIKernel
        Get
            Return Me.m_PWPOUiKernel
        End Get
    End Property

    Friend ReadOnly Property MainLanguage() As PWUtil3.clsLanguage
        Get
            Return Me.m_MainLanguage
        End Get
    End Property

    Friend ReadOnly Property PACTware() As PWUtil3.clsPACTware
        Get
            Return Me.m_PACTware
        End Get
    End Property


    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return Me.m_NameStr
        End Get
    End Property

    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        Dim result As String = ""
        Try
            TraceIn()
            Select Case typ

                ' A value of zero is handled like the standard add-in type, and any type not
                ' listed leaves the result as an empty string.
                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, CType(0, PWID.PACTwareEnumUserinterfaceType)

                    result = "ctrlDeviceCatalogue"

                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT

                    result = "ctrlAbout"

            End Select
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return result
    End Function


    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String

        Get
            Return "{D30941F3-FB02-4f94-9F13-B617A8B1E100}"
        End Get

    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_PWADDIN
        End Get
    End Property

    Public Function GetMenu(ByVal typ As PWID.PACTwareEnumMenuTyp, ByVal node As PWID.IPACTwareProjectNode) As PWID.IPACTwareMenu Implements PWID.IPACTwareAddinKernel.GetMenu
        Dim result As PWID.IPACTwareMenu = Nothing
        Try
            TraceIn()
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        ' No menu is built here, so the result is Nothing whatever the menu type or node.
        Return Result

    End Function

    Public Function Initialise(ByVal kernel As PWID.IPACTwareUIKernel) As Boolean Implements PWID.IPACTwareAddinKernel.Initialise
        Dim result As Boolean = False
        Try
            TraceIn()

            ' Must exist first because the language object below is constructed from it.
            m_PACTware = New PWUtil3.clsPACTware()

            ' Must come before the Language assignment, whose setter uses m_MainLanguage; in the
            ' other order the setter would throw and Initialise would return False.
            m_MainLanguage = New PWUtil3.clsLanguage(m_PACTware, "PWCATLNG", "PWHLPGER.CHM", "GER", "Deutsch", 1031)

            ' Goes through this class's own setter, which also fills the display name.
            Me.Language = kernel.Language

            Me.m_PWPOUiKernel = kernel

            ' CType throws if the host kernel lacks either interface; the exception is caught and
            ' Initialise returns False, while the fields assigned above stay set.
            PWBOError = CType(kernel.PACTwareKernel, PWID.IPACTwareErrorHandler)
            PWBOLog = CType(kernel.PACTwareKernel, PWID.IPACTwareLog)

            result = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try


        Return result
    End Function

    Public Function Unload() As Boolean Implements PWID.IPACTwareAddinKernel.Unload
        Dim result As Boolean = False
        Try
            TraceIn()


            result = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try


        Return result
    End Function


    Public Property Language() As Integer Implements PWID.IPACTwareAddinKernel.Language
        Get
            ' Requires Initialise to have run, since m_MainLanguage is Nothing before that and
            ' this getter has no Try block.
            Return m_MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Dim dummy As String = TypeName(Me)

            m_MainLanguage.SetLanguageLcid(Value, False)
            ' The type name serves as both lookup arguments, with the German catalogue title as
            ' the third; the result is the name the host and ctrlAbout see.
            m_NameStr = MainLanguage.GetString(dummy, dummy, "Gerätekatalog")
        End Set
    End Property


    Public Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareAddinKernel.StartApplication

        Dim result As Boolean = False
        Try
            TraceIn()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        ' Result is never changed, so the returned text is CStr(False), that is "False".
        Return CStr(result)

    End Function

    Public Function TerminateApplication(ByVal refid As String) As Boolean Implements PWID.IPACTwareAddinKernel.TerminateApplication
        Dim result As Boolean = False
        Try
            TraceIn()


            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try



        Return result
    End Function


#Region "Standard Add in"

    Public ReadOnly Property Typ() As PWID.PACTwareEnumAddinTyp Implements PWID.IPACTwareAddinKernel.Typ
        Get
            ' Tells the host which kind of add-in this is, separately from the object type
            ' reported by IPACTwareDescriptor_typ.
            Return PWID.PACTwareEnumAddinTyp.ID_ADDIN_CATALOGUE
        End Get
    End Property
#End Region 'Standard Add in 

#End Region 'Methods
End Class
