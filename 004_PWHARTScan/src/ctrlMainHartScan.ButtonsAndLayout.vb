' Handles the footer buttons of the scan control (start, stop, apply, match, help, clear log and
' cancel) and lays out its nested panels by hand whenever one of them is resized. Each container's
' Resize handler positions its own children, so one size change cascades: the control sizes
' header, main and footer, the main panel sizes the info and topology panels, and each group box
' sizes its check boxes. Scan actions are passed to m_oBusinessObject, while apply goes through
' the scan state machine via m_enumScanState and InvokeNextScanStep. Minimize, IsMinimized and the
' tmrEffect timer share m_bMinimized, m_DefaultWinSize and m_iApplyMinimization to collapse the
' host window to header plus footer and to animate it back.
Imports PWHARTScan.modGlobalVariables
Imports PWHARTScan.clsLanguageMessages
Imports PWID
Imports system.IO
Imports system.xml

Partial Public Class ctrlMainHartScan
    Inherits ctrlPWBase

#Region "Eventhandlers of Form controls"

    ''' <summary>
    ''' Assigns the matching DTM to the selected device, then refreshes both the device info and the
    ''' DTM list so the GUI shows the new match.
    ''' </summary>
    Private Sub btnMatch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMatch.Click

        ' Without a selected device there is nothing to match, so the click is ignored.
        If Not m_CurrentDevice Is Nothing Then

            ' match DTM
            m_oBusinessObject.SetMatchingDtm(m_CurrentDevice)

            ' refresh GUI
            DisplayDeviceInfo(m_CurrentDevice)
            DisplayDtms(m_CurrentDevice)

        End If

    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStart.Click

        StartScan()

    End Sub

    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStop.Click

        ' False is passed here, while the Cancel button passes True for the same call.
        m_oBusinessObject.CancelRequest(False)
        lblWaitingText.Text = clsLanguageMessages.GetMessage(enumMessages.CancelWait)
        ' When the window is collapsed the main panel is hidden, so the waiting panel is shown
        ' only in the expanded state.
        If Not IsMinimized() Then pnlWaiting.Show()
        btnStop.Enabled = False

    End Sub

    ''' <summary>
    ''' Applies the scan result by advancing the scan state machine to StartApply, after confirming
    ''' with the user when matching errors were found.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click

        'check if there are errors
        If m_oBusinessObject.m_bHasMatchingErrors Then

            'show message box if device cannot be added
            If (modGlobalVariables.PWPOUiKernel.ShowMessageBox(Me, _
                                    clsLanguageMessages.GetMessage(enumMessages.MsgBoxCancelAddOperation), _
                                    clsLanguageMessages.GetMessage(enumMessages.MsgBoxCancelAddOperationTitle), _
                                    CType(MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, PACTwareEnumMessageTypes)) = PACTwareEnumMessageReturn.ID_MSGRC_NO) Then

                ' A No answer to the warning leaves the state unchanged, so nothing is applied.
                Exit Sub

            End If

        End If

        'show waiting dialog
        m_enumScanState = ctrlMainHartScan.ScanSteps.StartApply
        ' Setting the state before invoking the next step matters, because the step runner chooses
        ' its action from m_enumScanState.
        InvokeNextScanStep()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        'check if files can be opened
        Dim sHelpFileName As String
        Try

            ' SetHelp must run first, because ShowHelp reads the namespace and keyword that
            ' SetHelp stores on hlpMain.
            SetHelp()
            ShowHelp()

        Catch ex As Exception

            ' Help failures are logged to the shared error object rather than shown to the user.
            modGlobalVariables.PWBOError.Add(Me, ex.Message & ": """ & sHelpFileName & """")

        End Try

    End Sub

    Private Sub btnClearLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearLog.Click

        'edit log tab header
        m_iNumErrors = 0
        ' Resets the error counter and restores the plain tab title, undoing the "(n)" suffix that
        ' AddLogMessage appends.
        tabLog.Text = clsLanguageMessages.GetMessage(enumMessages.TitleGroupLog)

        'clear log
        rtfLog.Clear()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        'cancel request
        m_oBusinessObject.CancelRequest(True)

    End Sub

#End Region

#Region "Auxiliary functions"

    ''' <summary>
    ''' Resolves the help file path and stores it, together with the localized topic keyword, on the
    ''' hlpMain provider.
    ''' </summary>
    Private Sub SetHelp()

        Dim sHelpFileName As String

        Try

            sHelpFileName = clsLanguageMessages.GetMessage(enumMessages.HelpFile)

            'check different path possibilties
            Dim sHelpPath As String
            ' The add-in's own Help folder is checked first, and the PACTware installation path is
            ' the fallback when the file is not found there.
            sHelpPath = PWAddin.WorkDir & "Help\"

            If IO.File.Exists(sHelpPath & sHelpFileName) Then

                sHelpFileName = (PWAddin.WorkDir & "Help\" & sHelpFileName)

            Else

                sHelpFileName = (modGlobalVariables.PACTware.Path & sHelpFileName)

            End If

            'set helpfile and helppage
            hlpMain.HelpNamespace = sHelpFileName
            ' The Topic navigator makes the keyword set below act as the page to open inside the
            ' help file.
            hlpMain.SetHelpNavigator(Me, Windows.Forms.HelpNavigator.Topic)

            Dim sHelpPage As String
            sHelpPage = clsLanguageMessages.GetMessage(enumMessages.HelpPageName)
            hlpMain.SetHelpKeyword(Me, sHelpPage)
            hlpMain.SetShowHelp(Me, True)

        Catch ex As Exception

            ' Any exception is logged together with the file name resolved so far, and the
            ' provider keeps its previous settings.
            modGlobalVariables.PWBOError.Add(Me, ex.Message & ": """ & sHelpFileName & """")

        End Try

    End Sub

    ''' <summary>
    ''' Opens help using the namespace and keyword that SetHelp stored, so it depends on SetHelp
    ''' having run.
    ''' </summary>
    Private Sub ShowHelp()

        Dim sHelpName As String
        sHelpName = hlpMain.HelpNamespace

        help.ShowHelp(Me, sHelpName, hlpMain.GetHelpKeyword(Me))

    End Sub

    ''' <summary>
    ''' Resets the timeout indicator to its first image and makes it visible; m_iTimeOutImagePos
    ''' records the current image index.
    ''' </summary>
    Private Sub StartTimeOutTimer()

        'set counter to zero
        m_iTimeOutImagePos = 0

        'get first image
        picTimeOut.Image = imgTimeOut.Images(0)

        'show first image (timeout reset)
        picTimeOut.Visible = True
        picTimeOut.Show()

    End Sub

    ''' <summary>
    ''' Only hides the indicator, and the counter is left untouched.
    ''' </summary>
    Private Sub HideTimeOutTimer()

        'hide image
        picTimeOut.Visible = False
        picTimeOut.Hide()

    End Sub

    ''' <summary>
    ''' Hides the timeout indicator and asks the user whether to keep waiting for the pending
    ''' request.
    ''' </summary>
    Private Sub StopTimeOutTimer()

        'hide current image
        HideTimeOutTimer()

        'raise dialog
        Dim mbrResult As PACTwareEnumMessageReturn
        mbrResult = (PWBO.UserInterface().ShowMessageBox(PWAddin, _
                                    clsLanguageMessages.GetMessage(enumMessages.MsgBoxSkipOperation), _
                                    clsLanguageMessages.GetMessage(enumMessages.MsgBoxSkipOperationTitle), _
                                    CType(MsgBoxStyle.YesNo Or MsgBoxStyle.Question, PACTwareEnumMessageTypes)))

        ' No cancels only the pending request, Yes extends the wait, and any other result does
        ' nothing.
        If mbrResult = PACTwareEnumMessageReturn.ID_MSGRC_NO Then

            'cancel current request
            m_oBusinessObject.CancelPendingRequest(True, False)

        End If

        If mbrResult = PACTwareEnumMessageReturn.ID_MSGRC_YES Then

            'wait for more
            m_oBusinessObject.WaitMore()

        End If

    End Sub

    ''' <summary>
    ''' Counts the message in the log tab header and appends it as a new line, so after three
    ''' messages the tab shows the localized title followed by " (3)".
    ''' </summary>
    Private Sub AddLogMessage(ByVal sMessage As String)

        'edit log tab header
        m_iNumErrors = m_iNumErrors + 1
        tabLog.Text = clsLanguageMessages.GetMessage(enumMessages.TitleGroupLog) & " (" & m_iNumErrors.ToString & ")"

        'add log message
        rtfLog.Text = rtfLog.Text & sMessage & vbNewLine

    End Sub

