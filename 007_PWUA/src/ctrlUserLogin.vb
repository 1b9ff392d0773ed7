Option Strict Off
Option Explicit On 
Imports PWUtil3
Imports Microsoft.Win32

#Region "ctrlUserLogin"
Public Class ctrlUserLogin
	Inherits System.Windows.Forms.UserControl
	Implements PWID.IPACTwareControl
	
	''' <summary>
	''' Holds the role names that SetLanguage fills for indices 0 to 4. The same index serves as the
	''' combo item data, the user ID in the password value name and the UserRole stored under
	''' Settings.
	''' </summary>
	Private m_UserRoleStr(5) As String
	''' <summary>
	''' Key names used both to build the ExtendedSettings string in btOk_Click and to parse it in
	''' OnLoad, so the two sides share one "Key = value; Key = value" format.
	''' </summary>
	Const COEMSERVICE As String = "OemService"
	Const CADMINISTRATOR As String = "Administrator"
	
	''' <summary>
	''' Assigned in Initialise and cleared in Unload; the button handlers and SetLanguage use them,
	''' so Initialise must run first.
	''' </summary>
	Private m_PWWindow As PWID.IPACTwareWindow
	Private m_PWEvent As PWID.IPACTwareControlEvents
	Private m_Source As PWUA.clsPWUA
	Private m_Language As clsControlLanguageHelper
	
	Public Sub New()
		MyBase.New()
		InitializeComponent()
		m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
	End Sub
	
	Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
		Dim UserID As Long
		Dim crypt As Boolean
        Dim sCaption As String
        Dim sTemp As String
        Dim lReturn As Long		
        Dim iType As PWID.PACTwareEnumMessageTypes
        Dim iMessage As Short
		
		UserID = GetComboItemData(cmbUser)
		
		' The stored password is read from a value named "Password" plus the ID under the
		' machine-wide Users key, so ID 2 reads "Password2".
		sTemp = CStr(clsRegistry.GetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "Users", "Password" & Trim(Str(UserID)), ""))
		' A missing or empty stored password is rejected with the same message 1001 as a wrong
		' one.
		If sTemp <> "" Then
			sTemp = Decrypt(sTemp, crypt)
			
			' The login also fails whenever Decrypt returns with crypt set to True, even if the
			' text matches.
			If sTemp <> txtPassword.Text Or crypt Then
				iMessage = 1001
				iType = PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL
				lReturn = 0
                sCaption = ""
                ShowMessage(iMessage, iType, lReturn, sCaption)
				Exit Sub
			Else
				' The role enumeration is offset by one from the index, so index 0 becomes 1 and
				' index 4 becomes 5.
				m_Source.UserRole = CType(UserID + 1, PWID.PACTwareEnumUserRole)
			End If
		Else
			iMessage = 1001
			iType = PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL
			lReturn = 0
            sCaption = ""
            ShowMessage(iMessage, iType, lReturn, sCaption)
			Exit Sub
		End If
		
		' Saved per Windows user, and only after a successful check, so OnLoad preselects this
		' role next time.
		clsRegistry.SetRegValue(Registry.CurrentUser, "Software\PACTware\PACTware 3.5\", "Settings", "UserRole", Trim(Str(UserID)))
		
		' With OEM service checked and Administrator unchecked this gives "OemService = 1;
		' Administrator = 0".
		sTemp = COEMSERVICE + " = " + clsCheckbox.GetCheckbox(chkOEMService, "1", "0") + "; " + CADMINISTRATOR + " = " + clsCheckbox.GetCheckbox(chkAdministrator, "1", "0")
		
		m_Source.ExtendedSettings = sTemp
		clsRegistry.SetRegValue(Registry.CurrentUser, "Software\PACTware\PACTware 3.5\", "Settings", "ExtendedSettings", sTemp)
		
		' Only a successful login reaches this; both failure paths exit earlier and leave the
		' dialog open.
		m_PWWindow.Unload()
	End Sub
	
	Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
		m_PWWindow.Unload()
	End Sub
	
	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		Dim sTmp As String
		Dim sTyp As String
		Dim sSetting As String
		Dim Index As System.Int16
		Dim UserRole As Long
		Try
			TraceIn()
			
			ParentForm.AcceptButton = btOk
			ParentForm.CancelButton = btCancel
			
			sTmp = CStr(clsRegistry.GetRegValue(Registry.CurrentUser, "Software\PACTware\PACTware 3.5\", "Settings", "ExtendedSettings", ""))
			
			
			' The loop ends only when sTmp becomes empty, so it depends on NextString shortening
			' sTmp on each pass.
			Do While sTmp <> ""
				sSetting = clsStringUtil.NextString(sTmp, ";", "", False)
				If sSetting <> "" Then
					sTyp = clsStringUtil.NextString(sSetting, "=", "", True)
					Select Case sTyp
						Case COEMSERVICE
							' Val reads the leading number, so "1" gives 1 and a non-numeric value
							' gives 0.
							clsCheckbox.SetCheckbox(chkOEMService, CShort(Val(sSetting)))
							
						Case CADMINISTRATOR
							clsCheckbox.SetCheckbox(chkAdministrator, CShort(Val(sSetting)))

						Case Else
							'Syntax-Error
					End Select
				End If
			Loop 
			
			' Defaults to "4", the Administrator index, when no role has been stored.
			UserRole = CLng(Val(clsRegistry.GetRegValue(Registry.CurrentUser, "Software\PACTware\PACTware 3.5\", "Settings", "UserRole", "4")))
			
			' Only the roles for which m_Source reports True are listed, and each item keeps its
			' original index, so a gap does not shift the IDs.
			For Index = 0 To 4
				If m_Source(Index) Then
					AddComboItem(cmbUser, m_UserRoleStr(Index), Index)
				End If
			Next Index
			SetComboItemData(cmbUser, UserRole, 0, True)
			
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
		' Runs even when the Try block caught an exception.
		MyBase.OnLoad(e)
	End Sub
	
	Private Sub cmbUser_SelectedIndexChanged( sender As System.Object,  e As System.EventArgs) Handles cmbUser.SelectedIndexChanged
		Dim bTemp As Boolean
		Dim index As Integer
		index = CInt(GetComboItemData(cmbUser))
		' Only indices 2 and above may set the extra options; lower roles get both boxes cleared
		' and disabled, so both save as 0.
		bTemp = (index >= 2)
		chkAdministrator.Enabled = bTemp
		chkOEMService.Enabled = bTemp
		If Not bTemp Then
			chkAdministrator.Checked = False
			chkOEMService.Checked = False
		End If
	End Sub
	
	Private Sub SetLanguage()
        Dim sTyp As String = TypeName(Me)
		m_UserRoleStr(0) = MainLanguage.GetString(sTyp, "Observer", "Beobachter")
		m_UserRoleStr(1) = MainLanguage.GetString(sTyp, "Operator", "Bediener")
		m_UserRoleStr(2) = MainLanguage.GetString(sTyp, "Maintenance", "Wartungs-Personal")
		m_UserRoleStr(3) = MainLanguage.GetString(sTyp, "Planning", "Planungs Ingenieur")
		m_UserRoleStr(4) = MainLanguage.GetString(sTyp, CADMINISTRATOR, CADMINISTRATOR)
		
		m_Language.Update()
		
		m_PWWindow.Caption = MainLanguage.GetString(sTyp, sTyp, "PACTware Login")
	End Sub
	
	Public Function Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements PWID.IPACTwareControl.Initialise
		m_PWEvent = eventsink
		' The event sink must also implement IPACTwareWindow, or this cast throws.
		m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
		m_Source = CType(srcobj, PWUA.clsPWUA)
		
		' SetLanguage sets m_PWWindow.Caption, so it has to run after the fields above are
		' assigned.
		SetLanguage()
		
		Return True
	End Function
	
	Public Property Language() As Integer Implements PWID.IPACTwareControl.Language
		Get
			Return MainLanguage.SelectedLCID
		End Get
		Set(ByVal Value As Integer)
			Try
                TraceIn()
				MainLanguage.SetLanguageLcid(Value, False)
				SetLanguage()
                TraceOut(Nothing)
			Catch ex As Exception
                ShowExeption(ex)
			End Try
		End Set
	End Property
	
	Public Function Unload() As Boolean Implements PWID.IPACTwareControl.Unload
		' The host is notified before the references are dropped; after this the button handlers
		' would find Nothing.
		m_PWEvent.OnUnload()
		m_PWEvent = Nothing
		m_PWWindow = Nothing
		m_Source = Nothing
		Return True
	End Function
End Class
#End Region
