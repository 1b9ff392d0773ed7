' Shows a localized About window inside the PACTware host. Initialise must run before anything
' else: it keeps the event sink, treats that same object as the host window, gives the add-in this
' window's id and fills the texts from clsLanguageMessages. The Close button asks the host window
' to unload, and Unload notifies the sink before dropping all three references.
Imports PWID

Public Class ctrlHartScanAbout

	'--------------------------------------
	'FIELDS
	'--------------------------------------
	'PACTware window
	Private m_PWWindow As PWID.IPACTwareWindow
	Private m_PWEvent As PWID.IPACTwareControlEvents

	'PACTware component
	Private m_Source As clsAddin

	'--------------------------------------
	'METHODS
	'--------------------------------------
	'-------------------
	'Public
	'-------------------
	Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean

		' copy UI parameters
		m_PWEvent = eventsink

		' initialise attributes
		m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
		m_Source = CType(srcobj, clsAddin)
		m_Source.MainWndId = m_PWWindow.id

		' PACTware window
		m_PWWindow.Caption = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleMain)

        Call SetLanguage()

		Return True

	End Function

	Public Overrides Function IPACTwareControl_Unload() As Boolean

		' OnUnload is called while the reference still exists; clearing the fields first would
		' leave nothing to notify.
		m_PWEvent.OnUnload()

		m_PWEvent = Nothing
		m_PWWindow = Nothing
		m_Source = Nothing

		Return True

	End Function

    '-------------------
    'Private
    '-------------------
    Private Sub SetLanguage()

        'Text
        txtPWAbout.Text = ""
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleMain))
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleVersion))
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleDescription))
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText(vbNewLine)
        txtPWAbout.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleCopyrights))

        btnClose.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonClose)

        lblTitle.Text = "         " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleMain)

        'Text
        txtCWAbout.Text = ""
        txtCWAbout.AppendText(vbNewLine)
        txtCWAbout.AppendText(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleDeveloper))


    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Closing goes through the host window, so it depends on Initialise having set m_PWWindow.
        m_PWWindow.Unload()
    End Sub


End Class
