' Wraps a DTM for two jobs: scanning one of its channels for attached devices, and reading one
' device's data online. A scan starts in StartScanChannel, which records the channel and an invoke
' id. The DTM's OnScanResponse callback is matched against that id, its XML is parsed into
' clsDevice objects, and the result is passed on through IDtmEvents_OnScanResponse. An online read
' is a state machine over m_enumOnlineState: GetOnlineDevicesData sets the first state, and each
' communication-layer callback moves it on. Every step goes through StartStateMachine, so the
' asynchronizer's finish event calls OnlineStateMachine for the next request or reports the
' outcome through OnOnlineGetData; without an asynchronizer set through Asyncronizer, the read
' never begins.
Option Strict Off
Option Explicit On

Imports PWID

Public Class clsFDT12
    Inherits clsPWBase
    Implements Jigfdt.Fdt100.IDtmEvents

    ''' <summary>
    ''' Fixed invoke id sent with every connect, transaction and disconnect request of the online
    ''' read. The handlers here never compare it; they rely on m_bOnlineStarted and the current
    ''' state instead.
    ''' </summary>
    Private Const cstrOnlineInvokeId As String = "99CFF69E-2B8B-4b5b-81E7-6CDF8D2FF5CE"

    Event OnError(ByVal enumError As clsLanguageMessages.enumErrorMessages)
    Event ScanStarted()
    Event OnOnlineScanStopped()
    Event OnScanStopped()

    ''' <summary>
    ''' Raised once when an online read ends. It carries False and Nothing after an error finish,
    ''' and True with the filled-in device after a normal or canceled finish.
    ''' </summary>
    Event OnOnlineGetData(ByVal bResult As Boolean, ByVal oDevice As clsDevice)

    ''' <summary>
    ''' Signature of the no-op method that StartStateMachine runs through the asynchronizer only to
    ''' get its finish event.
    ''' </summary>
    Delegate Sub delDummy()

    Private m_oDtm As Jigfdt.Fdt100.IDtm

#Region "IDtmEvents"
    ''' <summary>
    ''' Raised with the scan results. The collection is Nothing if parsing the response threw;
    ''' otherwise it holds one clsDevice per device element, keyed by that device's new Id.
    ''' </summary>
    Event IDtmEvents_OnScanResponse(ByVal sCommDtmId As String, ByVal sChannelIndex As String, ByVal colDevices As Collection)
    Event IDtmEvents_OnProgress(ByVal title As String, ByVal percent As Short, ByVal show As Boolean)
#End Region

    ''' <summary>
    ''' Device and channel of the online read in progress. GetOnlineDevicesData sets them, and
    ''' OnlineStateMachine and the comm-layer handlers use them.
    ''' </summary>
    Dim m_oCurrentDevice As clsDevice
    Dim m_oCurrentChannel As clsChannel
    ''' <summary>
    ''' True from StartScanChannel until the scan response is handled or StopScanChannel runs; it
    ''' gates OnProgress and OnScanResponse.
    ''' </summary>
    Dim m_bStarted As Boolean
    ''' <summary>
    ''' Set by StopFdtScan so that OnScanResponse still handles the DTM's reply to a cancel after
    ''' StopScanChannel has cleared m_bStarted. A hard reset clears it.
    ''' </summary>
    Dim m_bManualCancel As Boolean
    ''' <summary>
    ''' True while an online read runs. Every online handler returns at once while it is False, so
    ''' StopGetOnlineData silences later callbacks.
    ''' </summary>
    Dim m_bOnlineStarted As Boolean
    Dim m_enumOnlineState As enumOnlineStates
    ''' <summary>
    ''' Handed by GetOnlineDevicesData to GetAdditionalCommands and ExtractSubDeviceType during the
    ''' second transaction.
    ''' </summary>
    Dim m_sAdditionalXml As String
    Dim m_bAdditionalScan As Boolean

    ''' <summary>
    ''' Invoke id of the pending scan: the channel Id with its braces removed. OnScanResponse drops
    ''' replies that carry another id, and the field is cleared after each handled reply.
    ''' </summary>
    Dim m_sCurrentCommunicationDtmId As String = ""
    ''' <summary>
    ''' Comm DTM id and channel number captured at scan start, handed back with the response, then
    ''' reset to empty.
    ''' </summary>
    Dim m_sCommDtmId As String
    Dim m_sChannelIndex As String

#Region "IDtmEvents"
    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements Jigfdt.Fdt100.IDtmEvents.OnApplicationClosed

    End Sub

    Public Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String) Implements Jigfdt.Fdt100.IDtmEvents.OnChannelFunctionChanged
    End Sub

    Public Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnDownloadFinished
    End Sub

    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements Jigfdt.Fdt100.IDtmEvents.OnErrorMessage
    End Sub

    Public Sub OnFunctionChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnFunctionChanged
    End Sub

    Public Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnInvokedFunctionFinished
    End Sub

    Public Sub OnNavigation(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnNavigation
    End Sub

    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnOnlineStateChanged
    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements Jigfdt.Fdt100.IDtmEvents.OnParameterChanged
    End Sub

    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToRelease
    End Sub

    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToReleaseCommunication
    End Sub

    Public Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPrint
    End Sub

    ''' <summary>
    ''' Progress is passed on only while a scan is running; the systemTag is dropped.
    ''' </summary>
    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnProgress
        If Not m_bStarted Then Exit Sub
        RaiseEvent IDtmEvents_OnProgress(title, percent, show)
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the lookup fails, so a missing attribute leaves
    ''' that one device field empty without aborting the parse.
    ''' </summary>
    Private Function GetAttribute(ByRef oXml As clsXml, ByRef oElement As Xml.XmlElement, ByVal sAttr As String) As String
        Dim sResult As String
        Try
            sResult = oXml.GetInformationByElement(oElement, sAttr)
        Catch ex As Exception

        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Handles the DTM's scan reply. For example, two device elements give a collection of two
    ''' clsDevice objects, each keyed by a fresh GUID. If parsing throws, the collection becomes
    ''' Nothing. Either way the scan fields are reset before the event is raised, so a handler can
    ''' start the next scan right away.
    ''' </summary>
    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmEvents.OnScanResponse
        Dim oXml As New clsXml
        Dim coll As New Collection
        Dim bResult As Boolean
        bResult = True

        ' Skipped only when neither a scan is running nor a cancel was requested.
        If Not m_bStarted And Not m_bManualCancel Then Exit Sub

        ' Replies for another invoke id are ignored, and so are replies that arrive after the
        ' stored id was cleared.
        If Not m_sCurrentCommunicationDtmId = invokeId Then Exit Sub
        Dim sCommDtmId As String
        Dim sChannelIndex As String

        Try

            PWBOLog.Add(Me, PACTwareEnumLogTyp.ID_LOG_COM, "FDT_SCAN_RESPONSE: " & response & vbCrLf)

            oXml.InnerXml = response

            Dim oNode As Xml.XmlElement

            ' Walks sibling elements starting from the first device element; the loop ends when
            ' GetNextElement returns Nothing.
            oNode = oXml.GetFirstElement("fdthartdevice:HARTDevice")
            Dim lLoop As Long = 0
            While Not oNode Is Nothing
                Dim oDevice As New clsDevice
                If Not oDevice Is Nothing Then
                    oDevice.FdtScan_ShortAddress = GetAttribute(oXml, oNode, "fdthart:shortAddress")
                    oDevice.FdtScan_Tag = GetAttribute(oXml, oNode, "fdt:tag")
                    oDevice.FdtScan_DeviceType = GetAttribute(oXml, oNode, "fdthart:deviceTypeId")
                    oDevice.FdtScan_ManufacturerId = GetAttribute(oXml, oNode, "fdthart:manufacturerId")
                    oDevice.FdtScan_SubDeviceType = GetAttribute(oXml, oNode, "fdthart:subDeviceType")
                Else
                    bResult = False
                End If
                ' If assigning the Id or adding to the collection fails, for example on a
                ' duplicate key, the result is marked failed but the loop goes on.
                Try
                    oDevice.Id = GetGuid()
                    coll.Add(oDevice, oDevice.Id)
                Catch ex As Exception
                    bResult = False
                End Try
                lLoop = lLoop + 1
                oNode = oXml.GetNextElement(oNode)
            End While

        Catch ex As Exception
            PWBOError.Add(Me, ex.Message)
            ex = Nothing
            coll = Nothing
            bResult = False
        End Try

        ' Copied to locals so the fields can be cleared before the event is raised.
        sCommDtmId = m_sCommDtmId
        sChannelIndex = m_sChannelIndex

        m_sCommDtmId = ""
        m_sChannelIndex = ""
        m_bStarted = False
        m_sCurrentCommunicationDtmId = ""

        RaiseEvent IDtmEvents_OnScanResponse(sCommDtmId, sChannelIndex, coll)

    End Sub

    Public Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnUploadFinished
    End Sub
