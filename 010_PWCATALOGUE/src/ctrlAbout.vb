' Shows an about box for the catalogue add-in. The host initialises it with an event sink that
' also serves as its window and with the clsAddin object, and from these it fills in the assembly
' path, version and localised name and sets the window caption. Language changes go to the
' add-in's shared language object and are then applied to the control's texts through a helper.
' Unloading notifies the host first and then drops the references.
Imports PWID
Imports PACTWARE

Public Class ctrlAbout
    Inherits PWUtil3.ctrlPWBase

    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    Private m_Source As clsAddin
    Private m_Language As PWUtil3.clsControlLanguageHelper

    Public Sub SetLanguage()
        Dim dummy As String = TypeName(Me)


        m_Language.Update()

    End Sub

    Public Sub New()
        MyBase.New()

        'Wird vom Windows Form-Designer benötigt.
        InitializeComponent()

        'Die Initialisierung erfolgt nach dem InitializeComponent()-Aufruf.
    End Sub

    Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim result As Boolean = False
        Try
            TraceIn()

            m_PWEvent = eventsink
            ' The same sink must also implement IPACTwareWindow; if this cast or the clsAddin cast
            ' below fails, the exception is caught and Initialise returns False.
            m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)

            m_Source = CType(srcobj, clsAddin)


            m_Language = New PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)


            Dim assembly As System.Reflection.Assembly
            Dim srcpath As String

            ' The path comes from the assembly that contains the add-in's type.
            assembly = System.Reflection.Assembly.GetAssembly(m_Source.GetType)

            srcpath = assembly.Location


            Me.txtPath.Text = srcpath
            Me.ToolTip.SetToolTip(Me.txtPath, srcpath)
            Me.txtVersion.Text = DirectCast(m_Source, PWID.IPACTwareDescriptor).version


            Dim titleStr As String

            titleStr = DirectCast(m_Source, PWID.IPACTwareInfomation).Name
            Me.lblTitle.Text = titleStr
            ' For example a title "Gerätekatalog" gives the caption "Gerätekatalog Info".
            m_PWWindow.Caption = titleStr & " Info"

            result = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Overrides Function IPACTwareControl_Unload() As Boolean
        Dim result As Boolean = False
        Try
            TraceIn()

            ' The host is notified before the references are cleared, since the call needs
            ' m_PWEvent.
            m_PWEvent.OnUnload()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing


            result = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return m_Source.MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()
                ' This changes the language object shared with clsAddin but bypasses
                ' clsAddin.Language, so the add-in's stored name is not recomputed here.
                m_Source.MainLanguage.SetLanguageLcid(Value, False)

                SetLanguage()

                TraceOut()
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    Private Sub btOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOK.Click
        m_PWWindow.Unload()
    End Sub

    Private Sub ctrlAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With OK as both accept and cancel button, Enter and Escape each raise btOK's click,
        ' which unloads the window.
        Me.ParentForm.AcceptButton = btOK
        Me.ParentForm.CancelButton = btOK

    End Sub

End Class
