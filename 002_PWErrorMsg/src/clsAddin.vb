' Listens for errors reported by the host's error handler and shows each one in a modal
' user-defined dialog, unless the error's source id was registered to be ignored or the program
' parameters switched the dialog off. Initialise builds the language object and a hidden helper
' form, records the calling thread, and registers as event sink with the error handler and, when
' supported, the program-parameter service; Unload removes those sinks and disposes. OnAdd filters
' each error and then calls ShowErrorMessage directly on the recorded thread or through
' BeginInvoke from any other. The host then calls GetUserInterfaceProgId, which maps the
' "####ERRORMESSAGE####|" prefix sent by ShowErrorMessage to ctrlErrorMsg.
Imports System.ComponentModel
Imports System.Xml
Imports PWID
Imports PWUtil3

Public Class clsAddin
    Inherits clsPWBase
    Implements IPACTwareAddinKernel

    Implements IPACTwareControlInformation
    Implements IPACTwareErrorhandlerEvents
    Implements IPACTwareProgramParameterEvents

    ''' <summary>
    ''' Matches ShowErrorMessage so it can be queued on the GUI thread through GuiThreadBeginInvoke,
    ''' with the error id as its single argument.
    ''' </summary>
    Private Delegate Sub ShowErrorMessageDelegate(ByVal id As String)
    ''' <summary>
    ''' Source ids whose errors get no dialog; OnAdd looks each error's source id up here and treats
    ''' any non-empty hit as ignored.
    ''' </summary>
    Private m_IgnoreSourceCol As New clsCollection
    Private m_MainLanguage As clsLanguage
    Private m_PWUiKernel As IPACTwareUIKernel
    Private m_PACTware As clsPACTware
    Private m_NameStr As String
    ''' <summary>
    ''' Shared between OnSetParameter, which writes it, and OnAdd, which reads it; it starts True so
    ''' dialogs appear before any parameters arrive.
    ''' </summary>
    Private m_ShowErrorsFlag As Boolean = True
    ''' <summary>
    ''' The thread that ran Initialise and created the helper form; OnAdd compares the current
    ''' thread against it to choose a direct or a marshalled call.
    ''' </summary>
    Private m_Thread As System.Threading.Thread
    ''' <summary>
    ''' Hidden form whose only use here is to run delegates on the GUI thread via its invoke
    ''' helpers.
    ''' </summary>
    Private m_FrmGuiThreadAction As frmGuiThreadAction

#Region "Debugging Section"
    ''' <summary>
    ''' On the managed path the helper form is closed and disposed first, and references are
    ''' released only if that succeeded; after an exception they stay set and False is returned. The
    ''' finalizer path skips the form.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim fOK As Boolean = False
        If disposing Then
            Try
                If (Not m_FrmGuiThreadAction Is Nothing) Then
                    m_FrmGuiThreadAction.Close()
                    m_FrmGuiThreadAction.Dispose()
                End If
                fOK = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            fOK = True
        End If

        If fOK Then
            m_MainLanguage = Nothing
            m_PACTware = Nothing
            m_PWUiKernel = Nothing
            ' These inherited fields were set to the host kernel in Initialise; clearing them
            ' releases it.
            PWBOError = Nothing
            PWBOLog = Nothing
            m_IgnoreSourceCol = Nothing
            m_FrmGuiThreadAction = Nothing
        End If
        Return fOK
    End Function