#End Region

#Region "Events AsynchronizerLibrary"

    Private WithEvents m_oAsynchronizer As AsynchronizerLibrary.ctrlAsynchronizer

    ''' <summary>
    ''' Runs after each queued no-op completes. A terminal state ends the read and raises
    ''' OnOnlineGetData; any other state hands over to OnlineStateMachine for the next step.
    ''' </summary>
    Private Sub m_oAsynchronizer_OnExecutionFinished(ByVal oResult As Object, ByVal oState As Object) Handles m_oAsynchronizer.OnExecutionFinished
        If Not m_bOnlineStarted Then
            Exit Sub
        End If
        If m_enumOnlineState = enumOnlineStates.ErrorFinished Then
            m_bOnlineStarted = False
            RaiseEvent OnOnlineGetData(False, Nothing)
        ElseIf m_enumOnlineState = enumOnlineStates.Finished Or m_enumOnlineState = enumOnlineStates.Canceled Then
            m_bOnlineStarted = False
            RaiseEvent OnOnlineGetData(True, m_oCurrentDevice)
        End If
        ' Terminal states stop here, so the machine is not driven again after the result has been
        ' reported.
        If Not (m_enumOnlineState = enumOnlineStates.Canceled _
            Or m_enumOnlineState = enumOnlineStates.Finished _
            Or m_enumOnlineState = enumOnlineStates.ErrorFinished) _
        Then
            OnlineStateMachine()
        End If
    End Sub

    Private Sub m_oAsynchronizer_OnError(ByVal oMsg As String) Handles m_oAsynchronizer.OnError
        RaiseEvent OnError(clsLanguageMessages.enumErrorMessages.InternalError)
    End Sub
