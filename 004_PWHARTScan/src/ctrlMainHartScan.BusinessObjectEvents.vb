' Drives a multi-step device scan from a user control and shows the business object's progress,
' tree changes and options in its controls. Business object events either update labels and
' buttons directly, or pass a getter delegate and an enumAsyncUIExecutionStates value to
' ctrlScanAsync, whose OnExecutionFinished event hands the result to the tree-update methods. The
' scan itself is a state machine over ScanSteps held in m_enumScanState. RunScanStep queues the
' business object call for the current step, and OnExecutionFinished stores the successor when
' that call returns. The business object's finish events then call InvokeNextScanStep to run it.
' The option checkboxes write straight to the business object's Config_ properties, and
' UpdateDependencies keeps the options that depend on each other consistent.
Imports PWID.PWIDModule
Imports AsynchronizerLibrary
Imports Namespace_IHART_Scan
Imports System.Threading

Partial Public Class ctrlMainHartScan
    Inherits ctrlPWBase

#Region "Class Variables"
#End Region

#Region "Controls"
#End Region

#Region "Public Types and Enums"
    ''' <summary>
    ''' The numeric order is not the run order, because ctrlScanAsync_OnExecutionFinished picks each
    ''' successor. An automatic scan goes Start, ConnectCommDTMs, FDTScan, OnlineScan, AddFound,
    ''' ConnectAdded, UploadAdded, SaveProject, Finish, CloseWindow and back to Start. StartApply is
    ''' entered only from OnManualApplyStarted and leads to AddFound. ScanCancel queues no further
    ''' step.
    ''' </summary>
    Public Enum ScanSteps
        Start = 0
        ConnectCommDTMs = 1
        FDTScan = 2
        OnlineScan = 3
        StartApply = 4
        AddFound = 5
        ConnectAdded = 6
        UploadAdded = 7
        SaveProject = 8
        Finish = 9
        CloseWindow = 10
        ScanCancel = 11
    End Enum
    ''' <summary>
    ''' These are the signatures for delegates handed to ctrlScanAsync.StartAsyncMethod and
    ''' Control.Invoke. delScanStep matches the business object's Start methods that return Boolean,
    ''' and RunScanStep wraps the Sub-style calls in lambdas so they fit it.
    ''' </summary>
    Public Delegate Sub delAddLogMessage(ByVal sMsg As String)
    Public Delegate Sub delTimeOut()
    Public Delegate Sub delScanStartFinish()
    Public Delegate Function delScanStep() As Boolean
    Public Delegate Function delAddCommDtm(ByRef oCommDtm As clsCommDtm) As clsCommDtm
    Public Delegate Function delUpdateCommDtm(ByRef oCommDtm As clsCommDtm) As clsCommDtm
    Public Delegate Function delUpdateDevice(ByRef oDevice As clsDevice) As clsDevice
    Public Delegate Function delUpdateChannel(ByVal oChannel As Object) As Object
    Public Delegate Function delDeleteChannel(ByVal oChannel As Object) As Object

#End Region

#Region "Class Properties"
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Animates the online indicator while a scan runs. m_iOnlineIndicatorPos counts 0 to 10 and
    ''' wraps, and positions above 5 are folded back. So positions 1 to 10 show images 1, 2, 3, 4,
    ''' 5, 4, 3, 2, 1, 0, and the wrap to 0 shows image 0 again. Worked example: position 8 gives 8
    ''' - 5 = 3, then 5 - 3 = 2. imgOnlineIndicator therefore needs at least six images.
    ''' </summary>
    Private Sub tmrOnlineIndicator_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrOnlineIndicator.Elapsed
        ' Ticks that arrive after the timer was stopped, or while the window is closing, change
        ' nothing.
        If Not m_bWindowClosing And tmrOnlineIndicator.Enabled Then
            If m_iOnlineIndicatorPos < 10 Then
                m_iOnlineIndicatorPos += 1
            Else
                m_iOnlineIndicatorPos = 0
            End If
            Dim iPos As Integer = m_iOnlineIndicatorPos
            If m_iOnlineIndicatorPos > 5 Then
                iPos -= 5
                iPos = 5 - iPos
            End If
            picOnlineIndicator.Image = imgOnlineIndicator.Images(iPos)
            picOnlineIndicator.Visible = True
        End If
    End Sub