#End Region

    ''' <summary>
    ''' The typinfo passed to the kernel is the marker prefix plus the error id, which
    ''' GetUserInterfaceProgId splits to pick ctrlErrorMsg. Nothing is shown once disposed, since
    ''' the kernel reference is cleared then.
    ''' </summary>
    Private Sub ShowErrorMessage(ByVal id As String)
        Try
            TraceIn()
            If IsDisposed = False Then
                m_PWUiKernel.ShowModalWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, _
                                             "####ERRORMESSAGE####|" & id)
            End If
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub SetLanguage()
        ' The type name is used both as section and key for the lookup; the third argument is the
        ' text used when no entry is found.
        Dim id As String = TypeName(Me)
        m_NameStr = m_MainLanguage.GetString(id, id, "Fehlermeldungs-Dialog")
    End Sub

    ''' <summary>
    ''' Depends on Initialise having created the helper form; before Initialise or after Dispose the
    ''' field is Nothing.
    ''' </summary>
    Friend Function GuiThreadBeginInvoke(ByVal dlgt As [Delegate], Optional ByVal args() As Object = Nothing) As System.IAsyncResult
        Dim rtnVal As System.IAsyncResult = Nothing
        rtnVal = m_FrmGuiThreadAction.GuiThreadBeginInvoke(dlgt, args)
        Return rtnVal
    End Function

    Friend Function GuiThreadInvoke(ByVal dlgt As [Delegate], Optional ByVal args() As Object = Nothing) As Object
        Dim rtnVal As Object = Nothing
        rtnVal = m_FrmGuiThreadAction.GuiThreadInvoke(dlgt, args)
        Return rtnVal
    End Function


    Friend ReadOnly Property MainLanguage() As clsLanguage
        Get
            Return m_MainLanguage
        End Get
    End Property

    ''' <summary>
    ''' Any exception from Add is swallowed, so the caller gets no sign of whether the id was
    ''' stored.
    ''' </summary>
    Friend Sub AddIgnoreSource(ByVal value As String)
        Try
            m_IgnoreSourceCol.Add(value, value, Nothing, Nothing)
        Catch : End Try
    End Sub
#Region "IPACTwareControlInformation Member"
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return Me.m_NameStr
        End Get
    End Property

    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, _
                                           ByVal typinfo As String) As String _
            Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Dim rtnVal As String = ""
        Try
            TraceIn()
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                    ' A local copy is handed to NextString so any change it makes to its argument
                    ' does not reach typinfo.
                    Dim tmpTypinfo As String = typinfo
                    ' Reads up to the first "|": for "####ERRORMESSAGE####|E42" the token is the
                    ' marker, giving ctrlErrorMsg; any other token or interface type returns an
                    ' empty string.
                    Select Case clsStringUtil.NextString(tmpTypinfo, "|", "", False)
                        Case "####ERRORMESSAGE####"
                            rtnVal = "ctrlErrorMsg"
                    End Select
                Case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
                    rtnVal = "ctrlAbout"
            End Select
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return rtnVal
    End Function

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            Return PACTwareEnumObjectTyp.ID_PWADDIN
        End Get
    End Property

#End Region

    Public Function GetMenu(ByVal typ As PWID.PACTwareEnumMenuTyp, ByVal node As PWID.IPACTwareProjectNode) As PWID.IPACTwareMenu Implements PWID.IPACTwareAddinKernel.GetMenu
        Return Nothing
    End Function

    Public Function Initialise(ByVal kernel As PWID.IPACTwareUIKernel) As Boolean Implements PWID.IPACTwareAddinKernel.Initialise
        Dim fOK As Boolean = False
        Try
            TraceIn()
            ' The language object must exist before Me.Language is assigned, because the setter
            ' calls SetLanguageLcid on it and then SetLanguage.
            m_PACTware = New clsPACTware()
            m_MainLanguage = New clsLanguage(m_PACTware, "PWERRLNG", "PWHLPGER.CHM", "GER", "Deutsch", 1031)

            Me.Language = kernel.Language

            ' Shown and then hidden so the form's window is created on this thread, which invoking
            ' through it requires.
            m_FrmGuiThreadAction = New frmGuiThreadAction()
            m_FrmGuiThreadAction.Show()
            m_FrmGuiThreadAction.Visible = False
            m_Thread = System.Threading.Thread.CurrentThread

            m_PWUiKernel = kernel
            ' The same kernel object serves as both error handler and log.
            PWBOError = kernel.PACTwareKernel()
            PWBOLog = kernel.PACTwareKernel()
            ' From here on OnAdd can be called, possibly from other threads, so the helper form
            ' and m_Thread are set up beforehand.
            PWBOError.AddEventSink(Me)

            ' Parameter events are optional and only subscribed when the UI kernel implements that
            ' interface.
            If TypeOf m_PWUiKernel Is IPACTwareProgramParameter Then
                CType(m_PWUiKernel, IPACTwareProgramParameter).AddEventSink(Me)
            End If

            SetLanguage()
            fOK = True
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return fOK
    End Function

    Public Function Unload() As Boolean _
    Implements IPACTwareAddinKernel.Unload
        Dim rtnVal As Boolean = False
        Try
            TraceIn()
            ' Sinks are removed before Dispose clears the references; if either removal throws,
            ' Dispose is skipped and False is returned.
            If TypeOf m_PWUiKernel Is IPACTwareProgramParameter Then
                CType(m_PWUiKernel, IPACTwareProgramParameter).RemoveEventSink(Me)
            End If
            PWBOError.RemoveEventSink(Me)
            Dispose()
            rtnVal = True
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return rtnVal
    End Function


    Public Property Language() As Integer _
            Implements IPACTwareAddinKernel.Language
        Get
            Return m_MainLanguage.SelectedLCID
        End Get
        Set(ByVal value As Integer)
            ' Setting the language also refreshes the display name returned by
            ' IPACTwareInfomation_Name.
            m_MainLanguage.SetLanguageLcid(value, False)
            SetLanguage()
        End Set
    End Property

    Public Function StartApplication(ByVal typ As PACTwareEnumUserinterfaceType, _
                                     ByVal typinfo As String) As String _
            Implements IPACTwareAddinKernel.StartApplication
        ' No work is done; CStr of this Boolean always returns the text "False".
        Dim rtnVal As Boolean = False
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return CStr(rtnVal)
    End Function

    Public Function TerminateApplication(ByVal refid As String) As Boolean _
            Implements IPACTwareAddinKernel.TerminateApplication
        ' Does nothing and always returns False.
        Dim rtnVal As Boolean = False
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return rtnVal
    End Function


    Public ReadOnly Property Typ() As PACTwareEnumAddinTyp Implements IPACTwareAddinKernel.Typ
        Get
            Return PACTwareEnumAddinTyp.ID_ADDIN_GENERAL
        End Get
    End Property
#Region "IPACTwareErrorhandlerEvents Member"

    Public Sub OnAcknowledge() Implements IPACTwareErrorhandlerEvents.OnAcknowledge

    End Sub

    ''' <summary>
    ''' Errors without a source become "UNKNOWN" and can never be filtered by the ignore list;
    ''' errors whose source id is listed end with an empty source and are skipped, as are all errors
    ''' while m_ShowErrorsFlag is False.
    ''' </summary>
    Public Sub OnAdd(ByVal id As String) Implements PWID.IPACTwareErrorhandlerEvents.OnAdd
        Try
            TraceIn()
            If IsDisposed = False Then
                Dim item As IPACTwareErrorDescriptor = PWBOError.ErrorItem(id)
                If Not item Is Nothing Then
                    Dim fitered As String = ""
                    Dim source As String = ""
                    If Not item.Source Is Nothing Then
                        source = item.Source.id
                        ' The second argument is the default, so an unlisted source yields "" and
                        ' the error stays eligible.
                        fitered = CStr(m_IgnoreSourceCol.Item(item.Source.id, ""))
                        If fitered <> "" Then
                            source = ""
                        End If
                    Else
                        source = "UNKNOWN"
                    End If

                    If source <> "" Then
                        If Not m_ShowErrorsFlag Then
                            source = ""
                        End If
                        If source <> "" Then
                            ' On the recorded thread the dialog opens directly; elsewhere
                            ' BeginInvoke queues it and OnAdd returns without waiting for the
                            ' dialog.
                            If m_Thread Is System.Threading.Thread.CurrentThread Then
                                ShowErrorMessage(id)
                            Else
                                Me.GuiThreadBeginInvoke(New ShowErrorMessageDelegate(AddressOf ShowErrorMessage), _
                                                        New Object() {id})
                            End If
                        End If
                    End If
                End If
            End If
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnClear() Implements IPACTwareErrorhandlerEvents.OnClear

    End Sub

#End Region
#Region "IPACTwareProgramParameterEvents Member"

    Public Sub OnSetParameter(ByVal xmlstream As String) Implements IPACTwareProgramParameterEvents.OnSetParameter
        Try
            TraceIn()
            Dim xml As New clsXml
            Dim tmp As String

            xml.XmlStream = xmlstream
            ' A missing or empty value leaves dialogs on; otherwise Val decides, so "0" turns them
            ' off, "1" on, and non-numeric text such as "yes" gives 0 and turns them off.
            tmp = xml.GetInformation("x:PACTware/x:Parameters/x:ShowDialogOnDeviceError/showDialogOnDeviceError", Nothing, "")
            If tmp <> "" Then
                m_ShowErrorsFlag = Val(tmp) <> 0
            Else
                m_ShowErrorsFlag = True
            End If
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every parameter set is accepted without inspection.
    ''' </summary>
    Public Function SetParameterValid(ByVal xmlstream As String) As Boolean Implements IPACTwareProgramParameterEvents.SetParameterValid

        Return True
    End Function

#End Region

End Class