#End Region

#Region "CommLayer-Events"
    WithEvents m_oFdtCommLayer As clsFdtCommunicationLayer
#End Region

    ''' <summary>
    ''' A value that cannot be cast to the DTM interface leaves the property Nothing rather than
    ''' throwing.
    ''' </summary>
    Public Property Dtm() As Object
        Get
            Return m_oDtm
        End Get
        Set(ByVal Value As Object)
            m_oDtm = Nothing
            Try
                m_oDtm = CType(Value, Jigfdt.Fdt100.IDtm)
            Catch
            End Try
        End Set
    End Property

    WriteOnly Property AdditionalScan() As Boolean
        Set(ByVal Value As Boolean)
            m_bAdditionalScan = Value
        End Set
    End Property

    WriteOnly Property Asyncronizer() As AsynchronizerLibrary.ctrlAsynchronizer
        Set(ByVal Value As AsynchronizerLibrary.ctrlAsynchronizer)
            m_oAsynchronizer = Value
        End Set
    End Property

    ''' <summary>
    ''' The HART channels of the DTM set in Dtm, numbered from 0 in the DTM's order and keyed by that
    ''' number as text, the key UpdateCommDtm and the scan response look them up by. Channels
    ''' without HART are left out; a DTM without channels gives an empty collection.
    ''' </summary>
    Function GetChannels() As Collection
        Dim colChannels As New Collection
        ' Item is reached late-bound: the interop's channel collection declares Count only.
        Dim oFdtChannels As Object
        Dim oChannel As clsChannel
        Dim i As Integer
        ' Any failure ends the loop, and the channels collected so far are returned.
        Try
            oFdtChannels = CType(m_oDtm, Jigfdt.Fdt100.IDtmChannel).GetChannels()
            For i = 1 To oFdtChannels.Count
                oChannel = GetChannelInfo(oFdtChannels.Item(i))
                If Not oChannel Is Nothing Then
                    ' Overwrites the per-protocol Number that GetChannelInfo assigned.
                    oChannel.Number = colChannels.Count
                    colChannels.Add(oChannel, CStr(colChannels.Count))
                End If
            Next
        Catch ex As Exception
        End Try
        Return colChannels
    End Function

    ''' <summary>
    ''' Builds a clsChannel only when GetSupportedProtocols finds a matching bus category. Otherwise
    ''' it returns Nothing, which GetChannels uses to skip the channel.
    ''' </summary>
    Function GetChannelInfo(ByRef oFdtChannel As Jigfdt.Fdt100.IFdtChannel) As clsChannel
        Dim sProtocol As String
        Dim colProtocols As Collection
        Dim oChannel As clsChannel = Nothing

        colProtocols = GetSupportedProtocols(oFdtChannel)

        Dim lIndex As Integer
        Dim sChannelName As String

        Try
            lIndex = 0
            If colProtocols.Count > 0 Then
                oChannel = New clsChannel
                For Each sProtocol In colProtocols
                    Dim lPos As Integer
                    Try
                        sChannelName = oFdtChannel.GetChannelPath
                        If Not sChannelName Is Nothing Then
                            ' Drops everything up to and including the first slash, so a path
                            ' "Dev/Ch1" gives "Ch1". With no slash, IndexOf gives -1, Remove(0, 0)
                            ' runs and the whole path is kept.
                            lPos = sChannelName.IndexOf("/")
                            sChannelName = sChannelName.Remove(0, lPos + 1)
                            oChannel.Name = sChannelName
                            ' A new GUID per channel; StartScanChannel strips its braces to form
                            ' the scan invoke id.
                            oChannel.Id = GetGuid()
                        End If

                        oChannel.Number = lIndex
                        oChannel.oChannel = oFdtChannel

                        lIndex = lIndex + 1
                    Catch
                    End Try
                Next
            End If
        Catch ex As Exception

        End Try

        Return oChannel
    End Function

    ''' <summary>
    ''' Reads the channel's supported-protocol XML and keeps only bus categories equal to the one
    ''' fixed identifier that IsHartDtm also looks for, each keyed by the identifier itself.
    ''' </summary>
    Function GetSupportedProtocols(ByRef oFdtChannel As Jigfdt.Fdt100.IFdtChannel) As Collection
        Dim colSupportedProtocols As New Collection
        Dim oFdtCommunication As Jigfdt.Fdt100.IFdtCommunication
        Dim sSupportedProtocols As String
        Dim oNode As Xml.XmlElement
        Try

            ' If the channel lacks the communication interface, the failed cast is swallowed and
            ' the protocol string stays Nothing.
            oFdtCommunication = oFdtChannel
        Catch ex As Exception

        End Try
        If Not oFdtCommunication Is Nothing Then
            sSupportedProtocols = oFdtCommunication.GetSupportedProtocols
        End If

        Dim oXml As New clsXml
        oXml.InnerXml = sSupportedProtocols
        oNode = oXml.GetFirstElement("fdt:BusCategories/fdt:BusCategory")
        Dim sBusCategory As String
        While Not oNode Is Nothing
            sBusCategory = oXml.GetInformationByElement(oNode, "busCategory")
            If sBusCategory = "036D1498-387B-11D4-86E1-00E0987270B9" Then
                colSupportedProtocols.Add(sBusCategory, sBusCategory)
            End If
            oNode = oXml.GetNextElement(oNode)
        End While

        Return colSupportedProtocols

    End Function

    ''' <summary>
    ''' Starts a scan on one channel; the result arrives later in OnScanResponse. The state is
    ''' recorded before ScanRequest because the reply is matched against
    ''' m_sCurrentCommunicationDtmId. The channel number is stored as text, so 2 becomes "2". If the
    ''' request throws, the exception text is shown in a message box and False is returned.
    ''' </summary>
    Function StartScanChannel(ByVal sCommDtmId As String, ByRef oChannel As clsChannel)
        Dim oFdtChanelSub As Jigfdt.Fdt100.IFdtChannelSubTopology = CType(oChannel.oChannel, Jigfdt.Fdt100.IFdtChannelSubTopology)
        Dim bResult As Boolean
        Try
            m_bStarted = True
            m_bManualCancel = False
            m_sChannelIndex = oChannel.Number
            m_sCommDtmId = sCommDtmId

            m_sCurrentCommunicationDtmId = oChannel.Id
            m_sCurrentCommunicationDtmId = m_sCurrentCommunicationDtmId.Replace("{", "")
            m_sCurrentCommunicationDtmId = m_sCurrentCommunicationDtmId.Replace("}", "")


            bResult = oFdtChanelSub.ScanRequest(m_sCurrentCommunicationDtmId)
            If bResult Then
                RaiseEvent ScanStarted()
            End If
        Catch ex As Exception
            PWPOUiKernel.ShowMessageBox(PWAddin, ex.Message, "", PACTwareEnumMessageTypes.ID_MSG_CRITICAL)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' bEvents decides whether OnScanStopped is raised, and only if a scan was running. bHardReset
    ''' also forgets the pending invoke id and the cancel flag, so a late reply is then dropped.
    ''' </summary>
    Sub StopScanChannel(ByVal bEvents As Boolean, ByVal bHardReset As Boolean)
        If bHardReset Then
            m_sCurrentCommunicationDtmId = ""
            m_bManualCancel = False
        End If
        If m_bStarted And bEvents Then
            RaiseEvent OnScanStopped()
        End If

        m_bStarted = False
    End Sub

    ''' <summary>
    ''' Does nothing unless a scan is running. m_bManualCancel is set before the cancel parameter is
    ''' written, so the DTM's reply still reaches OnScanResponse.
    ''' </summary>
    Sub StopFdtScan(ByRef oDtm As Jigfdt.Fdt100.IDtm)
        If m_bStarted Then
            Try
                Dim oParam As Jigfdt.Fdt100.IDtmParameter = CType(oDtm, Jigfdt.Fdt100.IDtmParameter)
                m_bManualCancel = True
                oParam.SetParameters("FDT/ScanCancel", "")
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Queues the no-op CallBackDummy only so that OnExecutionFinished fires. Returns False when no
    ''' asynchronizer is set, and then the online read does not advance.
    ''' </summary>
    Private Function StartStateMachine() As Boolean
        Dim oResult As Object = False, delMethod As [Delegate]
        delMethod = New delDummy(AddressOf CallBackDummy)
        If Not m_oAsynchronizer Is Nothing Then
            oResult = m_oAsynchronizer.StartAsyncMethod(delMethod, Nothing, Nothing, "FDT12::StartStateMaschine")
        End If
        Return CType(oResult, Boolean)
    End Function

    Private Sub CallBackDummy()
    End Sub

    ''' <summary>
    ''' Moves to the matching waiting state before each request, so the callback handlers, which
    ''' check for that state, accept the reply. A failed request jumps to a failure state and queues
    ''' another step. Usual run: Disconnected, Connecting, Connected, TransationStarted,
    ''' TransactionFinished, SpecialTransationStarted (or straight to SpecialTransactionFinished),
    ''' Disconnecting, Finished.
    ''' </summary>
    Private Sub OnlineStateMachine()
        Dim sFunction As String
        Dim sTransParam As String
        Dim oDevice As clsDevice = m_oCurrentDevice
        Dim oChannel As clsChannel = m_oCurrentChannel
        Select Case m_enumOnlineState
            Case enumOnlineStates.Disconnected
                m_enumOnlineState = enumOnlineStates.Connecting
                If Not m_oFdtCommLayer.ConnectRequest(cstrOnlineInvokeId, oDevice.FdtScan_ShortAddress, oChannel.oChannel) Then
                    m_enumOnlineState = enumOnlineStates.ConnectFailed
                    StartStateMachine()
                End If
            Case enumOnlineStates.Connected
                m_enumOnlineState = enumOnlineStates.TransationStarted
                ' The first transaction sends function "0" with no parameters;
                ' OnTransactionFinished parses its reply with ExtractCommandZeroData.
                If Not m_oFdtCommLayer.TransactionRequest(cstrOnlineInvokeId, oChannel.oChannel, oDevice.CommunicationReference, "0", "") Then
                    m_enumOnlineState = enumOnlineStates.TransactFailed
                    StartStateMachine()
                End If
            Case enumOnlineStates.TransactionFinished
                m_enumOnlineState = enumOnlineStates.SpecialTransationStarted
                ' And evaluates both sides, so GetAdditionalCommands is called even when
                ' AdditionalScan is False. The second transaction runs only when both sides are
                ' True; otherwise the step skips straight to disconnecting.
                If m_bAdditionalScan And m_oFdtCommLayer.GetAdditionalCommands(m_sAdditionalXml, oDevice, sFunction, sTransParam) Then
                    If Not m_oFdtCommLayer.TransactionRequest(cstrOnlineInvokeId, oChannel.oChannel, oDevice.CommunicationReference, sFunction, sTransParam) Then
                        m_enumOnlineState = enumOnlineStates.TransactFailed
                        StartStateMachine()
                    End If
                Else
                    m_enumOnlineState = enumOnlineStates.SpecialTransactionFinished
                    StartStateMachine()
                End If
            Case enumOnlineStates.SpecialTransactionFinished
                m_enumOnlineState = enumOnlineStates.Disconnecting
                If Not m_oFdtCommLayer.DisconnectRequest(cstrOnlineInvokeId, oDevice.CommunicationReference, oChannel.oChannel) Then
                    m_enumOnlineState = enumOnlineStates.DisconnectFailed
                    StartStateMachine()
                End If
            ' A failed transaction still disconnects, and OnDisconnected then sets Finished, so
            ' the read ends with OnOnlineGetData True after OnError(ErrorTransaction) has already
            ' been raised.
            Case enumOnlineStates.TransactFailed
                m_enumOnlineState = enumOnlineStates.Disconnecting
                If Not m_oFdtCommLayer.DisconnectRequest(cstrOnlineInvokeId, oDevice.CommunicationReference, oChannel.oChannel) Then
                    m_enumOnlineState = enumOnlineStates.DisconnectFailed
                    StartStateMachine()
                End If
            ' Failed connects and disconnects both end in ErrorFinished, which OnExecutionFinished
            ' reports as False.
            Case enumOnlineStates.ConnectFailed
                m_enumOnlineState = enumOnlineStates.ErrorFinished
                StartStateMachine()
            Case enumOnlineStates.DisconnectFailed
                m_enumOnlineState = enumOnlineStates.ErrorFinished
                StartStateMachine()
        End Select
        oDevice = Nothing
        oChannel = Nothing
    End Sub

    ''' <summary>
    ''' Starts an online read of one device on one channel and returns at once; the result comes
    ''' through OnOnlineGetData. The return value says whether the first step was queued.
    ''' </summary>
    Function GetOnlineDevicesData(ByVal oChannel As clsChannel, ByVal oDevice As clsDevice, ByRef sAdditionalXml As String) As Boolean
        Dim bResult As Boolean = False
        m_enumOnlineState = enumOnlineStates.Disconnected
        m_oCurrentChannel = oChannel
        m_oCurrentDevice = oDevice
        m_sAdditionalXml = sAdditionalXml

        bResult = StartStateMachine()

        ' Set after queuing; each online handler ignores events while it is False.
        m_bOnlineStarted = True

        Return bResult
    End Function

    ''' <summary>
    ''' Only clears the flag, so later comm-layer and asynchronizer events are ignored and
    ''' OnOnlineGetData is not raised; no disconnect is sent.
    ''' </summary>
    Sub StopGetOnlineData(ByVal bEvents As Boolean)
        If m_bOnlineStarted And bEvents Then
            RaiseEvent OnOnlineScanStopped()
        End If
        m_bOnlineStarted = False
    End Sub

    ''' <summary>
    ''' The communication reference is stored even on failure. A success that arrives outside the
    ''' Connecting state counts as a failure: it raises OnError and ends through ConnectFailed and
    ''' then ErrorFinished.
    ''' </summary>
    Private Sub m_oFdtCommLayer_OnConnected(ByVal sInvokeId As String, ByVal sCommunicationReference As String, ByVal bSuccess As Boolean) Handles m_oFdtCommLayer.OnConnected
        If Not m_bOnlineStarted Then
            Exit Sub
        End If
        m_oCurrentDevice.CommunicationReference = sCommunicationReference
        If bSuccess Then
            If m_enumOnlineState = enumOnlineStates.Connecting Then
                m_enumOnlineState = enumOnlineStates.Connected
            Else
                bSuccess = False
            End If
        End If
        If Not bSuccess Then
            m_enumOnlineState = enumOnlineStates.ConnectFailed
            RaiseEvent OnError(clsLanguageMessages.enumErrorMessages.ErrorConnection)
        End If
        StartStateMachine()
    End Sub

    ''' <summary>
    ''' A disconnect outside the Disconnecting state is treated as an error, leading to
    ''' DisconnectFailed and then ErrorFinished.
    ''' </summary>
    Private Sub m_oFdtCommLayer_OnDisconnected(ByVal sInvokeId As String) Handles m_oFdtCommLayer.OnDisconnected
        If Not m_bOnlineStarted Then
            Exit Sub
        End If
        If m_enumOnlineState = enumOnlineStates.Disconnecting Then
            m_enumOnlineState = enumOnlineStates.Finished
        Else
            m_enumOnlineState = enumOnlineStates.DisconnectFailed
            RaiseEvent OnError(clsLanguageMessages.enumErrorMessages.ErrorDisconnection)
        End If
        StartStateMachine()
    End Sub

    ''' <summary>
    ''' Only one of the inner branches runs per call, because the first rewrites the state before
    ''' the second checks it. Empty data, a failed command-zero parse or an unexpected state all
    ''' become TransactFailed with OnError.
    ''' </summary>
    Private Sub m_oFdtCommLayer_OnTransactionFinished(ByVal sInvokeId As String, ByVal sOnlineData As String) Handles m_oFdtCommLayer.OnTransactionFinished
        Dim bResult As Boolean
        If Not m_bOnlineStarted Then
            Exit Sub
        End If
        bResult = False

        If m_enumOnlineState = enumOnlineStates.TransationStarted Or m_enumOnlineState = enumOnlineStates.SpecialTransationStarted Then
            If m_enumOnlineState = enumOnlineStates.TransationStarted Then
                If sOnlineData <> "" Then
                    If m_oFdtCommLayer.ExtractCommandZeroData(sOnlineData, m_oCurrentDevice) Then
                        bResult = True
                    End If
                End If
                m_enumOnlineState = enumOnlineStates.TransactionFinished
            End If
            If m_enumOnlineState = enumOnlineStates.SpecialTransationStarted Then
                If sOnlineData <> "" Then
                    ' The second reply counts as success whenever it is non-empty.
                    m_oFdtCommLayer.ExtractSubDeviceType(sOnlineData, m_oCurrentDevice, m_sAdditionalXml)
                    bResult = True
                End If
                m_enumOnlineState = enumOnlineStates.SpecialTransactionFinished
            End If
        End If

        If Not bResult Then
            m_enumOnlineState = enumOnlineStates.TransactFailed
            RaiseEvent OnError(clsLanguageMessages.enumErrorMessages.ErrorTransaction)
        End If

        StartStateMachine()
    End Sub

    ''' <summary>
    ''' True when the stored protocol list contains the fixed bus category identifier. A Nothing
    ''' ProtocolId throws, and the result is False.
    ''' </summary>
    Function IsHartDtm(ByRef oDtmInfo As clsDtm) As Boolean
        Try
            If oDtmInfo.ProtocolId.IndexOf("036D1498-387B-11D4-86E1-00E0987270B9") >= 0 Then
                IsHartDtm = True
            Else
                IsHartDtm = False
            End If
        Catch
            IsHartDtm = False
        End Try
    End Function

    ''' <summary>
    ''' Parses the DTM info XML into oDtmInfo, appending each bus category id plus ";" to
    ''' ProtocolId, so two categories A and B add "A;B;" to what is already there. A device DTM
    ''' (bCommDtm False) counts only "required" entries, and a communication DTM counts only
    ''' "supported" ones. A category with no communication-type entry is appended either way.
    ''' Returns True only if the whole parse completes.
    ''' </summary>
    Public Function GetDtmInformation(ByRef oDtmInfo As clsDtm, ByVal bCommDtm As Boolean) As Boolean
        Dim oNode As Xml.XmlElement, oNode2 As Xml.XmlElement
        Dim oXml As New clsXml
        Dim sName As String
        Try
            oXml.LoadXml(oDtmInfo.FdtDtmInfo)

            oNode = oXml.GetFirstElement("fdt:BusCategories/fdt:BusCategory")
            While Not oNode Is Nothing
                Try
                    sName = oNode.GetAttribute("busCategory")
                    oNode2 = oXml.GetFirstElement("fdt:CommunicationTypeEntry", oNode)
                    If Not oNode2 Is Nothing Then
                        If Not bCommDtm Then
                            If oNode2.GetAttribute("communicationType") = "required" Then
                                oDtmInfo.ProtocolId = oDtmInfo.ProtocolId + sName + ";"
                            End If
                        Else
                            If oNode2.GetAttribute("communicationType") = "supported" Then
                                oDtmInfo.ProtocolId = oDtmInfo.ProtocolId + sName + ";"
                            End If
                        End If
                    Else
                        oDtmInfo.ProtocolId = oDtmInfo.ProtocolId + sName + ";"
                    End If
                    oNode = oXml.GetNextElement(oNode)
                Catch
                End Try
            End While

            oNode = oXml.GetFirstElement("fdt:VersionInformation")
            If Not oNode Is Nothing Then
                oDtmInfo.Version = oNode.GetAttribute("version")
                oDtmInfo.Vendor = oNode.GetAttribute("vendor")
                oDtmInfo.Name = oNode.GetAttribute("name")
                ' FullName takes the plain name.
                oDtmInfo.FullName = oDtmInfo.Name
            End If

            oNode = oXml.GetFirstElement("")
            If Not oNode Is Nothing Then
                oDtmInfo.DeviceType = oXml.GetInformationByElement(oNode, "deviceTypeId")
                oDtmInfo.SubDeviceType = oXml.GetInformationByElement(oNode, "subDeviceType")
                oDtmInfo.ManufacturerId = oXml.GetInformationByElement(oNode, "manufacturerId")
            End If

            GetDtmInformation = True

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Reads the DTM's whole parameter XML, sets the slaveAddress attribute if the SlaveAddress
    ''' element exists, and writes the whole document back even when it does not. Returns the result
    ''' of SetParameters, or False if the object lacks the parameter interface or any step throws.
    ''' </summary>
    Public Function SetDtmAddress(ByVal oDtm As Object, ByVal sAddr As String) As Boolean
        Dim bResult As Boolean = False
        Dim oParameters As Jigfdt.Fdt100.IDtmParameter = Nothing
        Dim oXml As New clsXml
        Try
            oParameters = CType(oDtm, Jigfdt.Fdt100.IDtmParameter)
        Catch
        End Try
        If Not oParameters Is Nothing Then
            Dim sXml As String
            Dim oNode As Xml.XmlElement
            Try
                sXml = oParameters.GetParameters("")
                oXml.InnerXml = sXml
                oNode = oXml.GetFirstElement("x:DtmDevice/x:BusInformation/x:SlaveAddress")
                If Not oNode Is Nothing Then
                    oNode.SetAttribute("slaveAddress", sAddr)
                End If
                sXml = oXml.OuterXml
                oXml = Nothing
                bResult = oParameters.SetParameters("", sXml)
            Catch
            End Try
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' The communication layer is created here, so its events are wired from the start; the DTM and
    ''' the asynchronizer come later through properties.
    ''' </summary>
    Sub New()
        m_oFdtCommLayer = New clsFdtCommunicationLayer
    End Sub

    ''' <summary>
    ''' Setting the WithEvents fields to Nothing also unhooks their event handlers.
    ''' </summary>
    Sub Destroy()
        m_oDtm = Nothing
        m_oFdtCommLayer = Nothing
        m_oAsynchronizer = Nothing
    End Sub
End Class
