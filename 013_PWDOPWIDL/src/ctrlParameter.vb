' Hosts a device-type user interface inside a project window. The page can be a parameter, online,
' measurement, trend, simulation, diagnosis, service or custom page. IPACTwareControl_Initialise
' records the event sink, window and source node and settles the page type; it returns False when
' a page of that type is already open for the node. The Load event then runs LoadControl, which
' builds a control container, puts the device class into it, hands it the node's data and loads
' the parameters. IPACTwareControl_Unload saves the parameters, detaches the container and
' releases the references.
Option Strict Off
Imports System.Runtime.InteropServices

Public Class ctrlParameter
	Inherits PWUtil3.ctrlPWBase
	Implements PWID.IPACTwareWindowEvents
	
	Private m_PWWindow As PWID.IPACTwareWindow
	Private m_PWEvent As PWID.IPACTwareControlEvents
	Private m_Source As PWID.IPACTwareProjectNode
	Private m_ctlMain As AxPACTwareHelper.AxctrlControlContainer
	Private m_Typ As PWID.PACTwareEnumUserinterfaceType
	Private m_TypInfo As String
    Private m_PwTypInfo As String
	Private m_PwTyp As PACTwareDTM.DTM_TYPE
    Private m_ControlLoadError As Boolean
	Private m_Language As PWUtil3.clsControlLanguageHelper
	''' <summary>
	''' Sets ChangeBlocked on the source node's clsProjectNode around LoadParameter, so m_Source
	''' must already be set.
	''' </summary>
	Friend Sub FillForm()
		' Change tracking is blocked while parameters load, so loading does not count as an edit.
		' The Catch reports a failure and makes sure the block is always lifted again.
		CType(m_Source, clsProjectNode).ChangeBlocked = True
		
		Try
			Dim newDtm As PACTwareDTM.PACTwareConfigDTM
			newDtm = m_ctlMain.DynControl
			newDtm.LoadParameter()
		Catch ex As Exception
			ShowExeption(ex)
		End Try
		
		CType(m_Source, clsProjectNode).ChangeBlocked = False
	End Sub
	
	''' <summary>
	''' Pushes edits from the hosted control back through SaveParameter; IPACTwareControl_Unload
	''' calls this before it tears the control down.
	''' </summary>
	Friend Sub SaveForm()
		Try
			Dim newDtm As PACTwareDTM.PACTwareConfigDTM
			newDtm = m_ctlMain.DynControl
			Call newDtm.SaveParameter()
		Catch ex As Exception
			ShowExeption(ex)
		End Try
	End Sub
	
	Friend ReadOnly Property Typ() As PWID.PACTwareEnumUserinterfaceType
		Get
			Typ = m_Typ
		End Get
	End Property
	
	Friend ReadOnly Property PactwareWindow() As PWID.IPACTwareWindow
		Get
			PactwareWindow = m_PWWindow
		End Get
	End Property
	
	
	''' <summary>
	''' Returns True on success. A failure to create the hosted control, an empty class name and any
	''' exception all return False. The function also returns True, with no control placed, when the
	''' source node is Nothing.
	''' </summary>
	Private Function LoadControl() As Boolean
		Dim newDtm As PACTwareDTM.PACTwareConfigDTM
		Dim catNode As clsCatalogueNode
		Dim theClass As String = Nothing
		Dim prj As clsProjectNode
		Dim ctlX As AxPACTwareHelper.AxctrlControlContainer
		Dim tmpCtrl As Control
		Dim Error_Renamed As Boolean
		Dim Hoehe As Int64
		Dim Breite As Int64
		
		Try
			' An empty m_PwTypInfo marks a standard page type mapped to a DTM_TYPE. For any other
			' type, the typinfo string from Initialise is used as the lookup key instead.
			m_PwTypInfo = ""
			Select Case m_Typ
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_PARAMETER
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_ONLINE
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_MEASURE
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_TREND
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_TREND
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SIMULATE
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_SIMULATE
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_DIAGNOSIS
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_DIAGNOSE
				Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SERVICE
					m_PwTyp = PACTwareDTM.DTM_TYPE.ID_TYPE_SERVICE
				Case Else
					m_PwTypInfo = m_TypInfo
			End Select
			
			Error_Renamed = False
			ctlX = New AxPACTwareHelper.AxctrlControlContainer
			Me.Controls.Add(ctlX)
			m_ctlMain = ctlX
			' The flag now stands for success and is cleared only by the failure branches below.
			Error_Renamed = True
			
			prj = m_Source
			If prj IsNot Nothing Then
				catNode = prj.CatalogueObject
				If m_PwTypInfo = "" Then
					' The catalogue class name is the fallback. It stays in place on
					' NotSupportedException and on any COM error other than the one code that
					' clears it.
					theClass = catNode.Classname
					Try
						theClass = prj.Dtm.DTMTypeClass(m_PwTyp)
					Catch ex As System.Runtime.InteropServices.COMException
						If ex.ErrorCode = -2147217405 Then
							' An empty class skips loading, so the function returns False.
							theClass = ""
						End If
					Catch ex As System.NotSupportedException
						theClass = catNode.Classname
					End Try
				Else
					theClass = prj.Dtm.DTMTypeClass(m_PwTypInfo)
				End If
				' The container has been assigned just above, so the outcome depends on whether a
				' class name was found.
				If m_ctlMain Is Nothing = False And theClass <> "" Then
					If m_ctlMain.SetControl(theClass) Is Nothing Then
						Call ShowMessage(1203, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, theClass & "|" & m_ctlMain.LastError)
						' Dropping the container reference keeps later calls such as
						' IPACTwareControl_Unload from detaching a control that was never loaded.
						m_ctlMain = Nothing
						Error_Renamed = False
					Else
						
						tmpCtrl = m_ctlMain
						With tmpCtrl
							.Top = 0
							.Left = 0
							.Dock = System.Windows.Forms.DockStyle.Fill
						End With
						
						newDtm = m_ctlMain.DynControl
						With newDtm
							' Each property is set in its own empty Try block, so a DTM that
							' rejects one of them still receives the rest. DTMTYPE is the only one
							' whose failure aborts the load.
							Try
								.DTM = prj.Dtm
							Catch
							End Try
							Try
								.TypeName = catNode.Nicname
							Catch
							End Try
							If m_PwTypInfo = "" Then
								.DTMTYPE = CInt(m_PwTyp)
							Else
								.DTMTYPE = m_PwTypInfo
							End If
							Try
								.Parameter = prj.Dtm.Parameter
							Catch
							End Try
							Try
								.ChildDtms = prj.Dtm.ChildDtms
							Catch
							End Try
							Try
								.ParentDTM = prj.Dtm.ParentDTM
							Catch
							End Try
							
							' Runs only after DTM, Parameter and the parent and child links are
							' set, since LoadParameter works on the data handed over here.
							Call FillForm()

						End With
						
						Call m_ctlMain.UpdateSizeableState()

						Breite = m_ctlMain.Width
						Hoehe = m_ctlMain.Height
						
						' Resizes the hosting window to the container's own size after
						' UpdateSizeableState, rather than fitting the container to the window.
						Me.Parent.ClientSize = New System.Drawing.Size(Breite, Hoehe)
					End If
				Else
					Error_Renamed = False
				End If
			End If
		Catch ex As Exception
			Error_Renamed = True
			' One COM error code suppresses the entry in the global error list, but the function
			' returns False either way.
			If TypeOf ex Is System.Runtime.InteropServices.COMException Then If CType(ex, COMException).ErrorCode = -2147217404 Then Error_Renamed = False
			If Error_Renamed Then
				modGlobalVariables.PWBOError.Add(m_Source, "Error loading control <" & theClass & ">!" & vbCrLf & "Error: " & ex.Message)
			End If
			Error_Renamed = False
		End Try
		
		LoadControl = Error_Renamed
	End Function
	
	
	
	''' <summary>
	''' Needs m_ctlMain, so it runs only after a successful LoadControl or a later language change.
	''' </summary>
	Private Sub SetLanguage()
		Dim Caption As String
		
		m_Language.Update()
		
		Dim ctlX As PACTwareDTM.PACTwareConfigDTM
		ctlX = m_ctlMain.DynControl
        ' Masking with 255 keeps only the low byte of the LCID. For example, 1033 becomes 9.
        ctlX.Language = modGlobalVariables.MainLanguage.SelectedLCID And 255
		
		
		Select Case m_Typ
			Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
                Caption = modGlobalVariables.MenuParameterStr
            Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE
                Caption = modGlobalVariables.MenuOnlineStr
			Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_MEASUREMENT
                Caption = modGlobalVariables.MenuMeasurementStr
			Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_TREND
                Caption = modGlobalVariables.MenuTrendStr
			Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SIMULATE
                Caption = modGlobalVariables.MenuSimulateStr
			Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_DIAGNOSIS
                Caption = modGlobalVariables.MenuDiagnosisStr
			Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_SERVICE
                Caption = modGlobalVariables.MenuServiceStr
            Case Else
                Caption = ""
		End Select
		
		' Menu strings carry '&' accelerator markers, which would show as literal characters in a
		' window caption.
		Caption = Replace(Caption, "&", "")
		m_PWWindow.Caption = Caption
	End Sub
	
	
	Public Sub New()
		
		' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
		InitializeComponent()
		
        ' The language helper is created here, before any window exists, so SetLanguage can call
        ' Update on it later.
        m_Language = New PWUtil3.clsControlLanguageHelper(modGlobalVariables.MainLanguage, Me, Nothing)
		
	End Sub
	
	''' <summary>
	''' Returns True when this instance should open. Returns False after bringing an existing page
	''' of the same resolved type to the front.
	''' </summary>
	Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
		Dim otherCtrl As ctrlParameter
		Dim winData As clsWindowDataSet
		Dim windowCol As PWUtil3.clsCollection
		Dim i As Int32
        Dim bolok As Boolean
        Dim theOnlineState As PWID.PACTwareEnumNodeOnlineState
        Dim theDtmType As Int64
		
		Try
			TraceIn()
			m_PWEvent = eventsink
			m_PWWindow = eventsink
			m_Source = srcobj
			
			bolok = True
			' A user-defined request becomes a concrete page. Connected nodes, online or offline,
			' prefer the online page when the catalogue DtmType has the online bit. Other nodes
			' prefer the parameter page when the parameter bit is set. Each side falls back to the
			' other page.
			If typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED Then
				theOnlineState = m_Source.OnlineState
				theDtmType = CType(m_Source.CatalogueObject, clsCatalogueNode).DtmType
				If theOnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or theOnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
					If theDtmType And PACTwareDTM.DTM_TYPE.ID_TYPE_ONLINE Then
						typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE
					Else
						typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
					End If
				Else
					If theDtmType And PACTwareDTM.DTM_TYPE.ID_TYPE_PARAMETER Then
						typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER
					Else
						typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_ONLINE
					End If
				End If
			End If

			m_Typ = typ

			windowCol = CType(m_Source, clsProjectNode).WindowCol
			' The node's window collection is 1-based. It is scanned with the resolved type, so a
			' user-defined request also matches an already open online or parameter page.
			For i = 1 To windowCol.Count
				winData = windowCol.Item(i, Nothing)
				If TypeOf winData.Ctrl Is ctrlParameter Then
					otherCtrl = CType(winData.Ctrl, ctrlParameter)
					If otherCtrl.Typ = typ Then
						otherCtrl.PactwareWindow.Show()
						bolok = False
						Exit For
					End If
				End If
			Next i
			
			
			If bolok Then
				
				' The window is registered under its id only when no duplicate exists;
				' IPACTwareControl_Unload removes it by the same id.
				CType(m_Source, clsProjectNode).AddWindow(m_PWWindow.id, Me)
				m_TypInfo = typinfo
				bolok = True
			End If
			
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
		Return bolok
	End Function
	
	''' <summary>
	''' The order matters. Parameters are saved while the control still exists, the container is
	''' detached and released, and only then is the event sink told and the references cleared.
	''' </summary>
	Public Overrides Function IPACTwareControl_Unload() As Boolean
		Dim bolok As Boolean = False
		
		Try
			TraceIn()
			
			SaveForm()
			CType(m_Source, clsProjectNode).RemoveWindow(m_PWWindow.id)
			
			If m_ctlMain Is Nothing = False Then
				Call m_ctlMain.RemoveControl()
				Me.Controls.Remove(m_ctlMain)
				
				Call modPWIDL.ReleaseComDtm(m_ctlMain)
				
				m_ctlMain = Nothing
				
			End If
			m_PWEvent.OnUnload()
			m_PWEvent = Nothing
			m_PWWindow = Nothing
			m_Source = Nothing
			
			bolok = True
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
		Return bolok
	End Function
	
	
	Public Overrides Property IPACTwareControl_Language() As Integer
		Get
			IPACTwareControl_Language = modGlobalVariables.MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()

                ' Changes the global language first, so SetLanguage reads the new LCID and menu
                ' captions.
                modGlobalVariables.MainLanguage.SetLanguageLcid(Value, False)

                Call SetLanguage()

                TraceOut(Nothing)
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
	End Property
	
	Public Sub OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
		Try
			TraceIn()
			' When LoadControl failed, the window closes itself as soon as it has loaded.
			If m_ControlLoadError Then
				m_PWWindow.Unload()
			End If
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
	End Sub
	
	Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload
		Try
			TraceIn()
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
	End Sub
	
	Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
		Try
			TraceIn()
			' Reports True only when the hosted control failed to load.
			UnloadValid = m_ControlLoadError
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
	End Function
	
	Private Sub ctrlParameter_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' On failure, this control subscribes to the window's events so that OnLoad can close the
        ' window. On success, it applies the caption and language.
        m_ControlLoadError = Not LoadControl()
		If m_ControlLoadError Then
			m_PWWindow.AddEventSink(Me)
		Else
			Call SetLanguage()
		End If
		
		
	End Sub
	
	Private Sub btOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Try
            TraceIn()
            ' Closing the window leads back to IPACTwareControl_Unload, which saves the
            ' parameters.
            m_PWWindow.Unload()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
	
	Private Sub btInfo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		Dim catNode As clsCatalogueNode
        Dim dtmObject As Object
		
        catNode = m_Source.CatalogueObject
		
        On Error GoTo Err_Create
        ' Creates a separate instance of the catalogue class just for the about box, independent
        ' of the hosted control.
        dtmObject = CreateObject(catNode.Classname)
        ' TypeName and Language are optional here. Errors in setting them are ignored so the about
        ' box still opens.
        On Error Resume Next
        Dim aboutDtm As PACTwareDTM.PACTwareConfigDTM
        aboutDtm = dtmObject
        aboutDtm.TypeName = catNode.Nicname
        aboutDtm.Language = modGlobalVariables.MainLanguage.SelectedLCID And 255
        On Error GoTo Err_Create
        dtmObject.AboutBox()
        Exit Sub
Err_Create:
        ' Failure to create the object or to show its about box ends here with message 1202.
        Call ShowMessage(1202, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")

    End Sub
End Class