#Region "Event Handler for business object events"

    ''' <summary>
    ''' Clears the flag that RunScanStep set when it queued the FDT scan. It then continues with
    ''' whatever step OnExecutionFinished stored in m_enumScanState.
    ''' </summary>
    Private Sub m_oBusinessObject_OnFdtScanFinished() Handles m_oBusinessObject.OnFdtScanFinished
        m_bStarted = False
        Me.InvokeNextScanStep()
    End Sub

    ''' <summary>
    ''' A negative iPercent updates only the phase label, leaving the message and the bar as they
    ''' are. With bShow False and a non-negative iPercent, the progress display is put away and the
    ''' title is shown again. At exactly 100 the full bar is left visible for half a second first,
    ''' which blocks the calling thread for that time.
    ''' </summary>
    Private Sub m_oBusinessObject_OnProgress(ByVal sPhase As String, ByVal sMessage As String, ByVal iPercent As Integer, ByVal bShow As Boolean) Handles m_oBusinessObject.OnProgress
        lblAction.Text = sPhase
        If iPercent >= 0 Then lblProgressMessage.Text = sMessage
        If bShow Then
            pbProgress.Value = iPercent
            lblTitle.Visible = False
            lblAction.Visible = True
            lblProgressMessage.Visible = True
        ElseIf (iPercent >= 0) Then
            If iPercent = 100 Then
                pbProgress.Value = iPercent
                Thread.Sleep(500)
            End If
            pbProgress.Value = 0
            lblAction.Visible = False
            lblTitle.Visible = True
            lblProgressMessage.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' When the comm DTM has more than one channel, the channel itself is passed to getChannel.
    ''' With a single channel, the comm DTM is passed instead, so getChannel receives either object.
    ''' The result reaches UpdateChannel through ctrlScanAsync_OnExecutionFinished under the
    ''' ChannelUpdated state.
    ''' </summary>
    Private Sub m_oBusinessObject_OnChannelUpdated(ByRef oChannel As clsChannel, _
                                                   ByVal oCommDtm As clsCommDtm) Handles m_oBusinessObject.OnChannelUpdated
        Dim oParam(0) As Object
        Dim oDelegate As [Delegate]
        If oCommDtm.Channels.Count > 1 Then
            oParam(0) = oChannel
        Else
            oParam(0) = oCommDtm
        End If
        oDelegate = New delUpdateChannel(AddressOf getChannel)
        Me.ctrlScanAsync.StartAsyncMethod(oDelegate, oParam, enumAsyncUIExecutionStates.ChannelUpdated, "ctrlMainHartScan::OnChannelUpdated")
    End Sub
    ''' <summary>
    ''' Hides the progress labels that OnProgress may have left visible, then continues with the
    ''' stored successor step.
    ''' </summary>
    Private Sub m_oBusinessObject_OnOnlineScanFinished() Handles m_oBusinessObject.OnOnlineScanFinished
        lblAction.Visible = False
        lblProgressMessage.Visible = False
        Me.InvokeNextScanStep()
    End Sub
    ''' <summary>
    ''' The device goes through getDevice on ctrlScanAsync, and ctrlScanAsync_OnExecutionFinished
    ''' passes the result to UpdateDevice under the DeviceUpdated state.
    ''' </summary>
    Private Sub m_oBusinessObject_OnDeviceUpdated(ByRef oDevice As clsDevice) Handles m_oBusinessObject.OnDeviceUpdated
        Dim oParam(0) As clsDevice
        Dim oDelegate As [Delegate]
        oParam(0) = oDevice
        oDelegate = New delUpdateDevice(AddressOf getDevice)
        Me.ctrlScanAsync.StartAsyncMethod(oDelegate, oParam, enumAsyncUIExecutionStates.DeviceUpdated, "ctrlMainHartScan::OnDeviceUpdated")
    End Sub
    ''' <summary>
    ''' Reuses getCommDtmNode through the delAddCommDtm signature. The returned node is removed by
    ''' RemoveNode in ctrlScanAsync_OnExecutionFinished under the CommDtmDeleted state.
    ''' </summary>
    Private Sub m_oBusinessObject_OnCommDtmDeleted(ByRef oCommDtm As clsCommDtm) Handles m_oBusinessObject.OnCommDtmDeleted
        Dim oParam(0) As clsCommDtm
        Dim oDelegate As [Delegate]
        oParam(0) = oCommDtm
        oDelegate = New delAddCommDtm(AddressOf getCommDtmNode)
        Me.ctrlScanAsync.StartAsyncMethod(oDelegate, oParam, enumAsyncUIExecutionStates.CommDtmDeleted, "ctrlMainHartScan::OnCommDtmDeleted")
    End Sub

    ''' <summary>
    ''' Unlike the other tree changes, a deleted device is removed at once, on the thread that
    ''' raised the event, without passing through ctrlScanAsync.
    ''' </summary>
    Private Sub m_oBusinessObject_OnDeviceDeleted(ByRef oDevice As clsDevice) Handles m_oBusinessObject.OnDeviceDeleted
        Me.RemoveNode(oDevice)
    End Sub

    ''' <summary>
    ''' The removal is skipped when the comm DTM holds at most one channel and iNumChannels is 1.
    ''' This is the same single-channel case in which OnChannelUpdated passes the comm DTM instead
    ''' of the channel. Example: Count 1 with iNumChannels 1 exits, while Count 1 with iNumChannels
    ''' 2 removes the channel under the ChannelDeleted state.
    ''' </summary>
    Private Sub m_oBusinessObject_OnChannelDeleted(ByRef oChannel As clsChannel, ByVal oCommDtm As clsCommDtm, ByVal iNumChannels As Long) Handles m_oBusinessObject.OnChannelDeleted
        Dim oParam(0) As clsChannel
        Dim oDelegate As [Delegate]
        If oCommDtm.Channels.Count <= 1 Then
            If iNumChannels = 1 Then
                Exit Sub
            End If
        End If
        oParam(0) = oChannel
        oDelegate = New delDeleteChannel(AddressOf getChannel)
        Me.ctrlScanAsync.StartAsyncMethod(oDelegate, oParam, enumAsyncUIExecutionStates.ChannelDeleted, "ctrlMainHartScan::OnChannelDeleted")
    End Sub

    ''' <summary>
    ''' The comm DTM goes through getCommDtmNode, and AddCommDtmNode receives the result under the
    ''' CommDtmAdded state.
    ''' </summary>
    Private Sub m_oBusinessObject_OnCommDtmAdded(ByRef oCommDtm As clsCommDtm) Handles m_oBusinessObject.OnCommDtmAdded
        Dim oParam(0) As clsCommDtm
        Dim oDelegate As [Delegate]
        oParam(0) = oCommDtm
        oDelegate = New delAddCommDtm(AddressOf getCommDtmNode)
        ctrlScanAsync.StartAsyncMethod(oDelegate, oParam, enumAsyncUIExecutionStates.CommDtmAdded, "ctrlMainHartScan::OnCommDtmAdded")
    End Sub

    ''' <summary>
    ''' Uses the same getter as OnCommDtmAdded, typed as delUpdateCommDtm, and the result goes to
    ''' UpdateCommDtm.
    ''' </summary>
    Private Sub m_oBusinessObject_OnCommDtmUpdated(ByRef oCommDtm As clsCommDtm) Handles m_oBusinessObject.OnCommDtmUpdated
        Dim oParam(0) As clsCommDtm
        Dim oDelegate As [Delegate]
        oParam(0) = oCommDtm
        oDelegate = New delUpdateCommDtm(AddressOf getCommDtmNode)
        Me.ctrlScanAsync.StartAsyncMethod(oDelegate, oParam, enumAsyncUIExecutionStates.CommDtmUpdated, "ctrlMainHartScan::OnCommDtmUpdated")
    End Sub

    ''' <summary>
    ''' Like the other finish events, this only continues with the step that
    ''' ctrlScanAsync_OnExecutionFinished stored in m_enumScanState.
    ''' </summary>
    Private Sub m_oBusinessObject_OnComDtmsConnectionFinished() Handles m_oBusinessObject.OnComDtmsConnectionFinished
        Me.InvokeNextScanStep()
    End Sub

    ''' <summary>
    ''' Restores the idle UI: Apply and Start on, Stop off, and the indicator stopped and hidden.
    ''' DisableAllConfiguration(True) re-enables the options and reapplies UpdateDependencies before
    ''' the sequence moves on to its stored successor.
    ''' </summary>
    Private Sub m_oBusinessObject_OnScanFinished() Handles m_oBusinessObject.OnScanFinished
        btnApply.Enabled = True
        btnStart.Enabled = True
        btnStop.Enabled = False
        tmrOnlineIndicator.Stop()
        pnlWaiting.Hide()
        picOnlineIndicator.Visible = False
        Me.DisableAllConfiguration(True)
        Me.InvokeNextScanStep()
    End Sub

    ''' <summary>
    ''' The buttons and the indicator change only if the business object reports the scan as
    ''' started, but the sequence advances either way. Resetting the indicator position makes the
    ''' animation restart from its beginning.
    ''' </summary>
    Private Sub m_oBusinessObject_OnScanStarted() Handles m_oBusinessObject.OnScanStarted
        If m_oBusinessObject.IsScanStarted Then
            btnApply.Enabled = False
            btnStart.Enabled = False
            btnStop.Enabled = True
            Me.DisableAllConfiguration(False)
            m_iOnlineIndicatorPos = 0
            tmrOnlineIndicator.Start()
        End If
        Me.InvokeNextScanStep()
    End Sub

    Private Sub m_oBusinessObject_OnAddProjectFinished() Handles m_oBusinessObject.OnAddProjectFinished
        Me.InvokeNextScanStep()
    End Sub
    Private Sub m_oBusinessObject_OnAddProjectStarted() Handles m_oBusinessObject.OnAddProjectStarted

    End Sub

    ''' <summary>
    ''' Puts the stored options back into the controls; see LoadConfiguration for why the order
    ''' there matters.
    ''' </summary>
    Private Sub m_oBusinessObject_OnLoadConfiguration() Handles m_oBusinessObject.OnLoadConfiguration
        Me.LoadConfiguration()
    End Sub
    Private Sub m_oBusinessObject_OnDtmsConnectionFinished() Handles m_oBusinessObject.OnDtmsConnectionFinished
        Me.InvokeNextScanStep()
    End Sub

    Private Sub m_oBusinessObject_OnDtmsUploadFinished() Handles m_oBusinessObject.OnDtmsUploadFinished
        Me.InvokeNextScanStep()
    End Sub

    ''' <summary>
    ''' Unloads the hosting window only if one is set.
    ''' </summary>
    Private Sub m_oBusinessObject_OnAddinFinalizing() Handles m_oBusinessObject.OnAddinFinalizing
        If Not m_PWWindow Is Nothing Then
            m_PWWindow.Unload()
        End If
    End Sub
    ''' <summary>
    ''' Sets AddFound directly, the same successor that OnExecutionFinished assigns for
    ''' ApplyStarted. So the next step is AddFound whichever of the two runs first.
    ''' </summary>
    Private Sub m_oBusinessObject_OnApplyStarted() Handles m_oBusinessObject.OnApplyStarted
        If m_oBusinessObject.IsScanStarted Then
            btnApply.Enabled = False
            btnStart.Enabled = False
            btnStop.Enabled = True
            Me.DisableAllConfiguration(False)
        End If
        Me.m_enumScanState = ScanSteps.AddFound
        Me.InvokeNextScanStep()
    End Sub
    Private Sub m_oBusinessObject_OnProjectSaved() Handles m_oBusinessObject.OnProjectSaved
        Me.InvokeNextScanStep()
    End Sub

    ''' <summary>
    ''' A manual start runs the whole automatic sequence from Start.
    ''' </summary>
    Private Sub m_oBusinessObject_OnManualScanStarted() Handles m_oBusinessObject.OnManualScanStarted
        Me.StartScan()
    End Sub

    ''' <summary>
    ''' Enters the sequence at StartApply, which calls the business object's StartApply and then
    ''' continues with AddFound, skipping the scan steps.
    ''' </summary>
    Private Sub m_oBusinessObject_OnManualApplyStarted() Handles m_oBusinessObject.OnManualApplyStarted
        Me.m_enumScanState = ScanSteps.StartApply
        Me.InvokeNextScanStep()
    End Sub

    ''' <summary>
    ''' Control.Invoke blocks the raising thread until StartTimeOutTimer has run on m_Control's
    ''' thread. The finish and hide handlers below work the same way.
    ''' </summary>
    Private Sub m_oBusinessObject_OnTimeOutStarted() Handles m_oBusinessObject.OnTimeOutStarted
        Dim oDelegate As New delTimeOut(AddressOf StartTimeOutTimer)
        m_Control.Invoke(oDelegate)
    End Sub
    Private Sub m_oBusinessObject_OnTimeOutFinished() Handles m_oBusinessObject.OnTimeOutFinished
        Dim oDelegate As New delTimeOut(AddressOf StopTimeOutTimer)
        m_Control.Invoke(oDelegate)
    End Sub
    Private Sub m_oBusinessObject_OnTimeOutProgress() Handles m_oBusinessObject.OnTimeOutProgress
        ' Raised on the timeout timer's thread: the picture is changed on the control's thread.
        If m_Control.InvokeRequired Then
            m_Control.Invoke(New delTimeOut(AddressOf m_oBusinessObject_OnTimeOutProgress))
            Exit Sub
        End If
        ' Shows images 0 to 8 of imgTimeOut in turn, then stays on image 8 for any further ticks.
        picTimeOut.Image = imgTimeOut.Images(m_iTimeOutImagePos)
        If m_iTimeOutImagePos < 8 Then
            m_iTimeOutImagePos += 1
        End If
    End Sub
    Private Sub m_oBusinessObject_OnTimeOutHide() Handles m_oBusinessObject.OnTimeOutHide
        Dim oDelegate As New delTimeOut(AddressOf HideTimeOutTimer)
        m_Control.Invoke(oDelegate)
    End Sub
    Private Sub m_oBusinessObject_OnLanguageChanged() Handles m_oBusinessObject.OnLanguageChanged
        Me.SetLanguage()
        Me.SetHelp()
    End Sub

    ''' <summary>
    ''' Passes the message to AddLogMessage on m_Control's thread. Any exception from Invoke, for
    ''' instance when the control's handle no longer exists, is discarded so it does not return to
    ''' the business object.
    ''' </summary>
    Private Sub m_oBusinessObject_OnError(ByVal sMessage As String) Handles m_oBusinessObject.OnError
        Dim oDelegate As delAddLogMessage
        Dim oParams(0) As String
        oParams(0) = sMessage
        oDelegate = New delAddLogMessage(AddressOf AddLogMessage)
        Try
            m_Control.Invoke(oDelegate, oParams)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Restores the idle UI like OnScanFinished, but sets ScanCancel, for which RunScanStep queues
    ''' nothing.
    ''' </summary>
    Private Sub m_oBusinessObject_OnScanCancel() Handles m_oBusinessObject.OnScanCancel
        btnApply.Enabled = True
        btnStart.Enabled = True
        btnStop.Enabled = False
        tmrOnlineIndicator.Stop()
        pnlWaiting.Hide()
        picOnlineIndicator.Visible = False
        Me.DisableAllConfiguration(True)
        Me.m_enumScanState = ScanSteps.ScanCancel
        Me.InvokeNextScanStep()
    End Sub

#End Region

#Region "Form Event Handling"

    ''' <summary>
    ''' The comm DTMs are loaded before the optional automatic scan, which runs only when auto start
    ''' is configured and this is the first start. Group heights are sized in rows of checkbox
    ''' height plus 4 pixels. With a 17-pixel checkbox, 5.5 × 21 = 115.5, which CInt rounds to the
    ''' even 116; 4.5 × 21 = 94.5 gives 94, and 3.5 × 21 = 73.5 gives 74.
    ''' </summary>
    Private Sub ctrlMainHartScan_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        picTimeOut.Visible = False
        m_oBusinessObject.GetCommDTMs()
        If m_oBusinessObject.Config_AutoStartScan And m_oBusinessObject.FirstStart Then
            StartScan()
        End If
        grpCommDtm.Height = CInt(5.5 * (chkAutoScan.Height + 4))
        grpFoundDevices.Height = CInt(4.5 * (chkAddFound.Height + 4))
        grpProject.Height = CInt(3.5 * (chkSaveAs.Height + 4))
    End Sub

    ''' <summary>
    ''' Opening the log tab resets the error count and restores the plain tab title.
    ''' </summary>
    Private Sub tabLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabLog.Click
        m_iNumErrors = 0
        tabLog.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupLog)
    End Sub