#End Region

#Region "Form resize"

    ''' <summary>
    ''' Stacks header, main panel and footer vertically with a margin between them. For example,
    ''' with height 500, margin 5, header 60 and footer 50, the header top is 5, the main top is 70,
    ''' the main height is 500-70-50-5=375, and the footer top is 450.
    ''' </summary>
    Private Sub ctrlMainHartScan_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize

        Dim conSender As Control
        'type the sender of the event
        conSender = CType(sender, Control)

        'size header
        pnlHeader.Top = CONTROL_MARGIN
        pnlHeader.Left = 0
        pnlHeader.Width = conSender.Width
        pnlHeader.Height = CHEADER_HEIGHT

        'size footer
        pnlFooter.Left = 0
        pnlFooter.Width = conSender.Width
        ' The footer height is set early because the main panel height below subtracts it.
        pnlFooter.Height = CFOOTER_HEIGHT

        'size panel main
        pnlMain.Top = pnlHeader.Top + pnlHeader.Height + CONTROL_MARGIN
        pnlMain.Left = 0
        pnlMain.Width = conSender.Width
        pnlMain.Height = conSender.Height - pnlMain.Top - pnlFooter.Height - CONTROL_MARGIN

        'size footer
        pnlFooter.Top = pnlMain.Top + pnlMain.Height + CONTROL_MARGIN

        'If minimized, then display when size changes
        If Not m_oBusinessObject Is Nothing Then
            ' Resize can fire before the business object exists. While collapsed, Minimize is
            ' re-applied so the window keeps its header-plus-footer height.
            If IsMinimized() Then Minimize()
        End If

        'position waiting
        pnlWaiting.Top = (pnlMain.Height - pnlWaiting.Height) / 2
        ' Centers the waiting panel in the main panel. For example, (400-100)/2 gives a Top of
        ' 150, and the Double result of "/" is converted on assignment to the integer property.
        pnlWaiting.Left = (pnlMain.Width - pnlWaiting.Width) / 2

    End Sub

#Region "Header resize"

    ''' <summary>
    ''' Spreads the header label across the panel inside the side margins, then places the icon, the
    ''' timeout and online indicators, and the text labels relative to it.
    ''' </summary>
    Private Sub pnlHeader_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlHeader.Resize

        'size background
        lblHeader.Left = CONTROL_MARGIN
        lblHeader.Top = 0
        lblHeader.Width = pnlHeader.Width - 2 * CONTROL_MARGIN
        lblHeader.Height = pnlHeader.Height

        'size picture
        picHeader.Left = lblHeader.Left
        picHeader.Top = 0

        'size timeout
        picTimeOut.Left = lblHeader.Width - picTimeOut.Width - 5
        picTimeOut.Top = 5

        ' size online image
        picOnlineIndicator.Left = lblHeader.Width - picOnlineIndicator.Width - 25
        picOnlineIndicator.Top = lblHeader.Height - picOnlineIndicator.Height - 15

        'size labels
        lblTitle.Left = picHeader.Left + picHeader.Width + 5 + 12
        lblTitle.Top = lblHeader.Height / 4
        ' The title takes the width between the icon and the timeout indicator, and the action
        ' label shares its exact position and width.
        lblTitle.Width = picTimeOut.Left - lblTitle.Left - 10
        lblAction.Left = lblTitle.Left
        lblAction.Top = lblTitle.Top
        lblAction.Width = lblTitle.Width
        lblProgressMessage.Left = lblTitle.Left
        ' The progress message sits lower, at Height/1.7; for a 60-pixel header that is about 35,
        ' compared with 15 for the title.
        lblProgressMessage.Top = lblHeader.Height / 1.7
        lblProgressMessage.Width = lblTitle.Width

    End Sub

#End Region

#Region "Footer resize"

    ''' <summary>
    ''' Right-aligns Apply, Stop and Start with 10-pixel gaps and stretches the progress bar between
    ''' Help and Start.
    ''' </summary>
    Private Sub pnlFooter_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlFooter.Resize

        Dim pnlSender As Control = CType(sender, Control)

        ' Layout is skipped when the footer is too narrow. For example, with 75-pixel buttons and
        ' a margin of 5 it needs at least 5+75+10+75+10+75+5=255 pixels, and below that the
        ' buttons keep their last positions.
        If pnlSender.Width >= (CONTROL_MARGIN + _
                                btnStart.Width + 10 + _
                                btnStop.Width + 10 + _
                                btnApply.Width + CONTROL_MARGIN) Then

            btnHelp.Top = 10
            btnHelp.Left = CONTROL_MARGIN
            btnStop.Top = 10
            btnStart.Top = 10
            btnApply.Top = 10

            btnApply.Left = pnlSender.Width - CONTROL_MARGIN - btnApply.Width
            btnStop.Left = btnApply.Left - 10 - btnStop.Width
            btnStart.Left = btnStop.Left - 10 - btnStart.Width

            pbProgress.Left = btnHelp.Left + btnHelp.Width + 10
            ' The progress bar width is derived from Start's new Left, so Start must be placed
            ' first.
            pbProgress.Width = btnStart.Left - 10 - pbProgress.Left
        End If
    End Sub

#End Region

#Region "Information panel resize"

    ''' <summary>
    ''' The info list fills the info panel, inset by the margin on each side.
    ''' </summary>
    Private Sub pnlInfo_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlInfo.Resize

        'resize listbox and groupbox
        lstInfo.Left = CONTROL_MARGIN
        lstInfo.Height = pnlInfo.Height
        lstInfo.Width = pnlInfo.Width - 2 * CONTROL_MARGIN
        lstInfo.Top = 0

    End Sub

