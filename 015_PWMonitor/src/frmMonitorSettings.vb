' A modal dialog that loads the monitor's recording-mode and display-mode filter settings from one
' registry key, lets the user edit them, and writes them back only when they pass validation.
' ShowDialog stores the caller's first and last timestamps, applies language strings and picks the
' starting tab, and OnLoad then fills the controls through GetMonitorSettings. The OK button runs
' SetMonitorSettings, which checks the regex and log-length fields before saving anything, and
' only a successful save clears the cancel flag that ShowDialog returns inverted. The stored
' timestamps feed the go-to-first and go-to-last buttons, which copy them into the display
' time-span pickers.
Option Strict Off
Option Explicit On

Imports PWID
Imports PWUtil3

Friend Class frmMonitorSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set to True at the start of every ShowDialog and cleared only by a successful OK, so closing
    ''' through Cancel or the window frame makes ShowDialog return False.
    ''' </summary>
    Private m_Cancel As Boolean
    ''' <summary>
    ''' Bounds passed in by the caller; only btGoto_Click reads them, to fill the display time-span
    ''' pickers.
    ''' </summary>
    Private m_FirstTimeStamp As Date
    Private m_LastTimeStamp As Date

    ''' <summary>
    ''' Created anew in each ShowDialog call; SetLanguage and btOK_Click both use it, so they depend
    ''' on ShowDialog having run first.
    ''' </summary>
    Private m_Language As clsControlLanguageHelper

    Public Sub New()
        InitializeComponent()
        ' Replaces the designer font with the system menu font in regular style, so the dialog
        ' follows the user's system font setting.
        Me.Font = New System.Drawing.Font(System.Windows.Forms.SystemInformation.MenuFont, System.Drawing.FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Returns True only when the user pressed OK and every setting validated and was saved;
    ''' bDisplayMode picks which tab is shown first.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal mlanguage As clsLanguage, ByVal bDisplayMode As Boolean, ByVal FirstTimeStamp As Date, ByVal LastTimeStamp As Date) As Boolean

        ' Reset before showing so that a form shown more than once does not carry over an earlier
        ' OK.
        m_Cancel = True
        m_FirstTimeStamp = FirstTimeStamp
        m_LastTimeStamp = LastTimeStamp

        ' The helper must exist before SetLanguage runs, because SetLanguage calls Update and
        ' GetString on it.
        m_Language = New clsControlLanguageHelper(mlanguage, Me, Nothing)
        SetLanguage(mlanguage)

        ' IIf evaluates both branches and returns Object, which is why the result is cast back to
        ' the tab page type.
        TabControl1.SelectedTab = CType(IIf(bDisplayMode, tbpDispMode, tbpRecMode), Crownwood.DotNetMagic.Controls.TabPage)
        ' Blocks until the form closes; OnLoad fires during this call, so the registry values are
        ' loaded after the language and tab have been set.
        MyBase.ShowDialog()

        Return Not m_Cancel

    End Function

    ''' <summary>
    ''' Each GetString call passes the German text as the fallback, and every regex control also
    ''' receives the language object so it can localise itself.
    ''' </summary>
    Private Sub SetLanguage(ByVal mlanguage As clsLanguage)

        Dim frm_name As String
        frm_name = TypeName(Me)

        m_Language.Update()

        tbpRecMode.Title = m_Language.GetString("RecordMode", "Aufzeichnungsmodus")
        tbpDispMode.Title = m_Language.GetString("DisplayMode", "Anzeigemodus")

        regexRecDest.SetLanguage(mlanguage)
        regexRecSource.SetLanguage(mlanguage)
        regexRecMsgText.SetLanguage(mlanguage)

        regexDispDest.SetLanguage(mlanguage)
        regexDispSource.SetLanguage(mlanguage)
        regexDispMsgText.SetLanguage(mlanguage)

    End Sub

    ''' <summary>
    ''' Every value is read from the same registry key, and each read supplies a default used when
    ''' the value is absent. Checkbox flags are stored as numeric text, while dates and times are
    ''' stored as separate strings.
    ''' </summary>
    Private Sub GetMonitorSettings()

        regexRecSource.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExSource", "")
        regexRecDest.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExDestination", "")
        regexDispSource.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExSource", "")
        regexDispDest.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExDest", "")

        ' Val turns the stored text into a number and the multiplication negates it, so a stored 1
        ' is passed as -1, the numeric value of True in VB, and 0 stays 0. Val ignores the leading
        ' space that Str writes on save.
        clsCheckbox.SetCheckbox(chkRecMsgDebug, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgDebug", "0")) * -1)
        ' Trace and Error default to 1, so those two filters start checked when nothing is stored;
        ' the Debug, FDTCall and Com flags default to 0.
        clsCheckbox.SetCheckbox(chkRecMsgTrace, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgTrace", "1")) * -1)
        clsCheckbox.SetCheckbox(chkRecMsgError, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgError", "1")) * -1)
        clsCheckbox.SetCheckbox(chkRecMsgFDTCall, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgFDTCall", "0")) * -1)
        clsCheckbox.SetCheckbox(chkRecMsgComm, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgCom", "0")) * -1)

        clsCheckbox.SetCheckbox(chkDispMsgDebug, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgDebug", "0")) * -1)
        clsCheckbox.SetCheckbox(chkDispMsgTrace, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgTrace", "1")) * -1)
        clsCheckbox.SetCheckbox(chkDispMsgError, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgError", "1")) * -1)
        clsCheckbox.SetCheckbox(chkDispMsgFDTCall, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgFDTCall", "0")) * -1)
        clsCheckbox.SetCheckbox(chkDispMsgComm, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgCom", "0")) * -1)

        regexRecMsgText.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExMsgText", "")
        regexDispMsgText.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExMsgText", "")

        ' The time-span filter defaults to off. If this changes the checkbox state,
        ' chkDispTimeSpan_CheckedChanged enables or disables the pickers to match.
        clsCheckbox.SetCheckbox(chkDispTimeSpan, Val(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispFilterTimeStamp", "0")) * -1)
        Dim dateStartDate, dateStartTime As Date
        ' Parsing uses the current culture's short date and long time formats, the same formats
        ' SetMonitorSettings uses when saving; when no value is stored, the current moment is
        ' formatted and then parsed back.
        dateStartDate = DateValue(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartDate", FormatDateTime(Now, DateFormat.ShortDate)))
        dateStartTime = TimeValue(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartTime", FormatDateTime(Now, DateFormat.LongTime)))
        Dim dateStart As Date
        ' Joins the date part of one parsed value with the time part of the other and drops
        ' milliseconds. For example, a stored time of 09:05:30 combined with any stored date gives
        ' that date at exactly 09:05:30.
        dateStart = New Date(dateStartDate.Year, dateStartDate.Month, dateStartDate.Day, dateStartTime.Hour, dateStartTime.Minute, dateStartTime.Second)
        ' Both start pickers receive the same combined value; on save the date is taken from the
        ' date picker and the time from the time picker.
        dtpDispStartDate.Value = dateStart
        dtpDispStartTime.Value = dateStart


        Dim dateEndDate, dateEndTime As Date
        dateEndDate = DateValue(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndDate", FormatDateTime(Now, DateFormat.ShortDate)))
        dateEndTime = TimeValue(clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndTime", FormatDateTime(Now, DateFormat.LongTime)))
        Dim dateEnd As Date
        dateEnd = New Date(dateEndDate.Year, dateEndDate.Month, dateEndDate.Day, dateEndTime.Hour, dateEndTime.Minute, dateEndTime.Second)
        dtpDispEndDate.Value = dateEnd
        dtpDispEndTime.Value = dateEnd

        ' Kept as text with a default of 10000; it is not checked here, only when OK is pressed.
        txtRecMaxLogLength.Text = clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMaxLogLen", "10000")

    End Sub

    ''' <summary>
    ''' Validates before writing, so a failure saves nothing. bSuccess is still True only at the
    ''' first failure, so the tab of the first invalid field in check order is the one left
    ''' selected.
    ''' </summary>
    Private Function SetMonitorSettings() As Boolean
        Dim bSuccess As Boolean

        bSuccess = True
        ' Invalid patterns are flagged through Valid = False. Only the four source and destination
        ' patterns are checked here; the message-text patterns are saved unchecked.
        If (Not IsValidRegExPattern(regexRecSource.Text)) Then
            regexRecSource.Valid = False
            If (bSuccess) Then
                TabControl1.SelectedTab = tbpRecMode
            End If
            bSuccess = False
        End If
        If (Not IsValidRegExPattern(regexRecDest.Text)) Then
            regexRecDest.Valid = False
            If (bSuccess) Then
                TabControl1.SelectedTab = tbpRecMode
            End If
            bSuccess = False
        End If

        If (Not IsValidRegExPattern(regexDispSource.Text)) Then
            regexDispSource.Valid = False
            If (bSuccess) Then
                TabControl1.SelectedTab = tbpDispMode
            End If
            bSuccess = False
        End If
        If (Not IsValidRegExPattern(regexDispDest.Text)) Then
            regexDispDest.Valid = False
            If (bSuccess) Then
                TabControl1.SelectedTab = tbpDispMode
            End If
            bSuccess = False
        End If

        ' Only whether the text parses as Int32 matters, and the value itself is discarded. Empty
        ' text, "abc" or "3000000000" all throw, and the red background stays until
        ' txtRecMaxLogLength_TextChanged resets it.
        Try
            Dim iValue As Integer
            iValue = Convert.ToInt32(txtRecMaxLogLength.Text)
        Catch ex As Exception
            txtRecMaxLogLength.BackColor = System.Drawing.Color.Red
            If (bSuccess) Then
                TabControl1.SelectedTab = tbpRecMode
            End If
            bSuccess = False
        End Try

        ' Returning before any SaveSettingExt call means the registry never gets a partial set of
        ' values.
        If (Not bSuccess) Then
            Return False
        End If

        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExSource", regexRecSource.Text)
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExDestination", regexRecDest.Text)
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExSource", regexDispSource.Text)
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExDest", regexDispDest.Text)

        ' Str of a non-negative number adds a leading space (1 becomes " 1"), which Val accepts
        ' when GetMonitorSettings reads the value back.
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgDebug", Str(clsCheckbox.GetCheckbox(chkRecMsgDebug, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgTrace", Str(clsCheckbox.GetCheckbox(chkRecMsgTrace, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgError", Str(clsCheckbox.GetCheckbox(chkRecMsgError, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgFDTCall", Str(clsCheckbox.GetCheckbox(chkRecMsgFDTCall, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgCom", Str(clsCheckbox.GetCheckbox(chkRecMsgComm, 1, 0)))

        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgDebug", Str(clsCheckbox.GetCheckbox(chkDispMsgDebug, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgTrace", Str(clsCheckbox.GetCheckbox(chkDispMsgTrace, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgError", Str(clsCheckbox.GetCheckbox(chkDispMsgError, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgFDTCall", Str(clsCheckbox.GetCheckbox(chkDispMsgFDTCall, 1, 0)))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgCom", Str(clsCheckbox.GetCheckbox(chkDispMsgComm, 1, 0)))

        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExMsgText", regexRecMsgText.Text)
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExMsgText", regexDispMsgText.Text)

        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispFilterTimeStamp", Str(clsCheckbox.GetCheckbox(chkDispTimeSpan, 1, 0)))
        ' Date and time are saved as separate culture-formatted strings from their own pickers,
        ' matching the DateValue and TimeValue parsing on load.
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartDate", FormatDateTime(dtpDispStartDate.Value, DateFormat.ShortDate))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartTime", FormatDateTime(dtpDispStartTime.Value, DateFormat.LongTime))

        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndDate", FormatDateTime(dtpDispEndDate.Value, DateFormat.ShortDate))
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndTime", FormatDateTime(dtpDispEndTime.Value, DateFormat.LongTime))

        ' Saved exactly as typed; by this point the text is known to parse as Int32.
        clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMaxLogLen", txtRecMaxLogLength.Text)

        Return True

    End Function

    ''' <summary>
    ''' Both buttons share this handler, and sender tells them apart. Rebuilding the Date from its
    ''' parts truncates the stored timestamp to whole seconds, so 12:00:05.900 becomes 12:00:05.
    ''' First fills the start pickers and Last fills the end pickers.
    ''' </summary>
    Private Sub btGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btDispGotoFirst.Click, btDispGotoLast.Click
        Dim dateDate As Date
        Dim dateTime As Date

        If (sender Is btDispGotoFirst) Then
            dateTime = New Date(m_FirstTimeStamp.Year, m_FirstTimeStamp.Month, m_FirstTimeStamp.Day, m_FirstTimeStamp.Hour, m_FirstTimeStamp.Minute, m_FirstTimeStamp.Second)
            dateDate = dateTime
            dtpDispStartDate.Value = dateDate
            dtpDispStartTime.Value = dateTime
        ElseIf (sender Is btDispGotoLast) Then
            dateTime = New Date(m_LastTimeStamp.Year, m_LastTimeStamp.Month, m_LastTimeStamp.Day, m_LastTimeStamp.Hour, m_LastTimeStamp.Minute, m_LastTimeStamp.Second)
            dateDate = dateTime
            dtpDispEndDate.Value = dateDate
            dtpDispEndTime.Value = dateTime
        End If

    End Sub

	''' <summary>
	''' Closing here leaves m_Cancel True, so ShowDialog returns False and nothing is saved.
	''' </summary>
	Private Sub btCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btCancel.Click
		Me.Close()
	End Sub

	Private Sub btOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btOK.Click

        ' On failure the dialog stays open with the invalid fields marked, so the user can correct
        ' them and press OK again.
        If (SetMonitorSettings()) Then
            m_Cancel = False
            Me.Close()
        Else
            PWPOUiKernel.ShowMessageBox(Nothing, m_Language.GetString("msgInvalidSettings", "Einige Einstellungen sind ungültig. Bitte korrigieren Sie rot gekennzeichnete Felder."), m_Language.GetString("frmMonitorSettings", "Monitor Einstellungen"), 0)
        End If

	End Sub

	''' <summary>
	''' The start and end pickers and both go-to buttons can be used only while the time-span filter
	''' is checked.
	''' </summary>
	Private Sub chkDispTimeSpan_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDispTimeSpan.CheckedChanged
        Dim b As Boolean

        b = chkDispTimeSpan.Checked()
        dtpDispStartDate.Enabled() = b
        dtpDispStartTime.Enabled() = b
        dtpDispEndDate.Enabled() = b
        dtpDispEndTime.Enabled() = b
        btDispGotoFirst.Enabled() = b
        btDispGotoLast.Enabled() = b

    End Sub


    ''' <summary>
    ''' Settings are loaded before the base OnLoad raises the Load event. If loading throws,
    ''' TraceOut is skipped, the error is shown, and the form still opens with whatever values were
    ''' set before the failure.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            Call TraceIn()

			Call GetMonitorSettings()

            Call TraceOut(Nothing)
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try

        MyBase.OnLoad(e)

    End Sub

    ''' <summary>
    ''' Any edit clears the red marking set by SetMonitorSettings; the value is checked again on the
    ''' next OK.
    ''' </summary>
    Private Sub txtRecMaxLogLength_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecMaxLogLength.TextChanged
        txtRecMaxLogLength.BackColor = System.Drawing.SystemColors.Window
    End Sub
End Class