#End Region
    ''' <summary>
    ''' Values that UpdateDependencies can overwrite are read into locals before any checkbox is
    ''' set. This is needed because a changed Checked raises CheckedChanged, which runs
    ''' UpdateDependencies. For example, checking chkAutoScan sets Config_AutoConnectBeforeScan to
    ''' True, and an unchecked chkConnectAfter resets Config_AutoUpload to False, before the stored
    ''' values are shown. The project name is saved for the same reason. Changed is cleared last
    ''' because UpdateDependencies always sets it.
    ''' </summary>
    Private Sub LoadConfiguration()
        Dim bAutoConnectBeforeScan As Boolean = m_oBusinessObject.Config_AutoConnectBeforeScan
        Dim bAutoCloseWindow As Boolean = m_oBusinessObject.Config_AutoCloseWindow
        Dim bAutoUpload As Boolean = m_oBusinessObject.Config_AutoUpload
        Dim bSaveAs As Boolean = m_oBusinessObject.Config_SaveAs
        Dim sProjectName As String = m_oBusinessObject.Config_ProjectName
        chkAutoScan.Checked = m_oBusinessObject.Config_AutoStartScan
        chkConnectAfter.Checked = m_oBusinessObject.Config_AutoConnectAfterScan
        chkAddFound.Checked = m_oBusinessObject.Config_AutoAddFound
        chkMinimize.Checked = m_oBusinessObject.Config_MinimizeWindow
        chkAdditionalScan.Checked = m_oBusinessObject.Config_AdditionalScan
        rtfXml.Text = m_oBusinessObject.Config_AdditionalScanXml
        chkConnectBefore.Checked = bAutoConnectBeforeScan
        chkCloseWindow.Checked = bAutoCloseWindow
        chkUpload.Checked = bAutoUpload
        chkSaveAs.Checked = bSaveAs
        txtProjectName.Text = sProjectName
        Me.UpdateDependencies()
        m_oBusinessObject.Changed = False
    End Sub
    ''' <summary>
    ''' Enforces the option rules and copies them to the business object. With auto scan on,
    ''' connect-before is forced to True and locked, and close-window and save-as become available.
    ''' With auto scan off, close-window and save-as are locked and forced to False. Upload is
    ''' available only with connect-after. The project name is written in either case, and the XML
    ''' buttons follow the additional-scan box.
    ''' </summary>
    Private Sub UpdateDependencies()
        If chkAutoScan.Checked Then
            chkCloseWindow.Enabled = True
            chkConnectBefore.Enabled = False
            chkSaveAs.Enabled = True
            m_oBusinessObject.Config_AutoConnectBeforeScan = True
            m_oBusinessObject.Config_AutoCloseWindow = chkCloseWindow.Checked
            m_oBusinessObject.Config_SaveAs = chkSaveAs.Checked
        Else
            chkCloseWindow.Enabled = False
            chkConnectBefore.Enabled = True
            chkSaveAs.Enabled = False
            m_oBusinessObject.Config_AutoConnectBeforeScan = chkConnectBefore.Checked
            m_oBusinessObject.Config_AutoCloseWindow = False
            m_oBusinessObject.Config_SaveAs = False
        End If

        If chkConnectAfter.Checked Then
            chkUpload.Enabled = True
            m_oBusinessObject.Config_AutoUpload = chkUpload.Checked
        Else
            chkUpload.Enabled = False
            m_oBusinessObject.Config_AutoUpload = False
        End If
        If chkSaveAs.Checked And chkSaveAs.Enabled Then
            btnSavePath.Enabled = True
            m_oBusinessObject.Config_ProjectName = txtProjectName.Text
        Else
            btnSavePath.Enabled = False
            m_oBusinessObject.Config_ProjectName = txtProjectName.Text
        End If
        If chkAdditionalScan.Checked And chkAdditionalScan.Enabled Then
            btnLoadXml.Enabled = True
            btnClearXml.Enabled = True
        Else
            btnLoadXml.Enabled = False
            btnClearXml.Enabled = False
        End If
        m_oBusinessObject.Changed = True
    End Sub
    Private Sub SaveRegistrySettings()

    End Sub

    ''' <summary>
    ''' True turns every option on and then lets UpdateDependencies lock the dependent ones again.
    ''' The order matters because UpdateDependencies reads chkSaveAs.Enabled and
    ''' chkAdditionalScan.Enabled. False locks all options, as is done while a scan runs.
    ''' </summary>
    Private Sub DisableAllConfiguration(ByVal bEnable As Boolean)
        chkAutoScan.Enabled = bEnable
        chkConnectAfter.Enabled = bEnable
        chkAddFound.Enabled = bEnable
        chkMinimize.Enabled = bEnable

        chkConnectBefore.Enabled = bEnable
        chkCloseWindow.Enabled = bEnable
        chkUpload.Enabled = bEnable
        chkSaveAs.Enabled = bEnable
        btnSavePath.Enabled = bEnable
        btnLoadXml.Enabled = bEnable
        btnClearXml.Enabled = bEnable
        chkAdditionalScan.Enabled = bEnable
        If bEnable Then
            Me.UpdateDependencies()
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens on the current name. On OK, the chosen path goes through UpdateDependencies
    ''' into Config_ProjectName.
    ''' </summary>
    Private Sub btnSavePath_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSavePath.Click
        dlgSaveFile.FileName = txtProjectName.Text
        If dlgSaveFile.ShowDialog() = DialogResult.OK Then
            txtProjectName.Text = dlgSaveFile.FileName
            Me.UpdateDependencies()
            SaveRegistrySettings()
        End If
    End Sub

    ''' <summary>
    ''' Stores the chosen file's path, not its contents, in Config_AdditionalScanXml and shows that
    ''' path in rtfXml.
    ''' </summary>
    Private Sub btnLoadXml_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLoadXml.Click
        dlgOpenXml.FileName = ""
        If dlgOpenXml.ShowDialog() = DialogResult.OK Then
            m_oBusinessObject.Config_AdditionalScanXml = dlgOpenXml.FileName
            rtfXml.Text = m_oBusinessObject.Config_AdditionalScanXml
            SaveRegistrySettings()
        End If
    End Sub

    Private Sub btnClearXml_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearXml.Click
        m_oBusinessObject.Config_AdditionalScanXml = ""
        rtfXml.Text = ""
        SaveRegistrySettings()
    End Sub

    ''' <summary>
    ''' Each option handler writes its checkbox to the matching Config_ property and reruns
    ''' UpdateDependencies, which may lock or force dependent options.
    ''' </summary>
    Private Sub chkAddFound_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddFound.CheckedChanged
        m_oBusinessObject.Config_AutoAddFound = chkAddFound.Checked
        Me.UpdateDependencies()
    End Sub

    Private Sub chkAutoScan_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoScan.CheckedChanged
        m_oBusinessObject.Config_AutoStartScan = chkAutoScan.Checked
        Me.UpdateDependencies()
    End Sub

    Private Sub chkCloseWindow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCloseWindow.CheckedChanged
        m_oBusinessObject.Config_AutoCloseWindow = chkCloseWindow.Checked
        Me.UpdateDependencies()
    End Sub

    Private Sub chkConnectAfter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectAfter.CheckedChanged
        m_oBusinessObject.Config_AutoConnectAfterScan = chkConnectAfter.Checked
        Me.UpdateDependencies()
    End Sub

    ''' <summary>
    ''' Start stays available unless connecting before the scan is off and the business object
    ''' reports no online comm DTMs. Example: clearing the box with no online comm DTM disables
    ''' Start, and checking it again enables Start.
    ''' </summary>
    Private Sub chkConnectBefore_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectBefore.CheckedChanged
        m_oBusinessObject.Config_AutoConnectBeforeScan = chkConnectBefore.Checked
        Me.UpdateDependencies()
        If Not m_oBusinessObject.Config_AutoConnectBeforeScan Then
            If m_oBusinessObject.NoOnlineCommDTMs Then
                btnStart.Enabled = False
            Else
                btnStart.Enabled = True
            End If
        Else
            btnStart.Enabled = True
        End If
    End Sub

    Private Sub chkUpload_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUpload.CheckedChanged
        m_oBusinessObject.Config_AutoUpload = chkUpload.Checked
        Me.UpdateDependencies()
    End Sub

    Private Sub chkMinimize_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMinimize.CheckedChanged
        m_oBusinessObject.Config_MinimizeWindow = chkMinimize.Checked
        Me.UpdateDependencies()
    End Sub

    Private Sub chkSaveAs_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveAs.CheckedChanged
        m_oBusinessObject.Config_SaveAs = chkSaveAs.Checked
        Me.UpdateDependencies()
    End Sub

    ''' <summary>
    ''' Unlike the checkbox handlers, this one tolerates m_oBusinessObject being Nothing.
    ''' </summary>
    Private Sub txtProjectName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProjectName.TextChanged
        If Not m_oBusinessObject Is Nothing Then
            m_oBusinessObject.Config_ProjectName = txtProjectName.Text
        End If
    End Sub

    Private Sub chkAdditionalScan_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdditionalScan.CheckedChanged
        m_oBusinessObject.Config_AdditionalScan = chkAdditionalScan.Checked
        Me.UpdateDependencies()
    End Sub

    Private Sub chkAddFound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddFound.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkAdditionalScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdditionalScan.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkCloseWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCloseWindow.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkAutoScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoScan.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkConnectAfter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectAfter.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkConnectBefore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectBefore.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMinimize.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveAs.Click
        SaveRegistrySettings()
    End Sub

    Private Sub chkUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUpload.Click
        SaveRegistrySettings()
    End Sub

    ''' <summary>
    ''' Resets the sequence to its first step, whatever state a previous run left behind.
    ''' </summary>
    Private Sub StartScan()
        m_enumScanState = ScanSteps.Start
        Me.InvokeNextScanStep()
    End Sub

    Private Sub StopScan()

    End Sub

    ''' <summary>
    ''' Continues the scan sequence at m_enumScanState. The step runs from ctrlScanAsync's queue,
    ''' after the step in progress has stored its successor in ctrlScanAsync_OnExecutionFinished:
    ''' business object events call this while the step that raised them is still running.
    ''' </summary>
    Private Sub InvokeNextScanStep()
        ctrlScanAsync.StartAsyncMethod(New delScanStartFinish(AddressOf RunScanStep), Nothing, Nothing, "ctrlMainHartScan::InvokeNextScanStep")
    End Sub

    ''' <summary>
    ''' Queues the business object call of the current step. Its state, on completion, selects the
    ''' following step; the call's finish event (OnComDtmsConnectionFinished, OnFdtScanFinished ...)
    ''' then invokes it. A cancel ends the sequence.
    ''' </summary>
    Private Sub RunScanStep()
        Dim oStep As delScanStep = Nothing
        Dim eState As enumAsyncUIExecutionStates
        Select Case m_enumScanState
            Case ScanSteps.Start
                ' StartScan gives no Boolean, so the lambda supplies True to fit delScanStep;
                ' StartApply and FinishScan are wrapped the same way.
                oStep = Function()
                            m_oBusinessObject.StartScan()
                            Return True
                        End Function
                eState = enumAsyncUIExecutionStates.ScanStarted
            Case ScanSteps.ConnectCommDTMs
                oStep = AddressOf m_oBusinessObject.StartConnectCommDTMs
                eState = enumAsyncUIExecutionStates.CommDTMsConnected
            Case ScanSteps.FDTScan
                ' Set before the FDT scan is queued, and cleared by OnFdtScanFinished.
                m_bStarted = True
                oStep = AddressOf m_oBusinessObject.StartFDTScan
                eState = enumAsyncUIExecutionStates.FDTScanStarted
            Case ScanSteps.OnlineScan
                oStep = AddressOf m_oBusinessObject.StartOnlineScan
                eState = enumAsyncUIExecutionStates.OnlineScanStarted
            Case ScanSteps.StartApply
                oStep = Function()
                            m_oBusinessObject.StartApply()
                            Return True
                        End Function
                eState = enumAsyncUIExecutionStates.ApplyStarted
            Case ScanSteps.AddFound
                oStep = AddressOf m_oBusinessObject.StartAddDtms
                eState = enumAsyncUIExecutionStates.FoundAdded
            Case ScanSteps.ConnectAdded
                oStep = AddressOf m_oBusinessObject.StartConnectFoundDevices
                eState = enumAsyncUIExecutionStates.AddedConnected
            Case ScanSteps.UploadAdded
                oStep = AddressOf m_oBusinessObject.StartUploadFoundDevices
                eState = enumAsyncUIExecutionStates.AddedUploaded
            Case ScanSteps.SaveProject
                oStep = AddressOf m_oBusinessObject.StartSave
                eState = enumAsyncUIExecutionStates.ProjectSaved
            Case ScanSteps.Finish
                oStep = Function()
                            m_oBusinessObject.FinishScan()
                            Return True
                        End Function
                eState = enumAsyncUIExecutionStates.ScanFinished
            Case ScanSteps.CloseWindow
                ' ctrlScanAsync_OnExecutionCompleted closes the window when so configured.
                oStep = Function() True
                eState = enumAsyncUIExecutionStates.CloseWindow
            Case ScanSteps.ScanCancel
                ' Steps still queued when the cancel came end here too; Start or Apply sets the
                ' state again.
        End Select
        If Not oStep Is Nothing Then
            ' The step name from ToString labels the queued call, for example
            ' ctrlMainHartScan::FDTScan.
            ctrlScanAsync.StartAsyncMethod(oStep, Nothing, eState, "ctrlMainHartScan::" & m_enumScanState.ToString())
        End If
    End Sub


    ''' <summary>
    ''' Runs after a queued call completes, and acts only for the CloseWindow step. The window is
    ''' unloaded only when auto close is configured and this is the first start.
    ''' </summary>
    Private Sub ctrlScanAsync_OnExecutionCompleted(ByVal oState As Object) Handles ctrlScanAsync.OnExecutionCompleted
        If oState = enumAsyncUIExecutionStates.CloseWindow Then
            If m_oBusinessObject.Config_AutoCloseWindow And m_oBusinessObject.FirstStart Then
                m_PWWindow.Unload()
            End If
        End If
    End Sub

    ''' <summary>
    ''' This handler does two jobs. Node states hand the getter's result to the matching tree
    ''' method. Step states store the successor that the next finish event's InvokeNextScanStep will
    ''' run. OnlineScanStarted goes straight to AddFound, so StartApply runs only on a manual apply.
    ''' CloseWindow wraps back to Start for the next scan.
    ''' </summary>
    Private Sub ctrlScanAsync_OnExecutionFinished(ByVal oResult As Object, ByVal oState As Object) Handles ctrlScanAsync.OnExecutionFinished
        Select Case oState
            Case enumAsyncUIExecutionStates.CommDtmAdded
                Me.AddCommDtmNode(oResult)
            Case enumAsyncUIExecutionStates.CommDtmUpdated
                Me.UpdateCommDtm(oResult)
            Case enumAsyncUIExecutionStates.CommDtmDeleted
                Me.RemoveNode(oResult)
            Case enumAsyncUIExecutionStates.ChannelDeleted
                Me.RemoveNode(oResult)
            Case enumAsyncUIExecutionStates.ChannelUpdated
                UpdateChannel(oResult)
            Case enumAsyncUIExecutionStates.DeviceUpdated
                Me.UpdateDevice(oResult)
            Case enumAsyncUIExecutionStates.ScanStarted
                m_enumScanState = ScanSteps.ConnectCommDTMs
            Case enumAsyncUIExecutionStates.CommDTMsConnected
                m_enumScanState = ScanSteps.FDTScan
            Case enumAsyncUIExecutionStates.FDTScanStarted
                m_enumScanState = ScanSteps.OnlineScan
            Case enumAsyncUIExecutionStates.OnlineScanStarted
                m_enumScanState = ScanSteps.AddFound
            Case enumAsyncUIExecutionStates.ApplyStarted
                m_enumScanState = ScanSteps.AddFound
            Case enumAsyncUIExecutionStates.FoundAdded
                m_enumScanState = ScanSteps.ConnectAdded
            Case enumAsyncUIExecutionStates.AddedConnected
                m_enumScanState = ScanSteps.UploadAdded
            Case enumAsyncUIExecutionStates.AddedUploaded
                m_enumScanState = ScanSteps.SaveProject
            Case enumAsyncUIExecutionStates.ProjectSaved
                m_enumScanState = ScanSteps.Finish
            Case enumAsyncUIExecutionStates.ScanFinished
                m_enumScanState = ScanSteps.CloseWindow
            Case enumAsyncUIExecutionStates.CloseWindow
                m_enumScanState = ScanSteps.Start
        End Select
    End Sub
#End Region

End Class