#End Region

#Region "Main Panel resize"

    ''' <summary>
    ''' Pins the info panel to the bottom at its fixed height, and lets the topology panel take the
    ''' rest minus two margins.
    ''' </summary>
    Private Sub pnlMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlMain.Resize

        Dim conSender As Control
        conSender = CType(sender, Control)

        'resize panel info
        pnlInfo.Height = CMAIN_PNL_INFO_HEIGHT
        pnlInfo.Width = conSender.Width
        pnlInfo.Top = conSender.Height - pnlInfo.Height
        pnlInfo.Left = 0

        'resize topology panel
        pnlTopology.Top = 0
        pnlTopology.Left = 0
        pnlTopology.Width = conSender.Width
        pnlTopology.Height = conSender.Height - pnlInfo.Height - 2 * CONTROL_MARGIN

    End Sub

#Region "Topology resize"

    ''' <summary>
    ''' The tab control fills the topology panel apart from the side margins.
    ''' </summary>
    Private Sub pnlTopology_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTopology.Resize

        'resize listbox and groupbox
        tbMain.Left = CONTROL_MARGIN
        tbMain.Height = pnlTopology.Height
        tbMain.Width = pnlTopology.Width - 2 * CONTROL_MARGIN
        tbMain.Top = 0

    End Sub

  ''' <summary>
  ''' Only heights and tops are set here; the widths of the tree and the DTM panel are left as they
  ''' are.
  ''' </summary>
  Private Sub tabTopology_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabTopology.Resize

    'resize topoloy
    trTopology.Left = 0
    trTopology.Top = 0
    trTopology.Height = tabTopology.Height

    'resize DTM information panel
    pnlDTMInfo.Top = 0
    pnlDTMInfo.Height = tabTopology.Height

  End Sub

  ''' <summary>
  ''' Lays out a row made of the icon, the DTM combobox and the Match button, with the DTM info list
  ''' filling the space below.
  ''' </summary>
  Private Sub pnlDTMInfo_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlDTMInfo.Resize

    'set combobox and pictures
    picIcon.Left = CONTROL_MARGIN
    ' Halving and doubling with floating-point "/" gives back the combobox height, so the icon
    ' becomes a square as tall as the combobox and its Top works out to 0.
    picIcon.Height = (cbxDTMs.Height / 2) * 2
    picIcon.Width = (picIcon.Height / 2) * 2
    picIcon.Top = (cbxDTMs.Height - picIcon.Height) / 2

    cbxDTMs.Left = picIcon.Left + CONTROL_MARGIN + picIcon.Width
    ' The combobox takes whatever width is left after the icon and the Match button, so that the
    ' button ends at the panel edge.
    cbxDTMs.Width = pnlDTMInfo.Width - cbxDTMs.Left - btnMatch.Width - CONTROL_MARGIN
    cbxDTMs.Top = 0

    btnMatch.Left = cbxDTMs.Left + cbxDTMs.Width + CONTROL_MARGIN
    btnMatch.Top = 0
    btnMatch.Height = cbxDTMs.Height

    'set listbox
    lstDTMInfo.Left = CONTROL_MARGIN
    lstDTMInfo.Height = pnlDTMInfo.Height - cbxDTMs.Height - CONTROL_MARGIN
    lstDTMInfo.Width = pnlDTMInfo.Width - CONTROL_MARGIN
    lstDTMInfo.Top = cbxDTMs.Top + cbxDTMs.Height + CONTROL_MARGIN

  End Sub

#End Region

#Region "Settings resize"

  ''' <summary>
  ''' Stacks the three setting groups with a gap of two margins between them.
  ''' </summary>
  Private Sub pnlSettings_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlSettings.Resize

        ' Left and Top are reset only while they are not negative, so a group placed at a negative
        ' coordinate keeps its position.
        If grpCommDtm.Left >= 0 Then

            grpCommDtm.Left = CONTROL_MARGIN
            grpFoundDevices.Left = CONTROL_MARGIN
            grpProject.Left = CONTROL_MARGIN

        End If

        If grpCommDtm.Top >= 0 Then

            grpCommDtm.Top = CONTROL_MARGIN
            grpFoundDevices.Top = grpCommDtm.Top + grpCommDtm.Height + 2 * CONTROL_MARGIN
            grpProject.Top = grpFoundDevices.Top + grpFoundDevices.Height + 2 * CONTROL_MARGIN

        End If

        'resize groupboxes
        If pnlSettings.Width > 458 Then

            grpCommDtm.Width = pnlSettings.Width - 2 * CONTROL_MARGIN
            grpFoundDevices.Width = pnlSettings.Width - 2 * CONTROL_MARGIN
            grpProject.Width = pnlSettings.Width - 2 * CONTROL_MARGIN

        Else

            grpCommDtm.Width = CSETTINGS_GRP_WIDTH
            grpFoundDevices.Width = CSETTINGS_GRP_WIDTH
            grpProject.Width = CSETTINGS_GRP_WIDTH

        End If

    End Sub

