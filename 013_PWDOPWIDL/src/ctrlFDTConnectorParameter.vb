' Hosts a DTM user interface of a chosen kind (parameter, online, trend and so on) inside a
' PACTware window opened for a project node. Initialise stores the event sink, the source node,
' the interface type and the type-info string. The form's Load handler then runs LoadControl,
' which finds the communication-parent DTM, picks a DTM class, puts it into a container control,
' wires it up, loads its parameters and sizes the parent to fit. When loading fails, the control
' registers itself as a window event sink so that OnLoad closes the window and UnloadValid lets it
' go. Unload saves the parameters, notifies the sink, calls TriggerChilds on the parent node and
' then drops its references.
Imports PWUtil3
Imports PWFDTCONNECTOR
Imports PACTwareDTM
Imports PWDO_PWIDL.modGlobalVariables
Imports PWDO_PWIDL.modDebug
Public Class ctrlFDTConnectorParameter
    Inherits PWUtil3.ctrlPWBase
    Implements PWID.IPACTwareWindowEvents

    ''' <summary>
    ''' Holds the same event sink as m_PWEvent; Initialise sets both, seen through the window and
    ''' control-events interfaces.
    ''' </summary>
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    Private m_Source As PWID.IPACTwareProjectNode
    ''' <summary>
    ''' Created in LoadControl and set back to Nothing when SetControl cannot host the class,
    ''' although the container stays in Controls.
    ''' </summary>
    Private m_ctlMain As AxPACTwareHelper.AxctrlControlContainer
    ''' <summary>
    ''' Copy of m_Typ taken in LoadControl; SetLanguage uses it to choose the caption.
    ''' </summary>
    Private m_RealTyp As PWID.PACTwareEnumUserinterfaceType
    Private m_Typ As PWID.PACTwareEnumUserinterfaceType
    Private m_TypInfo As String
    ''' <summary>
    ''' Empty when m_Typ maps to a DTM_TYPE; otherwise equals m_TypInfo and serves as the DTM type
    ''' key.
    ''' </summary>
    Private m_PwTypInfo As String
    Private m_PwTyp As DTM_TYPE
    ''' <summary>
    ''' True when LoadControl returned False; OnLoad and UnloadValid act on it.
    ''' </summary>
    Private m_ControlLoadError As Boolean
    Private m_Language As PWUtil3.clsControlLanguageHelper

    ''' <summary>
    ''' Called from Unload; if the container or the DTM is missing, the exception is shown and not
    ''' raised.
    ''' </summary>
    Friend Sub SaveForm()
        Dim ctlMain As PACTwareConfigDTM
        Try
            ctlMain = m_ctlMain.DynControl
            ctlMain.SaveParameter()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when no communication-parent DTM is found, when SetControl returns Nothing, or
    ''' when any step throws; errors go to PWBOError with the source node.
    ''' </summary>
    Private Function LoadControl() As Boolean
        Dim NewCtlParameter As System.Windows.Forms.Control
        Dim ctlMain As AxPACTwareHelper.AxctrlControlContainer
        Dim ctldtm As PACTwareConfigDTM
        Dim dtmCtl As PACTwareConfigDTM
        Dim NewDTMName As String
        Dim e As Exception
        Dim width As Long
        Dim height As Long
        Dim project As clsProjectNode

        Dim cn As clsCatalogueNode
        Dim ParentComm As PWID.IPACTwareProjectNode
        Dim bCtlOk As Boolean = False

        Try
            ' The first parent is taken; a source without parents throws here and ends in the
            ' Catch with ctldtm = Nothing.
            ParentComm = m_Source.Parents.Item(1)
            ' A clsProjectNode source uses the ParentDTM of its own DTM; other sources ask the
            ' parent, as an IPWFDTConnector, for their communication parent.
            If TypeOf m_Source Is clsProjectNode Then
                ctldtm = CType(CType(m_Source, clsProjectNode).Dtm, PACTwareConfigDTM).ParentDTM
            Else
                ctldtm = CType(ParentComm, IPWFDTConnector).GetCommunicationParent(CType(m_Source, PWID.IPACTwareProjectNode))
            End If
        Catch e
            ' Error
            PWBOError.Add(m_Source, "Error loading control!" + vbNewLine + "Error: " + e.ToString())
            ctldtm = Nothing
        End Try
        bCtlOk = (Not (ctldtm Is Nothing))

        If bCtlOk Then
            Try
                With m_Typ
                    m_PwTypInfo = ""
                    m_RealTyp = m_Typ

                    ' Known window types map to a DTM_TYPE, e.g. PW_FRM_ONLINE gives
                    ' ID_TYPE_ONLINE with m_PwTypInfo left empty; any other type keeps the old
                    ' m_PwTyp and uses the type-info string instead.
                    Select Case m_Typ
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER : m_PwTyp = DTM_TYPE.ID_TYPE_PARAMETER
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE : m_PwTyp = DTM_TYPE.ID_TYPE_ONLINE
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT : m_PwTyp = DTM_TYPE.ID_TYPE_MEASURE
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_TREND : m_PwTyp = DTM_TYPE.ID_TYPE_TREND
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SIMULATE : m_PwTyp = DTM_TYPE.ID_TYPE_SIMULATE
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_DIAGNOSIS : m_PwTyp = DTM_TYPE.ID_TYPE_DIAGNOSE
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SERVICE : m_PwTyp = DTM_TYPE.ID_TYPE_SERVICE
                        Case Else
                            m_PwTypInfo = m_TypInfo
                    End Select

                    bCtlOk = False
                    ctlMain = New AxPACTwareHelper.AxctrlControlContainer
                    Me.Controls.Add(ctlMain)
                    m_ctlMain = ctlMain
                    bCtlOk = True

                    ' The parent's catalogue entry supplies the fallback class name and the
                    ' nickname given to the DTM.
                    project = ParentComm
                    If Not project Is Nothing Then
                        cn = project.CatalogueObject

                        ' With an enum type, an exception or an empty answer from DTMTypeClass
                        ' falls back to the catalogue class name; with a type-info string there is
                        ' no fallback and errors reach the outer Catch.
                        If m_PwTypInfo = "" Then
                            Try
                                NewDTMName = ctldtm.DTMTypeClass(m_PwTyp)
                            Catch
                                NewDTMName = ""
                            End Try
                            If NewDTMName = "" Then NewDTMName = cn.Classname
                        Else
                            NewDTMName = ctldtm.DTMTypeClass(m_PwTypInfo)
                        End If

                        If Not m_ctlMain Is Nothing Then
                            ' Message 1203 gets the class name and the container's LastError
                            ' joined by "|".
                            If m_ctlMain.SetControl(NewDTMName) Is Nothing Then
                                ShowMessage(1203, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, NewDTMName + "|" + m_ctlMain.LastError)
                                m_ctlMain = Nothing
                                bCtlOk = False
                            Else
                                NewCtlParameter = m_ctlMain
                                With NewCtlParameter
                                    .Top = 0
                                    .Left = 0
                                    .Dock = Windows.Forms.DockStyle.Fill
                                End With
                                dtmCtl = m_ctlMain.DynControl
                                With dtmCtl
                                    ' Each property is set in its own Try so one refused value
                                    ' does not stop the others or LoadParameter.
                                    Try
                                        .dtm = ctldtm
                                    Catch
                                    End Try
                                    Try
                                        .typename = cn.Nicname
                                    Catch
                                    End Try
                                    Try
                                        .DTMEvent = PWIDLEvent
                                    Catch
                                    End Try
                                    ' The DTM type matches the branch chosen above: the enum value
                                    ' or the type-info string.
                                    If m_PwTypInfo = "" Then
                                        .dtmtype = m_PwTyp
                                    Else
                                        .dtmtype = m_PwTypInfo
                                    End If
                                    .LoadParameter()
                                End With
                                ' The size is read only after LoadParameter, so the parent
                                ' window's client area fits the loaded DTM; Me.Parent must exist
                                ' by now.
                                m_ctlMain.UpdateSizeableState()
                                width = m_ctlMain.Width
                                height = m_ctlMain.Height
                                Me.Parent.ClientSize = New Size(width, height)
                            End If
                        End If
                    End If
                End With
            Catch e
                ' Error
                PWBOError.Add(m_Source, "Error loading control <" + NewDTMName + ">!" + vbNewLine + "Error: " + e.ToString())
                bCtlOk = False
            End Try
        End If

        LoadControl = bCtlOk
    End Function

    Private Sub SetLanguage()
        Dim vCaption As String
        Dim FormName As String = TypeName(Me)
        m_Language.Update()
        Dim ctlMain As PACTwareConfigDTM = m_ctlMain.DynControl
        ' Keeps the low byte of the LCID, e.g. &H0407 And &HFF gives &H07.
        ctlMain.Language = MainLanguage.SelectedLCID And &HFF

        Select Case m_RealTyp
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER : vCaption = MenuParameterStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE : vCaption = MenuOnlineStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT : vCaption = MenuMeasurementStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_TREND : vCaption = MenuTrendStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SIMULATE : vCaption = MenuSimulateStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_DIAGNOSIS : vCaption = MenuDiagnosisStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SERVICE : vCaption = MenuServiceStr
            Case Else : vCaption = ""
        End Select
        ' Removes every "&" from the menu text, so "&Online" would become "Online".
        vCaption = Replace(vCaption, "&", "", 1)
        m_PWWindow.Caption = vCaption
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        m_Language = New PWUtil3.clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

    ''' <summary>
    ''' Only stores state; the DTM itself is created later by the Load handler.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim bRet As Boolean = False
        Try
            TraceIn()
            m_PWEvent = eventsink
            m_PWWindow = eventsink
            m_Source = CType(srcobj, PWID.IPACTwareProjectNode)
            m_Typ = typ
            Dim parentSeparator As String = "#PWPARENT#"
            Dim parent As String = ""
            ' NextString works on typinfo with the "#PWPARENT#" separator, and whatever it leaves
            ' in typinfo is stored as the type-info key.
            clsStringUtil.NextString(typinfo, parentSeparator, parent, False)
            Me.m_TypInfo = typinfo
            bRet = True
            TraceOut(Nothing)
        Catch e As Exception
            ShowExeption(e)
        End Try

        IPACTwareControl_Initialise = bRet
    End Function

    Public Overrides Function IPACTwareControl_Unload() As Boolean
        Dim bRet As Boolean = False
        Try
            TraceIn()
            ' Parameters are saved before the window sink is told of the unload; save errors are
            ' reported inside SaveForm.
            SaveForm()
            m_PWEvent.OnUnload()
            ' The first parent, as a clsProjectNode, gets TriggerChilds only when the source has a
            ' parent at all.
            If m_Source.Parents.Count > 0 Then
                CType(m_Source.Parents.Item(1), clsProjectNode).TriggerChilds()
            End If

            ' References are cleared only after the save and the notifications above have used
            ' them.
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing
            bRet = True
            TraceOut(Nothing)
        Catch e As Exception
            ShowExeption(e)
        End Try
        IPACTwareControl_Unload = bRet
    End Function

    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()
                ' The shared language is changed first, so SetLanguage reads the new LCID for the
                ' DTM and the caption.
                MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing)
            Catch e As Exception
                ShowExeption(e)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' This sink is registered only after a failed load, so the window closes itself as soon as it
    ''' is loaded.
    ''' </summary>
    Public Sub OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
        Try
            TraceIn()
            If m_ControlLoadError Then m_PWWindow.Unload()
            TraceOut(Nothing)
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload
        Try
            TraceIn()
            TraceOut(Nothing)
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    ''' <summary>
    ''' Allows the unload only after a failed load, which is also the only case in which this sink
    ''' is registered.
    ''' </summary>
    Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
        Dim bRet As Boolean = False
        Try
            TraceIn()
            bRet = m_ControlLoadError
            TraceOut(Nothing)
        Catch e As Exception
            ShowExeption(e)
        End Try
        UnloadValid = bRet
    End Function

    Private Sub ctrlParameter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On success the caption and the DTM language are set at once; on failure closing is left
        ' to OnLoad through the sink.
        m_ControlLoadError = Not LoadControl()
        If m_ControlLoadError Then
            m_PWWindow.AddEventSink(Me)
        Else
            SetLanguage()
        End If
    End Sub

    Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            TraceIn()
            ' Closing goes through the window, which in turn leads to IPACTwareControl_Unload and
            ' its save.
            m_PWWindow.Unload()
            TraceOut(Nothing)
        Catch exc As Exception
            ShowExeption(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a separate object of the catalogue class just to show its about box. Failures in
    ''' CreateObject or AboutBox show message 1202, while errors in setting the nickname and
    ''' language are skipped.
    ''' </summary>
    Private Sub btInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim cn As clsCatalogueNode = m_Source.CatalogueObject
        On Error GoTo L0
        Dim o As Object
        Dim dtm As PACTwareConfigDTM
        o = CreateObject(cn.Classname, "")
        On Error Resume Next
        dtm = o
        dtm.typename = cn.Nicname
        dtm.Language = MainLanguage.SelectedLCID And &HFF
        On Error GoTo L0
        o.AboutBox()
        Exit Sub

L0:
        ShowMessage(1202, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
    End Sub

End Class
