' A PACTware user-administration control in which four checkboxes switch roles 0 to 3 on or off,
' and five buttons open a password dialog for each role, including the administrator at index 4.
' Initialise keeps the host's event sink as both event target and window, and keeps the source
' object whose indexer holds each role's availability. OnLoad fills the checkboxes from that
' source and disables editing when the registry key may not be written. Passwords chosen in the
' dialog stay in memory with a changed flag until OK writes them, while Cancel only closes the
' window.
Imports PWID.PACTwareEnumMessageTypes
Imports PWUtil3.clsControl
Imports PWUtil3.clsControlLanguageHelper
Imports PWUtil3.clsCheckbox
Imports PWUtil3.clsRegistry
Imports Microsoft.Win32.Registry
Partial Public Class ctrlOptions

	Public Sub New()

		'Dieser Aufruf ist für Windows Forms erforderlich.
		InitializeComponent()

		m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)

		' OK is wired here with AddHandler, while the other buttons use Handles clauses.
		AddHandler btOK.Click, AddressOf btOk_Click
	End Sub

	Private m_PWWindow As PWID.IPACTwareWindow
	Private m_PWEvent As PWID.IPACTwareControlEvents
	Private m_Source As clsPWUA
	''' <summary>
	''' Indexes 0 to 3 are the checkbox roles and 4 is the administrator; a flag is set when the
	''' dialog returns a password and cleared once that password is stored.
	''' </summary>
	Private m_PasswordChanged(4) As Boolean
	''' <summary>
	''' Holds plain-text passwords until OK encrypts them; OnLoad resets all five to "".
	''' </summary>
	Private m_Passwords(4) As String
	Private m_Language As clsControlLanguageHelper

	Private Sub SetLanguage()

		Dim FuncTag As String

		FuncTag = TypeName(Me)

		m_Language.Update()

		' The type name serves as both section and key, with the German text as the fallback.
		m_PWWindow.Caption = MainLanguage.GetString(FuncTag, FuncTag, "Benutzerverwaltung")

	End Sub

	Public Overrides Function IPACTwareControl_Initialise( _
			ByVal eventsink As PWID.IPACTwareControlEvents, _
			ByVal srcobj As PWID.IPACTwareDescriptor, _
			ByVal typ As PWID.PACTwareEnumUserinterfaceType, _
			ByVal typinfo As String) As Boolean

		m_PWEvent = eventsink
		' The sink is also used as the window, so it must implement IPACTwareWindow as well.
		m_PWWindow = eventsink
		m_Source = srcobj

		SetLanguage()
		Return True
	End Function

	Public Overrides Property IPACTwareControl_Language() As Integer
		Get
			Return MainLanguage.SelectedLCID
		End Get
		Set(ByVal Value As Integer)
			Try
				TraceIn()
				' SetLanguage then needs m_PWWindow, which Initialise sets.
				MainLanguage.SetLanguageLcid(Value, False)
				SetLanguage()
				TraceOut(Nothing)
			Catch ex As Exception
				ShowExeption(ex)
			End Try
		End Set
	End Property

	Public Overrides Function IPACTwareControl_Unload() As Boolean

		' The host is told first, and the references are dropped afterwards.
		m_PWEvent.OnUnload()
		m_PWEvent = Nothing
		m_PWWindow = Nothing
		m_Source = Nothing
		Return True
	End Function

	''' <summary>
	''' Stores the roles that are switched on as Users\UserAvail ("1" or "0" for roles 0 to 3) and every
	''' changed password encrypted as Users\Password0-4, then closes the window.
	''' </summary>
	Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim sAvail As String = ""
		Try
			TraceIn()
			For i As Int16 = 0 To 3
				m_Source(i) = GetCheckbox(GetCheckboxObj(Controls, "chkUser", i), True, False)
				' For example, with roles 0 and 2 checked the string becomes "1010".
				sAvail = sAvail & IIf(m_Source(i), "1", "0")
			Next
			SetRegValue(LocalMachine, "Software\PACTware\PACTware 3.5\", "Users", "UserAvail", sAvail)
			For i As Int16 = 0 To 4
				If m_PasswordChanged(i) Then
					SetRegValue(LocalMachine, "Software\PACTware\PACTware 3.5\", "Users", "Password" & i, Encrypt(m_Passwords(i)))
					m_PasswordChanged(i) = False
					' The Administrator counts as available once a password is stored for it.
					If i = 4 Then m_Source(4) = True
				End If
			Next
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
		' This also runs after an exception, so the window closes once the error has been shown.
		m_PWWindow.Unload()
	End Sub

	Private Sub btCancel_Click( _
			ByVal sender As System.Object, _
			ByVal e As System.EventArgs) _
			Handles btCancel.Click
		m_PWWindow.Unload()
	End Sub

	Protected Overloads Overrides Sub OnLoad(ByVal e As EventArgs)
		Try
			TraceIn()
			Dim enabled As Boolean = True
			' Without write access the warning appears and the editing controls are disabled, but
			' Cancel stays usable.
			If RegActionAllowed(LocalMachine, "Software\PACTware\PACTware 3.5\\Users", 1) = False Then
				ShowMessage(1003, PWID.PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION, 0, "")
				enabled = False
			End If
			ParentForm.AcceptButton = btOK
			ParentForm.CancelButton = btCancel

			'********************************************************************************************************
			For i As Int16 = 0 To 4
				m_Passwords(i) = ""
			Next
			'********************************************************************************************************

			For i As Int16 = 0 To 3
				'If user exists
				Dim chk As CheckBox = GetCheckboxObj(Controls, "chkUser", i)
				chk.Enabled = enabled
				' CShort(True) is -1 in VB, so multiplying by -1 gives 1 for an available role and
				' 0 otherwise.
				SetCheckbox(chk, CShort(m_Source(i)) * -1)
				' chkUser_CheckedChanged keeps this button in step when the box is toggled later.
				GetButtonObj(Controls, "btPassword", i).Enabled = m_Source(i) And enabled
			Next
			' The administrator's button does not depend on availability.
			btPassword4.Enabled = enabled
			btOK.Enabled = enabled
			TraceOut(Nothing)
		Catch ex As Exception
			ShowExeption(ex)
		End Try
		' The base OnLoad still runs after a caught exception.
		MyBase.OnLoad(e)
	End Sub

	Private Sub chkUser_CheckedChanged( _
			ByVal sender As System.Object, _
			ByVal e As System.EventArgs) _
    Handles chkUser0.CheckedChanged, chkUser1.CheckedChanged, _
            chkUser2.CheckedChanged, chkUser3.CheckedChanged

		Dim chk As CheckBox
		Dim ind As Long
		Dim check As Boolean

		chk = CType(sender, CheckBox)
		' The index links checkbox N to button btPassword N.
		ind = GetControlIndex(chk)
		check = GetCheckbox(chk, True, False)
		GetButtonObj(Controls, "btPassword", ind).Enabled = check
	End Sub

	Private Sub btPassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPassword0.Click, btPassword1.Click, btPassword2.Click, btPassword3.Click, btPassword4.Click
		Dim btn As Button
		Dim ind As Int16
		btn = CType(sender, Button)
		ind = GetControlIndex(btn)

		Dim fChangePwd As New frmUserChangePassword
		Dim bufPwd As String

		' bufPwd is filled by reference; only a True result marks the slot as changed, so a
		' cancelled dialog leaves the earlier password in place.
		If fChangePwd.ShowDialog(GetLabelObj(Controls, "lblUser", ind).Text, bufPwd) Then
			m_PasswordChanged(ind) = True
			' only for setting password
			m_Passwords(ind) = bufPwd
		End If
		fChangePwd.Dispose()

	End Sub

End Class