#Region "Comm DTM settings"

    ''' <summary>
    ''' Places the four check boxes one per row. Row n gets Top n*(margin+height), except the first,
    ''' which uses margin+height; with margin 5 and height 17 that gives 22, 44, 66 and 88.
    ''' </summary>
    Private Sub grpCommDtm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpCommDtm.Resize

        'set checks

        'Auto scan
        chkAutoScan.Left = 3 * CONTROL_MARGIN
        chkAutoScan.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkAutoScan.Top = CONTROL_MARGIN + (1 * chkAutoScan.Height)

        'Connect before resize
        chkConnectBefore.Left = 3 * CONTROL_MARGIN
        chkConnectBefore.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkConnectBefore.Top = (2 * (CONTROL_MARGIN + chkAutoScan.Height))

        'close window
        chkCloseWindow.Left = 3 * CONTROL_MARGIN
        chkCloseWindow.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkCloseWindow.Top = (3 * (CONTROL_MARGIN + chkAutoScan.Height))

        'Minimize
        chkMinimize.Left = 3 * CONTROL_MARGIN
        chkMinimize.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkMinimize.Top = (4 * (CONTROL_MARGIN + chkAutoScan.Height))

    End Sub

#End Region

#Region "Found Devices"

    ''' <summary>
    ''' Uses the same row scheme as the Comm DTM group, but the widths are taken from grpCommDtm and
    ''' the row height from chkAutoScan.
    ''' </summary>
    Private Sub grpFoundDevices_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpFoundDevices.Resize

        'Add Found
        chkAddFound.Left = 3 * CONTROL_MARGIN
        chkAddFound.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkAddFound.Top = CONTROL_MARGIN + (1 * chkAutoScan.Height)

        'Connect after
        chkConnectAfter.Left = 3 * CONTROL_MARGIN
        chkConnectAfter.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkConnectAfter.Top = (2 * (CONTROL_MARGIN + chkAutoScan.Height))

        'Upload
        chkUpload.Left = 3 * CONTROL_MARGIN
        chkUpload.Width = grpCommDtm.Width - 6 * CONTROL_MARGIN
        chkUpload.Top = (3 * (CONTROL_MARGIN + chkAutoScan.Height))


    End Sub

