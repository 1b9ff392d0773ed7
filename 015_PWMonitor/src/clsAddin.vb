' Adds a trace-monitor window to the PACTware UI kernel as an add-in, opened from one View menu
' entry. Initialise connects to the kernel, sets up language, error and log handlers, and
' registers the class for kernel events. GetMenu builds a single item whose typinfo code means
' either load or unload. GetUserInterfaceProgId turns the load code into a control name, and
' StartApplication handles the unload code. Unload writes to the registry whether the window was
' showing, and OnInitialisedFinished reads that value to reopen the window at the next start.
Imports PWID
Imports PWUtil3

Public Class clsAddin
	Inherits clsPWBase
	Implements IPACTwareAddinKernel
	Implements IPACTwareUIKernelEvents
	Implements IPACTwareControlInformation

	''' <summary>
	''' These typinfo codes travel on the menu item: GetUserInterfaceProgId maps the load code to
	''' the monitor control, and StartApplication acts on the unload code.
	''' </summary>
	Private Const CUIMONITORLOAD As String = "####MONITORLOAD####"
	Private Const CUIMONITORUNLOAD As String = "####MONITORUNLOAD####"

	Private m_PACTware As clsPACTware
	Private m_PWPOWindowCol As IPACTwareWindowCollection
	Private m_MenuViewMonitorStr As String
	''' <summary>
	''' Id of the open monitor window, where an empty string means no window is open; this value
	''' decides the menu item's check state and its load or unload code.
	''' </summary>
	Private m_MonitorWndId As String
	Private m_MainLanguage As clsLanguage
	Private m_NameStr As String

	''' <summary>
	''' Loads the localized strings for the current language, keyed by the runtime type name, with
	''' English fallbacks; Initialise calls it, and so does every Language assignment.
	''' </summary>
	Private Sub SetLanguage()
		Dim id As String = TypeName(Me)
		m_MenuViewMonitorStr = m_MainLanguage.GetString(id, "MenuViewMonitor", "&Tracemonitor")
		m_NameStr = m_MainLanguage.GetString(id, id, "Trace-Monitor")
	End Sub

	''' <summary>
	''' After storing the id, tells the kernel that the View menu changed, if the kernel supports
	''' add-in events, so that GetMenu is called again and the item's check and code switch.
	''' </summary>
	Friend WriteOnly Property MonitorWndId() As String
		Set(ByVal Value As String)
			m_MonitorWndId = Value
			If TypeOf PWPOUiKernel Is IPACTwareAddinKernelEvents Then
				CType(PWPOUiKernel, IPACTwareAddinKernelEvents).OnMenuChanged(Me, PACTwareEnumMenuTyp.ID_MENU_VIEW)
			End If
		End Set
	End Property

	Friend ReadOnly Property MainLanguage() As clsLanguage
		Get
			Return m_MainLanguage
		End Get
	End Property

	Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
		Get
			Return m_NameStr
		End Get
	End Property

	''' <summary>
	''' Returns "" for any type or typinfo it does not match, including the unload code, and also
	''' after an exception has been shown.
	''' </summary>
	Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
		Dim retval As String = ""

		Try
			TraceIn()
			Select Case typ
				Case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
					Select Case typinfo
						Case CUIMONITORLOAD
							retval = "ctrlMonitor"
					End Select
				Case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
					retval = "ctrlAbout"
			End Select
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try

		Return retval
	End Function

	Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
		Get
			Return "{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"
		End Get
	End Property

	Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
		Get
			Return PACTwareEnumObjectTyp.ID_PWADDIN
		End Get
	End Property

	''' <summary>
	''' Only the View menu gets an item, and other menu types get Nothing; for example, with an
	''' empty id the item is unchecked and carries the load code, and with an id set it is checked
	''' and carries the unload code.
	''' </summary>
	Public Function GetMenu(ByVal typ As PACTwareEnumMenuTyp, ByVal node As IPACTwareProjectNode) As IPACTwareMenu Implements IPACTwareAddinKernel.GetMenu
		Dim retval As IPACTwareMenu = Nothing

		Try
			TraceIn()
			Dim menu As clsMenu = Nothing
			If typ = PACTwareEnumMenuTyp.ID_MENU_VIEW Then
				menu = New clsMenu
				Dim item As clsMenuItem
				item = New clsMenuItem(m_MenuViewMonitorStr, m_MonitorWndId <> "", True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, IIf(m_MonitorWndId <> "", CUIMONITORUNLOAD, CUIMONITORLOAD))
				menu.Add(item)
			End If
			retval = menu
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try

		Return retval
	End Function

	Public Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean Implements IPACTwareAddinKernel.Initialise
		Dim retval As Boolean = False

		Try
			TraceIn()
			m_PACTware = New clsPACTware
			' The language object has to exist before the Language setter below runs, because that
			' setter calls into it.
			m_MainLanguage = New clsLanguage(m_PACTware, "PWMONLNG", "PWHLPGER.CHM", "GER", "Deutsch", 1031)

			' Going through the property sets the LCID and also runs SetLanguage.
			Language = kernel.Language
			PWPOUiKernel = kernel
			m_PWPOWindowCol = kernel

			' The kernel object is used as both the error handler and the log through these shared
			' globals.
			PWBOError = kernel.PACTwareKernel()
			PWBOLog = kernel.PACTwareKernel()

			' Registers this object for UI kernel events, such as OnInitialisedFinished.
			PWPOUiKernel.AddEventSink(Me)

			SetLanguage()

			retval = True
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try

		Return retval
	End Function

	Public Function Unload() As Boolean Implements IPACTwareAddinKernel.Unload
		Dim retval As Boolean = False
		Try
			TraceIn()
			Dim tmpStr As String

			' Stays "1" only if the window is found and is not minimized; a missing or minimized
			' window stores "0".
			tmpStr = "0"
			If m_MonitorWndId <> "" Then
				Dim frmMonitor As IPACTwareWindow
				Try
					' A failed lookup counts as no window, so the unload continues.
					frmMonitor = m_PWPOWindowCol.Item(m_MonitorWndId)
				Catch ex As Exception
					frmMonitor = Nothing
				End Try
				If Not frmMonitor Is Nothing Then
					tmpStr = "1"
					If TypeOf frmMonitor Is System.Windows.Forms.Form Then
						If CType(frmMonitor, System.Windows.Forms.Form).WindowState = FormWindowState.Minimized Then
							tmpStr = "0"
						End If
					End If
				End If
				If Not frmMonitor Is Nothing Then
					frmMonitor.Unload()
				End If
			End If

			clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "frmMonitor", tmpStr)

			If Not PWPOUiKernel Is Nothing Then
				Try
					' Removal errors are ignored so that the references below are still cleared.
					PWPOUiKernel.RemoveEventSink(Me)
				Catch expt As Exception
					' ignore
				End Try
			End If
			PWPOUiKernel = Nothing
			PWBOError = Nothing
			PWBOLog = Nothing

			m_PWPOWindowCol = Nothing
			m_PACTware = Nothing

			retval = True
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try

		Return retval
	End Function

	''' <summary>
	''' Reading or writing this property before Initialise fails, because m_MainLanguage is still
	''' Nothing.
	''' </summary>
	Public Property Language() As Integer Implements IPACTwareAddinKernel.Language
		Get
			Return m_MainLanguage.SelectedLCID
		End Get
		Set(ByVal Value As Integer)
			m_MainLanguage.SetLanguageLcid(Value, False)
			SetLanguage()
		End Set
	End Property

	''' <summary>
	''' Only the unload code does any work here, closing the window if it is found, and the result
	''' is always "". Opening the window happens through GetUserInterfaceProgId.
	''' </summary>
	Public Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareAddinKernel.StartApplication
		Dim retval As String = ""

		Try
			TraceIn()
			Select Case typ
				Case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD
					Select Case typinfo
						Case CUIMONITORUNLOAD
							If m_MonitorWndId <> "" Then
								Dim frmMonitor As IPACTwareWindow

								Try
									frmMonitor = m_PWPOWindowCol.Item(m_MonitorWndId)
								Catch ex As Exception
									frmMonitor = Nothing
								End Try

								If Not frmMonitor Is Nothing Then
									frmMonitor.Unload()
								End If
							End If
					End Select
			End Select
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try

		Return retval
	End Function

	''' <summary>
	''' Does nothing except trace, and always returns False.
	''' </summary>
	Public Function TerminateApplication(ByVal refid As String) As Boolean Implements PWID.IPACTwareAddinKernel.TerminateApplication
		Dim retval As Boolean = False

		Try
			TraceIn()
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try

		Return retval
	End Function

	ReadOnly Property Typ() As PWID.PACTwareEnumAddinTyp Implements PWID.IPACTwareAddinKernel.Typ
		Get
			Return PACTwareEnumAddinTyp.ID_ADDIN_GENERAL
		End Get
	End Property

	Public Sub OnInitialisedFinished() Implements PWID.IPACTwareUIKernelEvents.OnInitialisedFinished
		Try
			Dim tmpStr As String

			TraceIn()
			' Reads the value that Unload saved, and the default "0" leaves the window closed; a
			' nonzero value asks the kernel to show the monitor with the load code.
			tmpStr = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "frmMonitor", "0")
			If Val(tmpStr) <> 0 Then
				PWPOUiKernel.ShowWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, CUIMONITORLOAD)
			End If
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try
	End Sub

	''' <summary>
	''' The remaining kernel events are only traced.
	''' </summary>
	Public Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As PWID.IPACTwareMenuItem) Implements PWID.IPACTwareUIKernelEvents.OnShowDeviceMenu
		Try
			TraceIn()
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try
	End Sub

	Public Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowModalWindow
		Try
			TraceIn()
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try
	End Sub

	Public Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowProgressWindow
		Try
			TraceIn()
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try
	End Sub

	Public Sub OnShowWindow(ByVal seqid As String, ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareUIKernelEvents.OnShowWindow
		Try
			TraceIn()
			TraceOut(Nothing)
		Catch expt As Exception
			ShowExeption(expt)
		End Try
	End Sub
End Class