#End Region

#Region "Project"

    ''' <summary>
    ''' Places the Save as check box on row one, and the project name box with its browse button on
    ''' row two.
    ''' </summary>
    Private Sub grpProject_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpProject.Resize

        'set checks

        'Save as
        chkSaveAs.Left = 3 * CONTROL_MARGIN
        chkSaveAs.Width = grpProject.Width - 6 * CONTROL_MARGIN
        chkSaveAs.Top = CONTROL_MARGIN + chkSaveAs.Height

        'Project name
        txtProjectName.Left = 3 * CONTROL_MARGIN
        ' The name box width does not depend on the group width: it is 438 minus the button width,
        ' and the button follows it after a margin.
        txtProjectName.Width = 438 - btnSavePath.Width
        txtProjectName.Top = (2 * (CONTROL_MARGIN + chkSaveAs.Height))

        btnSavePath.Left = txtProjectName.Left + txtProjectName.Width + CONTROL_MARGIN
        btnSavePath.Top = (2 * (CONTROL_MARGIN + chkSaveAs.Height))

    End Sub

#End Region

#End Region

#Region "Advanced resize"

  ''' <summary>
  ''' Uses the same placement and 458-pixel width rule as the settings panel, and also makes the
  ''' single group fill the panel height.
  ''' </summary>
  Private Sub pnlAdvancedSettings_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlAdvancedSettings.Resize

        If grpAdvanced.Left >= 0 Then

            grpAdvanced.Left = CONTROL_MARGIN

        End If

        If grpAdvanced.Top >= 0 Then

            grpAdvanced.Top = CONTROL_MARGIN

        End If

        'resize groupboxes
        If pnlAdvancedSettings.Width > 458 Then

            grpAdvanced.Width = pnlAdvancedSettings.Width - 2 * CONTROL_MARGIN

        Else

            grpAdvanced.Width = CSETTINGS_GRP_WIDTH

        End If

        grpAdvanced.Height = pnlAdvancedSettings.Height - grpAdvanced.Top - 2 * CONTROL_MARGIN

    End Sub

#End Region

#Region "Log resize"

    ''' <summary>
    ''' Uses the same placement and width rule as the advanced panel, so the log group fills the
    ''' panel.
    ''' </summary>
    Private Sub pnlLog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlLog.Resize

        If grpLog.Left >= 0 Then

            grpLog.Left = CONTROL_MARGIN

        End If

        If grpLog.Top >= 0 Then

            grpLog.Top = CONTROL_MARGIN

        End If

        'resize groupboxes
        If pnlLog.Width > 458 Then

            grpLog.Width = pnlLog.Width - 2 * CONTROL_MARGIN

        Else

            grpLog.Width = CSETTINGS_GRP_WIDTH

        End If

        grpLog.Height = pnlLog.Height - grpLog.Top - 2 * CONTROL_MARGIN

    End Sub

  ''' <summary>
  ''' The log text box takes the group width minus a right-hand column that holds the Clear button,
  ''' aligned with the box's top.
  ''' </summary>
  Private Sub grpLog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpLog.Resize

    'resize textbox
    rtfLog.Left = 3 * CONTROL_MARGIN
    rtfLog.Width = grpLog.Width - 8 * CONTROL_MARGIN - btnClearLog.Width
    rtfLog.Top = 8 * CONTROL_MARGIN
    rtfLog.Height = grpLog.Height - rtfLog.Top - 4 * CONTROL_MARGIN

    ' set buttons
    btnClearLog.Left = rtfLog.Left + rtfLog.Width + 2 * CONTROL_MARGIN
    btnClearLog.Top = rtfLog.Top

  End Sub

#End Region

#Region "Advanced resize"

    ''' <summary>
    ''' The check box sits on row one; the XML box fills the rest beneath it, with Load and Clear
    ''' stacked in a right-hand column.
    ''' </summary>
    Private Sub grpAdvanced_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpAdvanced.Resize

        'set checks

        'additional scan
        chkAdditionalScan.Left = 3 * CONTROL_MARGIN
        chkAdditionalScan.Width = grpAdvanced.Width - 6 * CONTROL_MARGIN
        chkAdditionalScan.Top = CONTROL_MARGIN + (1 * chkAdditionalScan.Height)

        'xml textbox resize
        rtfXml.Left = 3 * CONTROL_MARGIN
        rtfXml.Width = grpAdvanced.Width - 8 * CONTROL_MARGIN - btnLoadXml.Width
        rtfXml.Top = 2 * (CONTROL_MARGIN + chkAdditionalScan.Height)
        rtfXml.Height = grpAdvanced.Height - rtfXml.Top - 4 * CONTROL_MARGIN

        'set buttons
        btnLoadXml.Left = rtfXml.Left + rtfXml.Width + 2 * CONTROL_MARGIN
        btnLoadXml.Top = rtfXml.Top

        btnClearXml.Left = rtfXml.Left + rtfXml.Width + 2 * CONTROL_MARGIN
        ' Clear is placed two margins below Load, so Load must be positioned first.
        btnClearXml.Top = btnLoadXml.Top + btnLoadXml.Height + 2 * CONTROL_MARGIN

    End Sub

#End Region

#Region "About resize"

    ''' <summary>
    ''' Uses the same layout rules as the log and advanced panels.
    ''' </summary>
    Private Sub pnlAbout_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlAbout.Resize

        If grpAbout.Left >= 0 Then

            grpAbout.Left = CONTROL_MARGIN

        End If

        If grpAbout.Top >= 0 Then

            grpAbout.Top = CONTROL_MARGIN

        End If

        'resize groupboxes
        If pnlAbout.Width > 458 Then

            grpAbout.Width = pnlAbout.Width - 2 * CONTROL_MARGIN

        Else

            grpAbout.Width = CSETTINGS_GRP_WIDTH

        End If

        grpAbout.Height = pnlAbout.Height - grpAbout.Top - 2 * CONTROL_MARGIN

    End Sub

    ''' <summary>
    ''' Places the text box to the right of the picture, and its width leaves CFOOTER_HEIGHT pixels
    ''' beyond the picture width.
    ''' </summary>
    Private Sub grpAbout_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpAbout.Resize

        'set pic
        picManufacturer.Top = CONTROL_MARGIN + 20
        picManufacturer.Left = 12

        'set text
        txtAboutText.Left = picManufacturer.Left + picManufacturer.Width + 12
        txtAboutText.Width = grpAbout.Width - picManufacturer.Width - CFOOTER_HEIGHT
        txtAboutText.Top = CONTROL_MARGIN + 20
        txtAboutText.Height = grpAbout.Height - txtAboutText.Top - 4 * CONTROL_MARGIN

    End Sub

#End Region

    'check if window is minimized
    Private Function IsMinimized() As Boolean

        'initialize ret val
        Dim bRetVal As Boolean = False

        'get current forms
        Dim frmCurrent As Form
        ' Assumes the host window is a Form, and the cast throws if it is not.
        frmCurrent = CType(m_PWWindow, Form)

        'check if minimized
        If (frmCurrent.ClientSize.Height = (pnlMain.Top + pnlFooter.Height)) Then bRetVal = True

        'check if already minimized (e.g. animation still in progress
        If m_bMinimized And Not tmrEffect.Enabled Then bRetVal = True

        ' True when the client area is exactly header area plus footer, or when the window is
        ' flagged as minimized and the animation timer is not running.
        Return bRetVal

    End Function

    ''' <summary>
    ''' Collapses the host window to the header and footer, saves the full size for the restore
    ''' animation, and hides the main panel.
    ''' </summary>
    Private Sub Minimize()

        'retrieve mdi form to work with
        Dim frmCurrent As Form
        ' The counter allows the first two calls unconditionally: 0 becomes 1, then 1 becomes 2.
        ' After that the window collapses only if it already looks minimized, and otherwise only
        ' the maximize box is re-enabled.
        frmCurrent = CType(m_PWWindow, Form)

        'minimize window (only if this is the main control)
        If m_iApplyMinimization < 2 Or IsMinimized() Then

            'save size
            m_DefaultWinSize = frmCurrent.Size

            'set variable (child has been designed)
            m_bMinimized = True

            'hide main panel
            pnlMain.Visible = False

            'resize windows
            frmCurrent.ClientSize = New Size(frmCurrent.ClientSize.Width, pnlMain.Top + pnlFooter.Height)

            'increase counter
            m_iApplyMinimization += 1

            ' The maximize box is turned off while collapsed.
            frmCurrent.MaximizeBox = False

        Else

            frmCurrent.MaximizeBox = True

        End If

    End Sub

    ''' <summary>
    ''' Animates collapsing or restoring the host window by 50 pixels per tick. Each tick lengthens
    ''' the interval by 10%, for example 100, 110, 121, so the motion slows down.
    ''' </summary>
    Private Sub tmrEffect_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrEffect.Tick

        'retrieve mdi form to work with
        Dim frmCurrent As Form
        frmCurrent = CType(m_PWWindow, Form)

        'increase interval
        tmrEffect.Interval *= 1.1

        'minimize windows
        If m_bMinimized Then

            'minimize done --> stop and show resize
            Dim iHight As Integer = frmCurrent.ClientSize.Height - 50
            ' Shrinks the client height toward the header-plus-footer target, then snaps to it and
            ' stops. For example, 300 toward 120 goes 250, 200, 150, and the next step of 100 is
            ' at or below 120, so it snaps to 120.
            If (iHight <= pnlMain.Top + pnlFooter.Height) Then

                frmCurrent.ClientSize = New Size(frmCurrent.ClientSize.Width, pnlMain.Top + pnlFooter.Height)
                tmrEffect.Stop()
            Else

                'minimize to 50 pix below previous
                frmCurrent.ClientSize = New Size(frmCurrent.ClientSize.Width, iHight)
            End If
        Else

            'maximize done --> stop animation
            Dim iHight As Integer = frmCurrent.Height + 50

            ' Grows the outer window height up to the saved default. Only once that is reached is
            ' the main panel shown again, so it does not appear while the window is still too
            ' short.
            If iHight >= m_DefaultWinSize.Height Then

                frmCurrent.Height = m_DefaultWinSize.Height
                tmrEffect.Stop()

                'show state
                pnlMain.Visible = True

            Else

                'maximize to 50 pix above previous
                frmCurrent.Height = iHight

            End If
        End If

    End Sub

#End Region

#End Region

End Class
