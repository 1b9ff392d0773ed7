' Discovers HART communication DTMs in the host project, scans their channels for devices, matches
' each device it finds against the DTM catalogue, and can then connect, insert, upload and save
' the results. The work runs in passes driven by the asynchronizer. A Start method attaches one
' OnGetNext handler to OnExecutionFinished, rewinds the shared comm DTM, channel and device
' enumerators, and queues a selector delegate. The handler acts on the selected item, and the next
' step is queued either at once or from a later FDT or host event, such as a scan response, online
' data, a node connection or a node insertion. When the selectors run dry, an OnNoMore method
' raises the pass's finished event, resets the end flags and detaches the handler; a scan-started
' flag, a cancel flag and a timeout timer shared by all passes let a request be stopped softly or
' torn down.
Option Strict Off
Option Explicit On

Imports PWDotNetMagic
Imports PWID
Imports Jigfdt.fdt100
Imports AsynchronizerLibrary

''' <summary>
''' Receives caption and online-state notifications from nodes it is registered with through
''' AddEventSink. HART communication DTMs are held in m_colCommDtms, keyed by node id, each with its
''' channels and the devices found on them.
''' </summary>
Public Class clsBO
    Inherits clsPWBase
    Implements PWID.IPACTwareProjectNodeEvents

#Region "Events"
    ''' <summary>
    ''' Reports progress as phase title, detail message, percent and visibility; each pass ends with
    ''' percent 100 and visibility False.
    ''' </summary>
    Public Event OnProgress(ByVal sPhase As String, ByVal sMessage As String, ByVal iPercent As Integer, ByVal bShow As Boolean)
    Public Event OnOnlineScanFinished()
    Public Event OnLoadConfiguration()
    Public Event OnAddProjectFinished()
    Public Event OnComDtmsConnectionFinished()
    Public Event OnDtmsConnectionFinished()
    Public Event OnAddProjectStarted()
    Public Event OnDtmsUploadFinished()
    Public Event OnApplyStarted()
    Public Event OnAddinFinalizing()
    Public Event OnProjectSaved()
    Public Event OnScanStarted()
    Public Event OnManualScanStarted()
    Public Event OnScanFinished()
    Public Event OnManualApplyStarted()
    Public Event OnTimeOutStarted()
    Public Event OnFdtScanFinished()
    Public Event OnTimeOutProgress()
    Public Event OnTimeOutFinished()
    Public Event OnDeviceDeleted(ByRef oDevice As clsDevice)
    Public Event OnTimeOutHide()
    Public Event OnDeviceUpdated(ByRef oDevice As clsDevice)
    Public Event OnLanguageChanged()
    Public Event OnScanCancel()
    Public Event OnCommDtmDeleted(ByRef oCommDtm As clsCommDtm)
    Public Event OnCommDtmUpdated(ByRef oCommDtm As clsCommDtm)
    Public Event OnCommDtmAdded(ByRef oCommDtm As clsCommDtm)
    ''' <summary>
    ''' iNumChannels carries the channel count taken at the start of ClearCommDtm, so every deletion
    ''' in one clear reports the same value.
    ''' </summary>
    Public Event OnChannelDeleted(ByRef oChannel As clsChannel, ByVal oCommDtm As clsCommDtm, ByVal iNumChannels As Long)
    Public Event OnChannelUpdated(ByRef oChannel As clsChannel, ByVal oCommDtm As clsCommDtm)
    Public Event OnError(ByVal sMessage As String)
    ''' <summary>
    ''' Runs the selector delegates queued by GetNextScanItem, GetNextDeviceScanItem and
    ''' GetNextCommDtm, and reports each result through OnExecutionFinished. Each Start method
    ''' attaches its own handler, which the matching OnNoMore method or a hard cancel removes again.
    ''' </summary>
    Private WithEvents m_oAsynchronizer As AsynchronizerLibrary.ctrlAsynchronizer
    ''' <summary>
    ''' FDT helper that reads DTM information, scans channels and fetches online device data; its
    ''' events drive the scan and matching steps, and GetChannels borrows its Dtm slot for a moment.
    ''' </summary>
    Private WithEvents m_oFDT As clsFDT12
#End Region
#Region "Constants"
    ''' <summary>
    ''' Result codes of IsDeviceMatch; MatchDevice treats any value above -1 as at least a partial
    ''' match.
    ''' </summary>
    Private Const MATCH_FAILED As Integer = -1
    Private Const MATCH_SUCCEEDED As Integer = 0
    Private Const MATCH_MANUFACTURER_ONLY As Integer = 1
    Private Const MATCH_DEVICE_ONLY As Integer = 2

    ''' <summary>
    ''' Resource keys under which SaveData writes the settings and LoadData reads them.
    ''' </summary>
    Private Const CAutoStartScan As String = "AutoStartScan"
    Private Const CAutoConnectBeforeScan As String = "AutoConnectBeforeScan"
    Private Const CAutoConnectAfterScan As String = "AutoConnectAfterScan"
    Private Const CAutoUpload As String = "AutoUpload"
    Private Const CAutoAddFound As String = "AutoAddFound"
    Private Const CAutoCloseWindow As String = "AutoCloseWindow"
    Private Const CAutoMinimizeWindow As String = "AutoMinimizeWindow"
    Private Const CSaveAs As String = "SaveAs"
    Private Const CProjectName As String = "ProjectName"
    Private Const CAdditionalScanXml As String = "AdditionalScanXml"
    Private Const CAdditionalScan As String = "AdditionalScan"
#End Region

#Region "Variables"
    ''' <summary>
    ''' HART communication DTM entries, 1-based and keyed by project node id, so lookups work both
    ''' by position and by id (as in the scan response handler).
    ''' </summary>
    Private m_colCommDtms As Collection
    ''' <summary>
    ''' Set by MatchDevice when a device ends with no match, a poor match or a match of unknown
    ''' quality; cleared by StartScan.
    ''' </summary>
    Public m_bHasMatchingErrors As Boolean = False
    Private m_bScanStarted As Boolean
    Private m_bScanCanceled As Boolean
    Private m_bNoMoreChannels As Boolean
    Private m_bNoMoreCommDtms As Boolean
    Private m_bNoMoreDevices As Boolean
    ''' <summary>
    ''' Maps the GUID reference passed to the host when inserting a device node to the device that
    ''' waits for OnNodeAdded; an entry lives only until that callback runs or the insert fails.
    ''' </summary>
    Private m_colRefId As Collection
    ''' <summary>
    ''' Three-level cursor shared by all passes: comm DTMs, then the current comm DTM's channels,
    ''' then the current channel's devices. Handlers and error reporting read Current from these, so
    ''' they must stay on the item being processed until the next selector runs.
    ''' </summary>
    Private m_eCommDtms As IEnumerator
    Private m_eChannels As IEnumerator
    Private m_eDevices As IEnumerator
    ''' <summary>
    ''' Total devices reported by scan responses since StartScan; used as the divisor for
    ''' device-pass progress.
    ''' </summary>
    Private m_iNumFoundDevices As Integer
    ''' <summary>
    ''' Items handled in the current pass; incremented at the end of every handler call, skips and
    ''' end calls included, and used as the numerator for progress.
    ''' </summary>
    Private m_cDevicesProcessed As Integer
    Private m_bChanged As Boolean
    Private m_bFirstStart As Boolean
    ''' <summary>
    ''' True during the found-device connection pass. ConnectProjectNode then ignores comm DTM state
    ''' changes, so device connections cause no channel reloads.
    ''' </summary>
    Private m_bDtmConnection As Boolean
    ''' <summary>
    ''' Set by a comm DTM's Scan or Apply request. The selectors then visit only m_oSelectedCommDtm,
    ''' once, guarded by m_bSelectedProcessed.
    ''' </summary>
    Private m_bScanOnlySelected As Boolean
    Private m_oSelectedCommDtm As clsCommDtm
    Private m_bSelectedProcessed As Boolean
    ''' <summary>
    ''' Timeout timer plus the token object its callbacks must present. Replacing or clearing
    ''' m_oTimeOutState under m_oTimeOutLock invalidates callbacks already queued by an older timer.
    ''' </summary>
    Private m_tmrTimeOut As System.Threading.Timer
    Private m_tmrTimeOutForConnect As System.Threading.Timer
    Private m_oTimeOutLock As New Object
    Private m_oTimeOutState As Object
    ''' <summary>
    ''' Callbacks counted since the timeout phase began; expiry comes once the count exceeds 7.
    ''' </summary>
    Private m_iTimeOutTicks As Integer
    Private m_bTimeOut As Boolean
    ''' <summary>
    ''' Set when the timeout expires and cleared whenever a selector is queued.
    ''' </summary>
    Private m_bHardReset As Boolean
    ''' <summary>
    ''' True only while StartSave's automatic save runs, which makes SaveData leave the settings
    ''' out.
    ''' </summary>
    Private m_bAutoSaving As Boolean
#End Region

#Region "Configuration Data"
    ''' <summary>
    ''' Settings stored by SaveData and LoadData and read by NewData; in NewData,
    ''' AutoConnectBeforeScan is the only one that defaults to True.
    ''' </summary>
    Public Config_AutoStartScan As Boolean
    Public Config_AutoConnectBeforeScan As Boolean = True
    Public Config_AutoConnectAfterScan As Boolean
    Public Config_AutoUpload As Boolean
    Public Config_AutoAddFound As Boolean
    Public Config_AutoCloseWindow As Boolean
    Public Config_MinimizeWindow As Boolean
    Public Config_ProjectName As String
    Public Config_SaveAs As Boolean
    ''' <summary>
    ''' Extra scan description, handed as XML text to GetOnlineDevicesData during the online pass
    ''' and exposed as a string by Config_AdditionalScanXml.
    ''' </summary>
    Private m_oAdditionalScanXml As clsXml
    Public Config_AdditionalScan As Boolean
    ''' <summary>
    ''' Set by StartApply and cleared by StartScan; makes StartAddDtms run even when AutoAddFound is
    ''' off.
    ''' </summary>
    Private Config_AddManual As Boolean
#End Region

#Region "Properties"
    Public ReadOnly Property CommunicationDTMs() As Collection
        Get
            Return m_colCommDtms
        End Get
    End Property

    Public Property IsScanStarted() As Boolean
        Get
            Return m_bScanStarted
        End Get
        Set(ByVal value As Boolean)
            m_bScanStarted = value
        End Set
    End Property

    Public ReadOnly Property FdtObject() As clsFDT12
        Get
            Return m_oFDT
        End Get
    End Property

    ''' <summary>
    ''' The field is WithEvents, so assigning it here also wires m_oAsynchronizer_OnError. It must
    ''' be set before any Start method, since they all call through it.
    ''' </summary>
    Public WriteOnly Property Asyncronizer() As AsynchronizerLibrary.ctrlAsynchronizer
        Set(ByVal oAsyncronizer As AsynchronizerLibrary.ctrlAsynchronizer)
            m_oAsynchronizer = oAsyncronizer
        End Set
    End Property

    ''' <summary>
    ''' Passed on to the FDT helper; ignored while that helper does not exist.
    ''' </summary>
    Public WriteOnly Property OnlineAsyncronizer() As AsynchronizerLibrary.ctrlAsynchronizer
        Set(ByVal oAsyncronizer As AsynchronizerLibrary.ctrlAsynchronizer)
            If m_oFDT IsNot Nothing Then
                m_oFDT.Asyncronizer = oAsyncronizer
            End If
        End Set
    End Property

    Public Property Changed() As Boolean
        Get
            Return m_bChanged
        End Get
        Set(ByVal value As Boolean)
            m_bChanged = value
        End Set
    End Property

    Public Property FirstStart() As Boolean
        Get
            Return m_bFirstStart
        End Get
        Set(ByVal value As Boolean)
            m_bFirstStart = value
        End Set
    End Property

    ''' <summary>
    ''' True when the collection is empty or no entry is online; the loop stops at the first online
    ''' entry.
    ''' </summary>
    Public ReadOnly Property NoOnlineCommDTMs() As Boolean
        Get
            Dim oCommDtm As clsCommDtm
            Dim bNoOnlineCommDtms As Boolean

            If m_colCommDtms.Count > 0 Then
                Dim oEnumerator As IEnumerator
                oEnumerator = m_colCommDtms.GetEnumerator

                While oEnumerator.MoveNext
                    oCommDtm = oEnumerator.Current
                    If oCommDtm.Online Then
                        bNoOnlineCommDtms = False
                        Return bNoOnlineCommDtms
                    End If
                End While
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reading returns the current XML text. Writing an empty string replaces the document with a
    ''' new one; any other text is parsed into the existing document, and a parse failure is
    ''' reported through PWBOError with $(ERR) replaced by the exception message.
    ''' </summary>
    Public Property Config_AdditionalScanXml() As String
        Get
            Return m_oAdditionalScanXml.OuterXml
        End Get
        Set(ByVal value As String)
            If value <> "" Then
                Try
                    m_oAdditionalScanXml.LoadXml(value)
                Catch ex As Exception
                    Dim sError As String
                    sError = clsLanguageMessages.GetErrorMessage(clsLanguageMessages.enumErrorMessages.ErrorLoadXml)
                    sError = sError.Replace("$(ERR)", ex.Message)
                    PWBOError.Add(PWAddin, sError)
                End Try
            Else
                m_oAdditionalScanXml = Nothing
                m_oAdditionalScanXml = New clsXml
            End If
        End Set
    End Property
#End Region

#Region "public methods"

    ''' <summary>
    ''' Serialises the settings to ResX XML in a memory stream and returns that XML decoded as
    ''' UTF-8, clearing Changed on success. On any exception it shows the exception and returns an
    ''' empty string.
    ''' </summary>
    Public Function SaveData() As String
        Dim sResult As String = ""

        Try
            TraceIn()

            Dim oResXResourceWriter As Resources.ResXResourceWriter
            Dim oStream As New System.IO.MemoryStream

            oResXResourceWriter = New Resources.ResXResourceWriter(oStream)

            ' While StartSave's automatic save runs, no setting is written.
            If Not m_bAutoSaving Then
                oResXResourceWriter.AddResource(CAutoStartScan, Config_AutoStartScan)
                oResXResourceWriter.AddResource(CAutoConnectBeforeScan, Config_AutoConnectBeforeScan)
                oResXResourceWriter.AddResource(CAutoConnectAfterScan, Config_AutoConnectAfterScan)
                oResXResourceWriter.AddResource(CAutoUpload, Config_AutoUpload)
                oResXResourceWriter.AddResource(CAutoAddFound, Config_AutoAddFound)
                oResXResourceWriter.AddResource(CAutoCloseWindow, Config_AutoCloseWindow)
                oResXResourceWriter.AddResource(CProjectName, Config_ProjectName)
                oResXResourceWriter.AddResource(CSaveAs, Config_SaveAs)
                oResXResourceWriter.AddResource(CAutoMinimizeWindow, Config_MinimizeWindow)
                oResXResourceWriter.AddResource(CAdditionalScan, Config_AdditionalScan)
                oResXResourceWriter.AddResource(CAdditionalScanXml, m_oAdditionalScanXml.OuterXml)
            Else
                ' Mono's writer writes no document without an entry; metadata, which the reader
                ' skips, gives it one.
                oResXResourceWriter.AddMetadata(CAutoStartScan, False)
            End If

            ' Close generates the document into the stream, so it must come before ToArray.
            oResXResourceWriter.Close()
            m_bChanged = False

            sResult = System.Text.Encoding.UTF8.GetString(oStream.ToArray)

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Resets every setting to its default, then overlays the values stored in the host's
    ''' HartScanSettings section. A bad stored XML text is reported and skipped. Any other exception
    ''' silently ends the reads and leaves every later setting at its default. OnLoadConfiguration
    ''' is raised in every case.
    ''' </summary>
    Public Sub NewData()
        Dim sResult As String
        Config_AutoStartScan = False
        Config_AutoConnectBeforeScan = True
        Config_AutoConnectAfterScan = False
        Config_AutoUpload = False
        Config_AutoAddFound = False
        Config_AutoCloseWindow = False
        Config_MinimizeWindow = False
        Config_SaveAs = False
        Config_ProjectName = ""
        Config_AdditionalScan = False
        ' Going through the property with an empty string replaces the XML document with an empty
        ' one.
        Config_AdditionalScanXml = ""

        Try

            ' Convert.ToBoolean accepts True or False text regardless of case; any other text
            ' throws and ends the remaining reads.
            Config_AdditionalScan = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AdditionalScan", "False"))
            Try
                sResult = GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AdditionalScanXml", "")
                If sResult <> "" Then
                    m_oAdditionalScanXml.LoadXml(sResult)
                End If
            Catch ex As Exception
                Dim sError As String
                sError = clsLanguageMessages.GetErrorMessage(clsLanguageMessages.enumErrorMessages.ErrorLoadXml)
                sError = sError.Replace("$(ERR)", ex.Message)
                PWBOError.Add(PWAddin, sError)
            End Try
            Config_AutoAddFound = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoAddFound", "False"))
            Config_AutoCloseWindow = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoCloseWindow", "False"))
            Config_AutoConnectAfterScan = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoConnectAfterScan", "False"))
            Config_AutoConnectBeforeScan = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoConnectBeforeScan", "True"))
            Config_AutoStartScan = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoStartScan", "False"))
            Config_AutoUpload = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoUpload", "False"))
            Config_MinimizeWindow = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_MinimizeWindow", "False"))
            Config_ProjectName = GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_ProjectName", "")
            Config_SaveAs = Convert.ToBoolean(GetSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_SaveAs", "False"))

        Catch e As Exception

        End Try
        RaiseEvent OnLoadConfiguration()
    End Sub

    ''' <summary>
    ''' Rebuilds the settings from a string made by SaveData, reading each key with a default value
    ''' given to GetEntry; here AutoConnectBeforeScan gets False, unlike NewData's True. Bad
    ''' extra-scan XML is ignored without a message, while a reader failure is shown.
    ''' OnLoadConfiguration is raised either way.
    ''' </summary>
    Public Sub LoadData(ByVal sData As String)
        Try
            TraceIn()

            Dim stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(sData))
            Dim oResXResourceReader As System.Resources.ResXResourceReader

            oResXResourceReader = New Resources.ResXResourceReader(stream)
            Dim sResult As String

            Config_AutoStartScan = CType(GetEntry(oResXResourceReader, CAutoStartScan, False), Boolean)
            Config_AutoConnectBeforeScan = CType(GetEntry(oResXResourceReader, CAutoConnectBeforeScan, False), Boolean)
            Config_AutoConnectAfterScan = CType(GetEntry(oResXResourceReader, CAutoConnectAfterScan, False), Boolean)
            Config_AutoUpload = CType(GetEntry(oResXResourceReader, CAutoUpload, False), Boolean)
            Config_AutoAddFound = CType(GetEntry(oResXResourceReader, CAutoAddFound, False), Boolean)
            Config_AutoCloseWindow = CType(GetEntry(oResXResourceReader, CAutoCloseWindow, False), Boolean)
            Config_MinimizeWindow = CType(GetEntry(oResXResourceReader, CAutoMinimizeWindow, False), Boolean)
            Config_ProjectName = CType(GetEntry(oResXResourceReader, CProjectName, ""), String)
            Config_SaveAs = CType(GetEntry(oResXResourceReader, CSaveAs, False), Boolean)
            Config_AdditionalScan = CType(GetEntry(oResXResourceReader, CAdditionalScan, False), Boolean)
            sResult = CType(GetEntry(oResXResourceReader, CAdditionalScanXml, ""), String)
            Try
                m_oAdditionalScanXml.LoadXml(sResult)
            Catch
            End Try

            oResXResourceReader.Close()
            stream.Close()
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
        RaiseEvent OnLoadConfiguration()
    End Sub

#End Region

#Region "private methods"
    ''' <summary>
    ''' Returns the host's answer to the connect request. True means the pass waits for
    ''' OnNodeConnected to advance; False lets the handler move on at once.
    ''' </summary>
    Private Function ConnectDtm(ByVal oDtm As clsDevice) As Boolean
        Return PWBO.Project.ConnectNode(oDtm.Id, False)
    End Function
    ''' <summary>
    ''' Uploads only a device that is connected online or offline. Always returns True, and
    ''' OnGetNextUploadDevice moves on without waiting for an upload event.
    ''' </summary>
    Private Function UploadDtm(ByVal oDtm As clsDevice) As Boolean
        If oDtm.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or _
        oDtm.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
            PWBO.Project.UploadNode(oDtm.Id, False)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the comm DTM with this id, or -1 when none has it. After a
    ''' full loop without a hit, i is Count+1, which is mapped to -1. Example: three entries with
    ''' the id at the second gives 2; an unknown id gives -1.
    ''' </summary>
    Private Function GetCommDtmById(ByVal sId As String) As Integer
        GetCommDtmById = MATCH_FAILED
        Try
            Dim i As Integer
            Dim oCommDtm As clsCommDtm

            For i = 1 To m_colCommDtms.Count
                oCommDtm = m_colCommDtms.Item(i)
                If oCommDtm.Id = sId Then
                    Exit For
                End If
            Next i
            If i > m_colCommDtms.Count Then i = -1
            GetCommDtmById = i
        Catch
        End Try
    End Function

#Region "CommDTM add, connect and delete"
    ''' <summary>
    ''' Gets the comm DTM's node loaded, then asks the host to connect it. Returns True only when a
    ''' connect request was sent, which makes OnGetNextCommDtm wait for ConnectProjectNode to
    ''' advance the pass. Entries already online, or still not instantiated, return False, so the
    ''' pass moves on at once. IsConnecting marks the entry whose connection the pass is waiting
    ''' for.
    ''' </summary>
    Private Function ConnectCommDtm(ByVal oCommDtm As clsCommDtm) As Boolean
        Dim sParentId As String
        Dim oProjectNode As PWID.IPACTwareProjectNode = GetProjectNode(oCommDtm.Id)
        Dim bSuccess As Object

        bSuccess = True
        If Not oCommDtm.Instantiated Then
            oProjectNode = GetProjectNode(oCommDtm.Id)
            If oProjectNode IsNot Nothing Then
                Dim oParentNode As PWID.IPACTwareProjectNode
                oParentNode = oProjectNode.Parents.Item(1)
                Dim bResult As Boolean
                bResult = False
                If oParentNode IsNot Nothing Then

                    ' Walks up through first parents and puts each unloaded ancestor in front of
                    ' the list, so the list runs from the topmost ancestor down. Example: root A
                    ' and B are unloaded, direct parent C is loaded. C is skipped, B gives B:, A
                    ' gives A:B:, so A loads first, then B.
                    Dim sIdList As String
                    sIdList = ""
                    While oParentNode IsNot Nothing
                        If Not oParentNode.Loaded Then
                            sIdList = oParentNode.id & ":" & sIdList
                        End If
                        oParentNode = oParentNode.Parents.Item(1)
                    End While
                    ' Splits off the first id. When every ancestor is loaded the list is empty and
                    ' sParentId stays Nothing, which VB compares equal to an empty string, so the
                    ' loop is skipped with bResult True.
                    Dim iPos As Integer
                    iPos = sIdList.IndexOf(":")
                    If iPos <> -1 Then
                        sParentId = sIdList.Substring(0, iPos)
                        sIdList = sIdList.Remove(0, iPos + 1)
                    End If

                    bResult = True
                    ' Ancestors load strictly top-down. The first one that fails or cannot be
                    ' found stops the chain, and the node itself is then not force-loaded.
                    While sParentId <> ""
                        oParentNode = GetProjectNode(sParentId)
                        bResult = False
                        If oParentNode IsNot Nothing Then
                            bResult = oParentNode.ForceLoad
                        End If

                        If bResult = False Then
                            Exit While
                        End If
                        iPos = sIdList.IndexOf(":")
                        sParentId = ""
                        If iPos <> -1 Then
                            sParentId = sIdList.Substring(0, iPos)
                            sIdList = sIdList.Remove(0, iPos + 1)
                        End If
                    End While
                Else
                    bResult = True
                End If
                If bResult Then
                    oProjectNode.ForceLoad()
                End If
            End If
        End If
        oCommDtm.IsConnecting = False
        ' Only entries that are instantiated and offline are connected; Instantiated is read after
        ' the force-load above.
        If Not oCommDtm.Online And oCommDtm.Instantiated Then
            oCommDtm.IsConnecting = True
            bSuccess = PWBO.Project.ConnectNode(oCommDtm.Id, False)
        Else
            If oCommDtm.Online Then
                oCommDtm.IsConnecting = False
            End If
            bSuccess = False
        End If

        Return bSuccess
    End Function
    ''' <summary>
    ''' Walks all project nodes and offers each device-type node to AddProjectNode, which keeps only
    ''' HART communication DTMs; a failing item lookup is swallowed.
    ''' </summary>
    Public Sub GetCommDTMs()
        Dim oProjects As PWID.IPACTwareProjectNodeCollection
        Dim oProject As PWID.IPACTwareProjectNode
        Dim iProject As Integer

        oProjects = PWBO.Project.Collection

        For iProject = 1 To oProjects.Count
            Try
                oProject = oProjects.Item(iProject)
            Catch
            End Try
            If Not oProject Is Nothing Then
                If oProject.Typ = PACTwareEnumProjectNodeTyp.ID_DEVICE Then
                    AddProjectNode(oProject)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Registers a HART communication DTM. The catalogue entry must support at least one protocol
    ''' and require none, and the FDT helper must classify its DTM as HART. An id already in the
    ''' collection keeps its existing entry. OnCommDtmAdded and OnCommDtmUpdated are raised for both
    ''' new and known ids, so listeners must accept repeats.
    ''' </summary>
    Private Sub AddProjectNode(ByVal oProject As PWID.IPACTwareProjectNode)
        Dim oCatalogueObject As PWID.IPACTwareCatalogueNode

        oCatalogueObject = oProject.CatalogueObject
        If oCatalogueObject.SupportedProtocols.Count > 0 And oCatalogueObject.RequiredProtocols.Count = 0 Then
            Dim oCommDtm As clsCommDtm
            Dim sId As String

            Dim oDTM As clsDtm
            Dim bAdd As Boolean
            Dim oCurrDtm As clsCommDtm

            oDTM = New clsDtm
            oDTM.FdtDtmInfo = oCatalogueObject.DeviceTypeid
            m_oFDT.GetDtmInformation(oDTM, True)
            If m_oFDT.IsHartDtm(oDTM) = False Then
                oDTM = Nothing
                Exit Sub
            End If

            sId = oProject.id
            oCommDtm = New clsCommDtm(sId, GetProjectNodeIcon(sId), GetProjectNodeName(sId))
            AddHandler oCommDtm.OnDeleted, AddressOf OnCommDtmNodeRemoved
            AddHandler oCommDtm.OnExcludeChanged, AddressOf OnCommDtmNodeExcluded
            AddHandler oCommDtm.OnConnected, AddressOf OnCommDtmNodeConnected
            AddHandler oCommDtm.OnScan, AddressOf OnCommDtmScan
            AddHandler oCommDtm.OnApply, AddressOf OnCommDtmApply
            AddHandler oCommDtm.OnCheckInstantiatedStatus, AddressOf OnCommDtmInstantiatedStatus

            ' New entries start offline and not instantiated. A loaded node counts as
            ' instantiated; one connected online or offline also gets its channels read and the
            ' FDT observer attached.
            bAdd = True
            If m_colCommDtms.Count > 0 Then
                Dim oEnumerator As IEnumerator
                oEnumerator = m_colCommDtms.GetEnumerator

                While oEnumerator.MoveNext
                    oCurrDtm = oEnumerator.Current
                    If oCurrDtm.Id = oCommDtm.Id Then
                        bAdd = False
                        oCommDtm = oCurrDtm
                        Exit While
                    End If
                End While
            End If

            If bAdd Then
                oCommDtm.Online = False
                oCommDtm.Instantiated = False
                If oProject.Loaded Then
                    oCommDtm.Instantiated = True
                    If oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or _
                    oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
                        oCommDtm.Online = True
                        GetChannels(sId, oCommDtm)
                        SetObserverObject(oProject)
                    End If
                End If
                ' Keyed by node id, the key the scan response handler uses to find it.
                m_colCommDtms.Add(oCommDtm, sId)
            End If
            RaiseEvent OnCommDtmAdded(oCommDtm)
            RaiseEvent OnCommDtmUpdated(oCommDtm)
        End If
    End Sub

    ''' <summary>
    ''' A comm DTM node is removed outright. A device node only loses its Added mark, so the device
    ''' stays in the scan results.
    ''' </summary>
    Private Sub DeleteProjectNode(ByVal sId As String)
        Dim iPos As Integer
        Dim oCommDtm As clsCommDtm
        Dim oChannel As clsChannel

        iPos = Me.GetCommDtmById(sId)
        If iPos > 0 Then
            DeleteCommDtm(iPos)
        Else
            If FindDeviceInTree(sId, oCommDtm, oChannel, iPos) Then
                Dim oDevice As clsDevice
                oDevice = oChannel.colDevices.Item(iPos)
                oDevice.Added = False
            End If
        End If

    End Sub
    ''' <summary>
    '''  CommDtm online/offline change routine
    ''' </summary>
    Private Sub ConnectProjectNode(ByVal oProject As PWID.IPACTwareProjectNode, ByVal bConnect As Boolean)
        If oProject Is Nothing Then Exit Sub
        Dim sId As String
        Dim iPos As Integer
        Dim oChannel As clsChannel
        Dim oCommDtm As clsCommDtm
        Dim bCommDTM As Boolean
        Dim oDtm As clsDevice

        sId = oProject.id
        iPos = GetCommDtmById(sId)
        oCommDtm = Nothing
        If iPos > 0 Then
            oCommDtm = m_colCommDtms.Item(iPos)
        End If
        bCommDTM = False
        If Not oCommDtm Is Nothing Then
            bCommDTM = True
        End If

        ' Comm DTM changes are ignored during the found-device connection pass. On connect, an
        ' entry going online drops its old channels, rereads them and gets the FDT observer; if
        ' the comm DTM pass was waiting on this entry, the next one is queued. On disconnect, an
        ' online entry loses its observer and its channels.
        If bCommDTM And Not m_bDtmConnection Then
            If bConnect Then
                If oCommDtm.Online = False Then
                    If oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Then
                        oCommDtm.Online = True
                        ClearCommDtm(oCommDtm)
                        GetChannels(oCommDtm.Id, oCommDtm)
                        SetObserverObject(oProject)
                        RaiseEvent OnCommDtmUpdated(oCommDtm)
                        If m_bScanStarted = True And oCommDtm.IsConnecting = True Then
                            Me.GetNextCommDtm()
                            oCommDtm.IsConnecting = False
                        End If
                    End If
                End If
            Else
                If oCommDtm.Online Then
                    oCommDtm.IsConnecting = False
                    DeleteObserverObject(oProject)
                    oCommDtm.Online = False
                    ClearCommDtm(oCommDtm)
                    RaiseEvent OnCommDtmUpdated(oCommDtm)
                End If
            End If
        Else
            ' Any other node is looked up as a found device. During a scan, the device pass
            ' advances only when the device moves from no connection or unknown to connected
            ' online or offline. Example: stored UNKNOWN with the node now CONNECTEDONLINE
            ' advances; stored CONNECTEDONLINE seeing CONNECTEDONLINE again does not, because the
            ' state is copied right after.
            If FindDeviceInTree(sId, oCommDtm, oChannel, iPos) Then
                oDtm = oChannel.colDevices.Item(iPos)
                If m_bScanStarted = True And bCommDTM = False Then
                    oDtm.Online = bConnect
                    If Not (oDtm.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE And _
                        (oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Or _
                        oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE)) AndAlso _
                        ((oDtm.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION Or _
                        oDtm.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN) And _
                        (oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or _
                        oProject.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE)) Then
                        GetNextDeviceScanItem()
                    End If
                    oDtm.OnlineState = oProject.OnlineState
                    RaiseEvent OnDeviceUpdated(oDtm)
                Else
                    oDtm.Online = bConnect
                    oDtm.OnlineState = oProject.OnlineState
                    RaiseEvent OnDeviceUpdated(oDtm)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Deletes position 1 once per original entry, because each removal shifts the rest down. It
    ''' then starts fresh collections, which drops any pending insert references.
    ''' </summary>
    Public Sub ClearCommDTMs()
        Dim iPos As Integer

        If m_colCommDtms Is Nothing = False Then
            For iPos = 1 To m_colCommDtms.Count
                DeleteCommDtm(1)
            Next
        End If
        m_colRefId = Nothing
        m_colRefId = New Collection
        m_colCommDtms = Nothing
        m_colCommDtms = New Collection
    End Sub

    ''' <summary>
    ''' Takes a 1-based position; an invalid one leaves the collection unchanged. Channels and
    ''' devices are cleared first, and the observer is detached only from an online entry.
    ''' OnCommDtmDeleted is raised before Destroy, so listeners can still read the entry.
    ''' </summary>
    Public Sub DeleteCommDtm(ByVal iPos As Integer)
        Dim oCommDtm As clsCommDtm
        Dim oProjectNode As PWID.IPACTwareProjectNode
        Try
            oCommDtm = m_colCommDtms.Item(iPos)
        Catch
        End Try
        If Not oCommDtm Is Nothing Then
            ClearCommDtm(oCommDtm)
            oProjectNode = GetProjectNode(oCommDtm.Id)
            If oCommDtm.Online Then
                DeleteObserverObject(oProjectNode)
            End If
            RemoveHandler oCommDtm.OnDeleted, AddressOf OnCommDtmNodeRemoved
            RemoveHandler oCommDtm.OnExcludeChanged, AddressOf OnCommDtmNodeExcluded
            RemoveHandler oCommDtm.OnConnected, AddressOf OnCommDtmNodeConnected
            RemoveHandler oCommDtm.OnScan, AddressOf OnCommDtmScan
            RemoveHandler oCommDtm.OnApply, AddressOf OnCommDtmApply
            RemoveHandler oCommDtm.OnCheckInstantiatedStatus, AddressOf OnCommDtmInstantiatedStatus
            RaiseEvent OnCommDtmDeleted(oCommDtm)
            oCommDtm.Destroy()
            oCommDtm = Nothing
            oProjectNode = Nothing
            m_colCommDtms.Remove(iPos)
        End If
    End Sub

    ''' <summary>
    ''' Removes every channel from the front, clearing its devices first and raising
    ''' OnChannelDeleted with the original channel count each time; the channel's oChannel reference
    ''' is dropped before removal.
    ''' </summary>
    Private Sub ClearCommDtm(ByRef oCommDtm As clsCommDtm)
        Dim i As Integer
        Dim oChannel As clsChannel
        Dim iNumChannels As Integer

        iNumChannels = oCommDtm.Channels.Count
        For i = 1 To iNumChannels
            oChannel = oCommDtm.Channels.Item(1)
            ClearDevices(oChannel)
            RaiseEvent OnChannelDeleted(oChannel, oCommDtm, iNumChannels)
            oChannel.oChannel = Nothing
            oCommDtm.Channels.Remove(1)
        Next
    End Sub
#End Region

#Region "Devices delete"
    ''' <summary>
    ''' Deletes position 1 once per original device, because each removal shifts the rest down.
    ''' </summary>
    Private Sub ClearDevices(ByRef oChannel As clsChannel)
        Dim i As Integer

        For i = 1 To oChannel.colDevices.Count
            DeleteDevice(oChannel, 1)
        Next
    End Sub

    ''' <summary>
    ''' Raises OnDeviceDeleted before the device's handlers, hooked in the scan response handler,
    ''' are detached and the device leaves the channel.
    ''' </summary>
    Private Sub DeleteDevice(ByRef oChannel As clsChannel, ByVal iPos As Integer)
        Dim oDevice As clsDevice

        oDevice = oChannel.colDevices.Item(iPos)
        If Not oDevice Is Nothing Then
            RaiseEvent OnDeviceDeleted(oDevice)
        End If
        RemoveHandler oDevice.OnConnected, AddressOf OnDeviceNodeConnected
        RemoveHandler oDevice.OnDeleted, AddressOf OnDeviceNodeRemoved
        RemoveHandler oDevice.OnApply, AddressOf OnDeviceNodeApply
        oDevice = Nothing
        oChannel.colDevices.Remove(iPos)
    End Sub
#End Region

#Region "SetObserver DeleteObserver"
    ''' <summary>
    ''' Registers the FDT helper as callback observer of the node and swallows failures. Paired with
    ''' DeleteObserverObject when an entry goes offline or is deleted.
    ''' </summary>
    Private Sub SetObserverObject(ByRef oProject As PWID.IPACTwareProjectNode)
        If oProject Is Nothing = False Then
            If m_oFDT Is Nothing = False Then
                Try
                    oProject.AddObjectCallbackObserver(m_oFDT)
                Catch
                End Try
            End If
        End If
    End Sub

    Private Sub DeleteObserverObject(ByRef oProject As PWID.IPACTwareProjectNode)
        If oProject Is Nothing = False Then
            If m_oFDT Is Nothing = False Then
                Try
                    oProject.RemoveObjectCallbackObserver(m_oFDT)
                Catch
                End Try
            End If
        End If
    End Sub

#End Region

#Region "Get project node properties"
    ''' <summary>
    ''' Returns Nothing when the host's collection lookup throws; callers test for Nothing.
    ''' </summary>
    Private Function GetProjectNode(ByVal id As String) As PWID.IPACTwareProjectNode
        Dim oProjectNode As PWID.IPACTwareProjectNode
        Try
            oProjectNode = PWBO.Project.Collection.Item(id)
        Catch
        End Try
        Return oProjectNode
    End Function

    ''' <summary>
    ''' Caption of the node, or Nothing when the node is not found; GetProjectNodeIcon below works
    ''' the same way for the icon.
    ''' </summary>
    Private Function GetProjectNodeName(ByVal id As String) As String
        Dim oProjectNode As PWID.IPACTwareProjectNode
        Dim sm_oResult As String
        oProjectNode = GetProjectNode(id)
        If oProjectNode Is Nothing = False Then
            sm_oResult = oProjectNode.Caption
        End If
        Return sm_oResult
    End Function

    Private Function GetProjectNodeIcon(ByVal id As String) As System.Drawing.Icon
        Dim oIcon As System.Drawing.Icon
        Dim oProjectNode As PWID.IPACTwareProjectNode
        oProjectNode = GetProjectNode(id)
        If oProjectNode Is Nothing = False Then
            oIcon = oProjectNode.Icon
        End If
        Return oIcon
    End Function
#End Region

#Region "Scan stuff"
    ''' <summary>
    ''' Selector run by the asynchronizer in every device pass. It advances the device cursor. At
    ''' the end of a channel it fetches the next channel and enumerates its devices, or clears the
    ''' cursor when the channel is empty, and recurses until a device turns up. When channels run
    ''' out, it sets m_bNoMoreDevices and returns Nothing. Example: channels with 0, 2 and 0 devices
    ''' yield two devices, then Nothing.
    ''' </summary>
    Private Function GetNextAvaliableDevice() As clsDevice
        Dim bReload As Boolean
        Dim oChannel As clsChannel
        Dim oDevice As clsDevice

        oChannel = Nothing
        bReload = False
        If m_eDevices Is Nothing = False Then
            If m_eDevices.MoveNext Then
                oDevice = m_eDevices.Current
            Else
                bReload = True
            End If
        Else
            bReload = True
        End If

        If bReload Then
            oChannel = GetNextAvaliableChannel()
            If Not m_bNoMoreChannels Then
                If oChannel.colDevices.Count > 0 Then
                    m_eDevices = oChannel.colDevices.GetEnumerator
                Else
                    m_eDevices = Nothing
                End If
            Else
                m_bNoMoreDevices = True
            End If
        End If
        If Not m_bNoMoreDevices Then
            If oDevice Is Nothing Then
                oDevice = GetNextAvaliableDevice()
            End If
        End If
        Return oDevice
    End Function
    ''' <summary>
    ''' Builds display entries labelled &lt;short address&gt; tag, using ? for a missing address and
    ''' Unknown Device for a missing tag; address 5 with no tag gives &lt;5&gt; Unknown Device. An
    ''' exception ends the loop and returns the entries built so far.
    ''' </summary>
    Public Function GetChannelDevices(ByRef oChannel As clsChannel) As Collection
        Dim oDevice As clsDevice
        Dim oDeviceName As clsDeviceNames
        Dim oCollection As Collection
        Dim sTag As String
        Dim sShortAdd As String
        Dim sName As String

        oCollection = New Collection
        Try
            For Each oDevice In oChannel.colDevices
                sTag = ""
                sShortAdd = ""
                sShortAdd = oDevice.FdtScan_ShortAddress
                sTag = oDevice.FdtScan_Tag

                If sTag = "" Then sTag = "Unknown Device"
                If sShortAdd = "" Then sShortAdd = "?"
                sName = "<" + sShortAdd + "> " + sTag
                oDeviceName = New clsDeviceNames
                oDeviceName.Name = sName
                oDeviceName.Device = oDevice
                oCollection.Add(oDeviceName)
            Next
        Catch ex As Exception
        End Try
        Return oCollection
    End Function

    ''' <summary>
    ''' Searches every comm DTM and channel for a device with this id. On success the ByRef
    ''' arguments hold its comm DTM, its channel and its 1-based position in colDevices; on failure
    ''' they become Nothing, Nothing and -1.
    ''' </summary>
    Private Function FindDeviceInTree(ByVal sDeviceId As String, _
                                      ByRef oCommDtm As clsCommDtm, _
                                      ByRef oChannel As clsChannel, _
                                      ByRef iPos As Integer) As Boolean
        Dim iCommDtm As Integer
        Dim iChannel As Integer
        Dim iDevice As Integer
        Dim oDevice As clsDevice

        For iCommDtm = 1 To m_colCommDtms.Count
            oCommDtm = m_colCommDtms.Item(iCommDtm)
            For iChannel = 1 To oCommDtm.Channels.Count
                oChannel = oCommDtm.Channels.Item(iChannel)
                For iDevice = 1 To oChannel.colDevices.Count
                    oDevice = oChannel.colDevices.Item(iDevice)
                    If oDevice.Id = sDeviceId Then
                        iPos = iDevice
                        Return True
                    End If
                Next
            Next
        Next
        oCommDtm = Nothing
        oChannel = Nothing
        iPos = -1
        Return False
    End Function
    ''' <summary>
    ''' Channel selector for the FDT scan pass, also called by the device selector. In full mode it
    ''' moves to the next comm DTM when the current one's channels are exhausted, skips disabled
    ''' entries, and recurses until a channel is found or comm DTMs run out, which sets
    ''' m_bNoMoreChannels. In selected mode it advances the comm DTM cursor up to m_oSelectedCommDtm
    ''' once and leaves it there, so handlers reading Current see the selected entry; the next
    ''' exhaustion ends the pass.
    ''' </summary>
    Private Function GetNextAvaliableChannel() As clsChannel
        Dim bLoadNextCommDtm As Boolean
        Dim oCommDtm As clsCommDtm
        Dim oChannel As clsChannel

        oCommDtm = Nothing
        oChannel = Nothing
        bLoadNextCommDtm = False
        If m_eChannels Is Nothing = False Then
            If m_eChannels.MoveNext Then
                oChannel = m_eChannels.Current
            Else
                bLoadNextCommDtm = True
            End If
        Else
            bLoadNextCommDtm = True
        End If
        If bLoadNextCommDtm Then
            If Not m_bScanOnlySelected Then
                If m_eCommDtms.MoveNext Then
                    oCommDtm = m_eCommDtms.Current
                    m_eChannels = oCommDtm.Channels.GetEnumerator
                    If oCommDtm.Disabled Then
                        m_eChannels = Nothing
                        oChannel = GetNextAvaliableChannel()
                    End If
                Else
                    m_bNoMoreChannels = True
                End If
            Else
                If m_bSelectedProcessed = False Then
                    While m_eCommDtms.MoveNext
                        oCommDtm = m_eCommDtms.Current
                        If oCommDtm Is m_oSelectedCommDtm Then
                            Exit While
                        End If
                    End While
                    m_bSelectedProcessed = True
                    If oCommDtm Is Nothing = False Then
                        m_eChannels = oCommDtm.Channels.GetEnumerator
                    End If
                Else
                    m_bNoMoreChannels = True
                End If
            End If
        End If
        If Not m_bNoMoreChannels Then
            If oChannel Is Nothing Then
                oChannel = GetNextAvaliableChannel()
            End If
        End If
        Return oChannel
    End Function
    ''' <summary>
    ''' Reads the channel list from the DTM object behind the node through the shared m_oFDT.Dtm
    ''' slot, which is cleared again afterwards. Each channel takes the id of the child node whose
    ''' caption equals its name; a channel with no such child gets no id here. Nothing happens when
    ''' the node has no object.
    ''' </summary>
    Private Function GetChannels(ByVal sId As String, ByRef oCommDtm As clsCommDtm) As Boolean
        Dim iChannel As Integer
        Dim oChannel As clsChannel
        Dim oChildProjectNode As PWID.IPACTwareProjectNode
        Dim oProjectNode As PWID.IPACTwareProjectNode
        Dim oObject As Object

        oProjectNode = GetProjectNode(sId)
        oObject = oProjectNode.ObjectPointer
        If oObject Is Nothing = False Then
            m_oFDT.Dtm = oObject
            oCommDtm.Channels = m_oFDT.GetChannels()
            If oCommDtm.Channels.Count > 0 Then
                For Each oChannel In oCommDtm.Channels
                    For iChannel = 1 To oProjectNode.Childs.Count
                        oChildProjectNode = oProjectNode.Childs.Item(iChannel)
                        If oChannel.Name = oChildProjectNode.Caption Then
                            oChannel.Id = oChildProjectNode.id
                            Exit For
                        End If
                    Next
                Next
            End If

            m_oFDT.Dtm = Nothing
        End If
    End Function
    ''' <summary>
    ''' Selector for the comm DTM connection pass. It returns the next enabled entry, or in selected
    ''' mode the selected one once. When entries run out it sets m_bNoMoreCommDtms and returns
    ''' Nothing, which OnGetNextCommDtm checks before using the result.
    ''' </summary>
    Private Function GetNextAvaliableCommDtm() As clsCommDtm
        Dim oCommDtm As clsCommDtm

        If m_bScanOnlySelected = False Then
            If m_eCommDtms Is Nothing = False Then
                If m_eCommDtms.MoveNext Then
                    oCommDtm = m_eCommDtms.Current
                    If oCommDtm.Disabled Then
                        oCommDtm = GetNextAvaliableCommDtm()
                    End If
                Else
                    m_bNoMoreCommDtms = True
                End If
            End If
        Else
            If m_bSelectedProcessed = False Then
                While m_eCommDtms.MoveNext
                    oCommDtm = m_eCommDtms.Current
                    If oCommDtm Is m_oSelectedCommDtm Then
                        Exit While
                    End If
                End While
                m_bSelectedProcessed = True
            Else
                m_bNoMoreCommDtms = True
            End If
        End If
        Return oCommDtm
    End Function

    ''' <summary>
    ''' End-of-pass helpers. Each raises its pass's finished event, resets the end flags (and the
    ''' counter for the device passes), and detaches its handler so later passes' results do not
    ''' reach it.
    ''' </summary>
    Private Sub OnNoMoreChannels()
        RaiseEvent OnFdtScanFinished()
        m_bNoMoreChannels = False
        m_bNoMoreDevices = False
        RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextChannel
    End Sub
    Private Sub OnNoMoreDevices()
        RaiseEvent OnOnlineScanFinished()
        m_bNoMoreChannels = False
        m_bNoMoreDevices = False
        m_cDevicesProcessed = 0
        RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextDevice
    End Sub

    Private Sub OnNoMoreConnectingDevices()
        RaiseEvent OnDtmsConnectionFinished()
        m_bNoMoreChannels = False
        m_bNoMoreDevices = False
        m_cDevicesProcessed = 0
        RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextConnectingDevice
    End Sub
    Private Sub OnNoMoreAddingDevices()
        RaiseEvent OnAddProjectFinished()
        m_bNoMoreChannels = False
        m_bNoMoreDevices = False
        m_cDevicesProcessed = 0
        RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextAddingDevice
    End Sub
    Private Sub OnNoMoreUploadDevices()
        RaiseEvent OnDtmsUploadFinished()
        m_bNoMoreChannels = False
        m_bNoMoreDevices = False
        m_cDevicesProcessed = 0
        RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextUploadDevice
    End Sub
    Private Sub OnNoMoreCommDtms()
        RaiseEvent OnComDtmsConnectionFinished()
        m_bNoMoreCommDtms = False
        RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextCommDtm
    End Sub
#End Region

#Region "Public Scan"
    ''' <summary>
    ''' Queues the channel selector. The timeout timer is stopped first, because the next channel
    ''' scan starts it again.
    ''' </summary>
    Private Sub GetNextScanItem()
        Dim oDelegate As delGetNextChannel
        StopTimeOutTimer(False)
        oDelegate = AddressOf GetNextAvaliableChannel
        m_bHardReset = False
        m_oAsynchronizer.StartAsyncMethod(oDelegate, Nothing, Nothing, "BO::GetNextAvaliableChannel")
    End Sub

    Private Sub GetNextDeviceScanItem()
        Dim oDelegate As delGetNextDevice
        oDelegate = AddressOf GetNextAvaliableDevice
        m_bHardReset = False
        m_oAsynchronizer.StartAsyncMethod(oDelegate, Nothing, Nothing, "BO::GetNextAvaliableDevice")
    End Sub
    Private Sub GetNextCommDtm()
        Dim oDelegate As delGetNextCommDtm
        oDelegate = AddressOf GetNextAvaliableCommDtm
        m_bHardReset = False
        m_oAsynchronizer.StartAsyncMethod(oDelegate, Nothing, Nothing, "BO::GetNextAvaliableCommDtm")
    End Sub

#End Region
#End Region


#Region "public"

    ''' <summary>
    ''' Begins a full scan by clearing the cancel flag, the matching-error flag and both counters.
    ''' m_bSelectedProcessed is reset here, while m_bScanOnlySelected, set by OnCommDtmScan, is left
    ''' as it is.
    ''' </summary>
    Public Sub StartScan()
        m_bScanStarted = True
        m_bScanCanceled = False
        m_bHasMatchingErrors = False
        m_cDevicesProcessed = 0
        m_iNumFoundDevices = 0
        Config_AddManual = False
        m_bSelectedProcessed = False
        RaiseEvent OnScanStarted()
    End Sub
    ''' <summary>
    ''' Begins a manual apply of existing scan results. The found-device count and the cancel flag
    ''' are kept, and Config_AddManual forces the add pass to run.
    ''' </summary>
    Public Sub StartApply()
        m_bScanStarted = True
        Config_AddManual = True
        m_cDevicesProcessed = 0
        m_bSelectedProcessed = False
        RaiseEvent OnApplyStarted()
    End Sub

    ''' <summary>
    ''' Resets the scan state and the enumerators without raising an event; shared by FinishScan and
    ''' the hard cancel.
    ''' </summary>
    Private Sub FinishScanInt()
        m_bScanStarted = False
        m_bSelectedProcessed = False
        m_bDtmConnection = False
        m_cDevicesProcessed = 0
        m_bScanOnlySelected = False
        m_oSelectedCommDtm = Nothing
        m_eDevices = Nothing
        m_eCommDtms = Nothing
        m_eChannels = Nothing
    End Sub

    Public Sub FinishScan()
        FinishScanInt()
        RaiseEvent OnScanFinished()
    End Sub

    ''' <summary>
    ''' Starts the online data pass. OnGetNextDevice requests each device's data, and
    ''' m_oFDT_OnOnlineGetData matches the result and queues the next device.
    ''' </summary>
    Public Function StartOnlineScan() As Boolean
        m_bSelectedProcessed = False
        AddHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextDevice
        m_eCommDtms = Nothing
        m_eCommDtms = m_colCommDtms.GetEnumerator
        m_eChannels = Nothing
        m_eDevices = Nothing
        m_cDevicesProcessed = 0
        GetNextDeviceScanItem()
    End Function

    ''' <summary>
    ''' Starts the channel scan pass. OnGetNextChannel starts a scan per channel, and the scan
    ''' response, or a stopped scan, queues the next channel.
    ''' </summary>
    Public Function StartFDTScan() As Boolean
        m_cDevicesProcessed = 0
        m_bNoMoreChannels = False
        m_bSelectedProcessed = False
        AddHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextChannel
        m_eCommDtms = m_colCommDtms.GetEnumerator
        m_eChannels = Nothing
        m_eDevices = Nothing
        GetNextScanItem()
    End Function

    ''' <summary>
    ''' Starts the comm DTM connection pass when AutoConnectBeforeScan is on; otherwise it raises
    ''' the finished event at once so listeners can move on. Returns False when canceled, without
    ''' any event, and when skipped.
    ''' </summary>
    Public Function StartConnectCommDTMs() As Boolean
        m_bSelectedProcessed = False
        m_cDevicesProcessed = 0
        If m_bScanCanceled Then
            Return False
        End If
        If Config_AutoConnectBeforeScan And Not m_bScanCanceled Then
            m_bNoMoreCommDtms = False
            m_bDtmConnection = False
            AddHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextCommDtm
            m_eCommDtms = m_colCommDtms.GetEnumerator()
            GetNextCommDtm()
        Else
            RaiseEvent OnComDtmsConnectionFinished()
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets m_bDtmConnection for the whole pass; it stays set until FinishScanInt or CancelRequest
    ''' clears it. Without AutoConnectAfterScan the finished event is raised at once.
    ''' </summary>
    Public Function StartConnectFoundDevices() As Boolean
        If m_bScanCanceled Then
            Return False
        End If
        m_bSelectedProcessed = False
        m_cDevicesProcessed = 0
        m_bNoMoreDevices = False
        m_bNoMoreChannels = False
        m_bDtmConnection = True
        If Config_AutoConnectAfterScan And Not m_bScanCanceled Then
            AddHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextConnectingDevice
            m_eCommDtms = Nothing
            m_eCommDtms = m_colCommDtms.GetEnumerator
            m_eChannels = Nothing
            m_eDevices = Nothing
            m_cDevicesProcessed = 0
            GetNextDeviceScanItem()
        Else
            RaiseEvent OnDtmsConnectionFinished()
        End If
    End Function

    ''' <summary>
    ''' Upload pass over all found devices that have a project node, run only when AutoUpload is on;
    ''' otherwise the finished event is raised at once.
    ''' </summary>
    Function StartUploadFoundDevices() As Boolean
        If m_bScanCanceled Then
            Return False
        End If
        m_bSelectedProcessed = False
        m_bNoMoreDevices = False
        m_bNoMoreChannels = False
        m_cDevicesProcessed = 0
        If Config_AutoUpload And Not m_bScanCanceled Then
            AddHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextUploadDevice
            m_eCommDtms = Nothing
            m_eCommDtms = m_colCommDtms.GetEnumerator
            m_eChannels = Nothing
            m_eDevices = Nothing
            m_cDevicesProcessed = 0
            GetNextDeviceScanItem()
        Else
            RaiseEvent OnDtmsUploadFinished()
        End If
    End Function

    Function StartAddDtms() As Boolean
        If m_bScanCanceled Then
            Return False
        End If
        m_bSelectedProcessed = False
        m_bNoMoreDevices = False
        m_bNoMoreChannels = False
        m_cDevicesProcessed = 0
        ' And binds tighter than Or, so this reads AutoAddFound Or (AddManual And Not canceled).
        ' Canceled requests have already returned above, so either setting starts the pass.
        If Config_AutoAddFound Or Config_AddManual And Not m_bScanCanceled Then
            AddHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextAddingDevice
            m_eCommDtms = Nothing
            m_eCommDtms = m_colCommDtms.GetEnumerator
            m_eChannels = Nothing
            m_eDevices = Nothing
            GetNextDeviceScanItem()
        Else
            RaiseEvent OnAddProjectFinished()
        End If
    End Function
    ''' <summary>
    ''' Saves the project under Config_ProjectName only during a running, full, uncanceled scan with
    ''' SaveAs on. OnProjectSaved is raised here when the save is skipped or SaveProject returns
    ''' False; after a True result it comes only through OnProjSaved.
    ''' </summary>
    Function StartSave() As Boolean
        m_bSelectedProcessed = False
        m_cDevicesProcessed = 0
        If m_bScanCanceled Then
            Return False
        End If
        If Config_SaveAs And Config_ProjectName <> "" And _
            m_bScanStarted And m_bScanOnlySelected = False And _
            Not m_bScanCanceled Then
            ' The flag makes SaveData leave the settings out while the host saves.
            m_bAutoSaving = True
            If Not PWBOAction.SaveProject(Config_ProjectName) Then
                RaiseEvent OnProjectSaved()
            End If
            m_bAutoSaving = False
        Else
            RaiseEvent OnProjectSaved()
        End If

    End Function

    ''' <summary>
    ''' A soft cancel clears m_bScanStarted and stops pending FDT work, so the running pass's next
    ''' handler call sees no scan and ends it through its OnNoMore method. A hard cancel also
    ''' detaches every pass handler, resets the scan state, restarts the asynchronizer and sets
    ''' m_bScanCanceled. That flag makes StartConnectCommDTMs, StartConnectFoundDevices,
    ''' StartUploadFoundDevices, StartAddDtms and StartSave return False until StartScan runs.
    ''' </summary>
    Public Sub CancelRequest(Optional ByVal bHardReset As Boolean = False)
        m_bScanStarted = False
        m_bDtmConnection = False
        StopTimeOutTimer(False)
        Dim sMessage As String
        sMessage = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.CancelCurrentOperation)
        RaiseEvent OnProgress(sMessage, "", 0, False)
        CancelPendingRequest(False, bHardReset)

        If bHardReset Then
            RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextChannel
            RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextUploadDevice
            RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextAddingDevice
            RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextConnectingDevice
            RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextDevice
            RemoveHandler m_oAsynchronizer.OnExecutionFinished, AddressOf OnGetNextCommDtm

            FinishScanInt()
            m_oAsynchronizer.StopManager()
            m_oAsynchronizer.ResetManager()
            m_bScanCanceled = True
            RaiseEvent OnScanCancel()
        End If

    End Sub

    ''' <summary>
    ''' Restarts the timeout from zero, giving a pending step another full period.
    ''' </summary>
    Public Sub WaitMore()
        StartTimeOutTimer()
    End Sub

    ''' <summary>
    ''' On a soft cancel, if the current comm DTM's node has a DTM object whose catalogue name and
    ''' vendor equal one fixed pair, its FDT scan is stopped directly; lookup errors are swallowed.
    ''' The channel scan and the online data reads are then always stopped, with bGenerateEvents
    ''' passed on.
    ''' </summary>
    Public Sub CancelPendingRequest(ByVal bGenerateEvents As Boolean, ByVal bHardReset As Boolean)
        Try
            Dim oCommDtm As clsCommDtm
            If Not m_eCommDtms Is Nothing Then
                If Not m_eCommDtms.Current Is Nothing And Not bHardReset Then
                    oCommDtm = m_eCommDtms.Current
                    If Not oCommDtm Is Nothing Then
                        Dim oProjectNode As PWID.IPACTwareProjectNode
                        oProjectNode = GetProjectNode(oCommDtm.Id)
                        If Not oProjectNode Is Nothing Then
                            Dim oObject As Object
                            oObject = oProjectNode.ObjectPointer
                            If oObject Is Nothing = False Then
                                If oProjectNode.CatalogueObject.Name.ToUpper = "HART COMMUNICATION" And oProjectNode.CatalogueObject.Vendor.ToUpper = "CODEWRIGHTS GMBH" Then
                                    m_oFDT.StopFdtScan(oObject)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        m_oFDT.StopScanChannel(bGenerateEvents, bHardReset)

        m_oFDT.StopGetOnlineData(bGenerateEvents)
    End Sub

    ''' <summary>
    ''' Stops and drops the asynchronizer before raising OnAddinFinalizing; errors are swallowed.
    ''' </summary>
    Public Sub CloseMainWindowRequest()
        Try

            If m_oAsynchronizer Is Nothing = False Then
                m_oAsynchronizer.StopManager()
                m_oAsynchronizer.ResetManager()
                m_oAsynchronizer = Nothing
            End If
        Catch ex As Exception
            ex = Nothing
        End Try
        RaiseEvent OnAddinFinalizing()
    End Sub
#End Region


#Region "Match stuff"
    ''' <summary>
    ''' Compares the first space-separated token of the scanned manufacturer id and device type with
    ''' the DTM's values; empty tokens never match. Both equal gives MATCH_SUCCEEDED, only one gives
    ''' MATCH_MANUFACTURER_ONLY or MATCH_DEVICE_ONLY, and neither gives MATCH_FAILED. Example: a
    ''' scanned type "12 extra" against a DTM type 12 counts as a device type match.
    ''' </summary>
    Private Function IsDeviceMatch(ByVal oDevice As clsDevice, ByVal oDtmInfo As clsDtm)
        Dim bManufacturerId As Boolean = False, _
            bDeviceType As Boolean = False
        Dim iPos As Integer, iReturn As Integer
        Dim sbm_oResult As String

        sbm_oResult = oDevice.OnlineScan_ManufacturerId
        iPos = sbm_oResult.IndexOf(" ")
        If iPos <> -1 Then
            sbm_oResult = sbm_oResult.Substring(0, iPos)
        End If
        If sbm_oResult = oDtmInfo.ManufacturerId And sbm_oResult <> "" Then
            bManufacturerId = True
        End If

        sbm_oResult = oDevice.OnlineScan_DeviceType
        iPos = sbm_oResult.IndexOf(" ")
        If iPos <> -1 Then
            sbm_oResult = sbm_oResult.Substring(0, iPos)
        End If
        If sbm_oResult = oDtmInfo.DeviceType And sbm_oResult <> "" Then
            bDeviceType = True
        End If

        iReturn = MATCH_FAILED
        If bManufacturerId And bDeviceType Then
            iReturn = MATCH_SUCCEEDED
        Else
            If bManufacturerId Then
                iReturn = MATCH_MANUFACTURER_ONLY
            End If
            If bDeviceType Then
                iReturn = MATCH_DEVICE_ONLY
            End If
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Tries every HART DTM in the catalogue against the scanned device. Full matches go to
    ''' RelatedDTMs, and SetMatchingDtm re-ranks after each one. Partial matches go to
    ''' BadRelatedDTMs and mark the device Poor only while no full match exists, so a later full
    ''' match still wins. Each candidate gets a FullName of &lt;short address&gt; plus the DTM name.
    ''' Catalogue lookup failures are swallowed.
    ''' </summary>
    Private Function MatchDevice(ByRef oDevice As clsDevice) As Boolean
        Dim oCatalogueNodeCollection As PWID.IPACTwareCatalogueNodeCollection
        Dim bMatchFound As Boolean
        Dim i As Integer, iState As Integer
        Dim oCatalogueNode As PWID.IPACTwareCatalogueNode
        Dim oDtmInfo As clsDtm

        Try
            oCatalogueNodeCollection = PWBO.Catalogue
        Catch
        End Try
        ' Quality starts at NoFound, so a device with no candidate at all ends that way.
        oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.NoFound
        bMatchFound = False
        If Not oCatalogueNodeCollection Is Nothing Then
            For i = 1 To oCatalogueNodeCollection.Count
                Try
                    oCatalogueNode = oCatalogueNodeCollection.Item(i)
                Catch
                End Try
                If Not oCatalogueNode Is Nothing Then
                    oDtmInfo = New clsDtm
                    oDtmInfo.FdtDtmInfo = oCatalogueNode.DeviceTypeid
                    m_oFDT.GetDtmInformation(oDtmInfo, False)
                    If m_oFDT.IsHartDtm(oDtmInfo) Then
                        oDtmInfo.CatalogObject = oCatalogueNode
                        oDtmInfo.Description = oCatalogueNode.Description
                        oDtmInfo.Icon = oCatalogueNode.Icon
                        oDtmInfo = Nothing
                        oDtmInfo = New clsDtm
                        oDtmInfo.FdtDtmInfo = oCatalogueNode.DeviceTypeid
                        m_oFDT.GetDtmInformation(oDtmInfo, False)

                        oDtmInfo.CatalogObject = oCatalogueNode
                        oDtmInfo.Description = oCatalogueNode.Description
                        oDtmInfo.Icon = oCatalogueNode.Icon

                        iState = IsDeviceMatch(oDevice, oDtmInfo)

                        If iState > -1 Then
                            oDtmInfo.FullName = "<" + oDevice.FdtScan_ShortAddress + "> " + oDtmInfo.Name
                            If iState = MATCH_SUCCEEDED Then
                                oDevice.RelatedDTMs.Add(oDtmInfo)
                                SetMatchingDtm(oDevice)
                            Else
                                oDevice.BadRelatedDTMs.Add(oDtmInfo)
                                If oDevice.RelatedDTMs.Count = 0 Then
                                    oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.Poor
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' NoFound, Poor and BestUnknown results set the shared matching-error flag; Best and
        ' BestByDevRevLev do not.
        If oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.NoFound Or oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.Poor Then
            m_bHasMatchingErrors = True
        End If
        If oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.BestUnknown Then
            m_bHasMatchingErrors = True
        End If

        Return bMatchFound
    End Function

    ''' <summary>
    ''' Picks MostCorrectDTM and its quality. A single full match is Best. Among several, the first
    ''' whose sub device type equals the scanned one is Best and ends the search. Failing that, the
    ''' first whose sub device type equals the scanned device revision level gives BestByDevRevLev.
    ''' Otherwise the first full match is BestUnknown, lowered to Poor when a scanned sub device
    ''' type exists and differs. Without full matches, the first partial match is Poor, else the
    ''' result is NoFound.
    ''' </summary>
    Public Sub SetMatchingDtm(ByVal oDevice As clsDevice)
        Dim iDTM As Integer
        Dim oDtm As clsDtm

        If oDevice Is Nothing = False Then
            If oDevice.RelatedDTMs.Count > 0 Then
                If oDevice.RelatedDTMs.Count = 1 Then
                    oDevice.MostCorrectDTM = oDevice.RelatedDTMs.Item(1)
                    oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.Best
                Else
                    oDevice.MostCorrectDTM = Nothing
                    ' Example: candidates with sub types 1, 2 and 3, a scanned sub type of 3 and a
                    ' revision of 2. The second candidate first gives BestByDevRevLev, then the
                    ' third replaces it as Best.
                    For iDTM = 1 To oDevice.RelatedDTMs.Count
                        oDtm = oDevice.RelatedDTMs.Item(iDTM)
                        If oDtm.SubDeviceType = oDevice.OnlineScan_SubDeviceType Then
                            oDevice.MostCorrectDTM = oDtm
                            oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.Best
                            Exit For
                        Else
                            If oDevice.MostCorrectDTM Is Nothing Then
                                If oDtm.SubDeviceType = oDevice.OnlineScan_DeviceRevisionLevel Then
                                    oDevice.MostCorrectDTM = oDtm
                                    oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.BestByDevRevLev
                                End If
                            End If
                        End If
                    Next
                    If oDevice.MostCorrectDTM Is Nothing Then
                        oDevice.MostCorrectDTM = oDevice.RelatedDTMs.Item(1)
                        oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.BestUnknown
                        If oDevice.OnlineScan_SubDeviceType <> "" Then
                            If oDevice.OnlineScan_SubDeviceType <> oDevice.MostCorrectDTM.SubDeviceType Then
                                oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.Poor
                            End If
                        End If
                    End If
                End If
            Else
                If oDevice.BadRelatedDTMs.Count > 0 Then
                    oDevice.MostCorrectDTM = oDevice.BadRelatedDTMs.Item(1)
                    oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.Poor
                Else
                    oDevice.MostCorrectDTM = Nothing
                    oDevice.MatchingQuality = PWHARTScan.enumMatchingQuality.NoFound
                End If
            End If
        End If
    End Sub

#End Region


#Region "timeout"

    ''' <summary>
    ''' Replaces any running timer with one that first fires after 10 s and then every 2.5 s, using
    ''' a fresh state token. Example: OnTimeOutStarted at 10 s, OnTimeOutProgress from 12.5 s to 30
    ''' s (ticks 0 to 7), then expiry at 32.5 s.
    ''' </summary>
    Private Sub StartTimeOutTimer()
        StopTimeOutTimer(False)
        m_bTimeOut = False
        SyncLock m_oTimeOutLock
            m_oTimeOutState = New Object
            m_tmrTimeOut = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf OnCallTimeOut), m_oTimeOutState, 10000, 2500)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Given a state, it disposes only if that state is still current, so a late callback of a
    ''' replaced timer cannot dispose the new one; Nothing disposes unconditionally. Returns False
    ''' only for a stale state.
    ''' </summary>
    Private Function DisposeTimeOutTimer(ByVal oState As Object) As Boolean
        SyncLock m_oTimeOutLock
            If oState IsNot Nothing AndAlso oState IsNot m_oTimeOutState Then Return False
            If Not m_tmrTimeOut Is Nothing Then
                m_tmrTimeOut.Dispose()
                m_bTimeOut = False
                m_tmrTimeOut = Nothing
            End If
            m_oTimeOutState = Nothing
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Always raises OnTimeOutHide, so a shown timeout indicator closes; OnTimeOutFinished is
    ''' raised only on request.
    ''' </summary>
    Private Sub StopTimeOutTimer(ByVal bRaiseEvent As Boolean)
        DisposeTimeOutTimer(Nothing)
        If bRaiseEvent Then
            RaiseEvent OnTimeOutFinished()
        End If
        RaiseEvent OnTimeOutHide()
    End Sub

#End Region
    ''' <summary>
    ''' Inserts a project node for the device's best DTM under the channel, tagged with a new GUID
    ''' reference stored in m_colRefId. If the device already has a node, OnNodeAdded is called
    ''' directly with it. Returns False when the device has no best DTM or the host refuses the
    ''' insert, after dropping the reference. The add pass then moves on at once, while a True
    ''' result waits for OnNodeAdded.
    ''' </summary>
    Public Function InstantiateDtm(ByVal sChannelId As String, ByVal oDevice As clsDevice) As Boolean
        Dim bAdded As Boolean
        bAdded = False
        If Not oDevice.MostCorrectDTM Is Nothing Then
            Dim sRefId As String
            Dim sDESCId As String
            Dim oProjectNode As PWID.IPACTwareProjectNode
            sRefId = clsGuid.GetGuid()
            sDESCId = CType(oDevice.MostCorrectDTM.CatalogObject, IPACTwareDescriptor).id
            m_colRefId.Add(oDevice, sRefId)
            oProjectNode = GetProjectNode(oDevice.Id)
            If Not oProjectNode Is Nothing Then
                bAdded = True
                OnNodeAdded(sRefId, oDevice.Id)
            Else
                bAdded = PWBO.Project.AddProjectNode(sChannelId, "", sDESCId, sRefId)
            End If

            If bAdded = False Then
                m_colRefId.Remove(sRefId)
            End If
        End If
        Return bAdded
    End Function

#Region "IPACTwareProjectEvents"
    ''' <summary>
    ''' Stops receiving node events from the deleted node before dropping it from the local tree.
    ''' </summary>
    Public Sub OnNodeDeleted(ByVal sNodeId As String)
        Dim oProjectNode As PWID.IPACTwareProjectNode
        oProjectNode = GetProjectNode(sNodeId)
        If Not oProjectNode Is Nothing Then
            oProjectNode.RemoveEventSink(Me)
        End If
        DeleteProjectNode(sNodeId)
    End Sub

    ''' <summary>
    ''' Passes the change to ConnectProjectNode, which may advance the comm DTM or device connection
    ''' pass; OnNodeDisconnected does the same for disconnects.
    ''' </summary>
    Public Sub OnNodeConnected(ByVal sNodeId As String)
        Dim oProjectNode As PWID.IPACTwareProjectNode
        oProjectNode = GetProjectNode(sNodeId)
        If Not oProjectNode Is Nothing Then
            ConnectProjectNode(oProjectNode, True)
        End If
    End Sub

    Public Sub OnNodeUploaded(ByVal sNodeId As String)
        If m_bScanStarted = True Then
        End If
    End Sub

    Public Sub OnNodeDisconnected(ByVal sNodeId As String)
        Dim oProjectNode As PWID.IPACTwareProjectNode
        oProjectNode = GetProjectNode(sNodeId)
        If Not oProjectNode Is Nothing Then
            ConnectProjectNode(oProjectNode, False)
        End If
    End Sub


    ''' <summary>
    ''' A known reference completes an insert from InstantiateDtm: the node gets the device's short
    ''' address, the device takes the node id and is marked Added, and a running scan queues the
    ''' next device. An unknown reference means a node added some other way; it is subscribed for
    ''' node events and offered to AddProjectNode as a possible comm DTM.
    ''' </summary>
    Public Sub OnNodeAdded(ByVal sRef As String, ByVal sNodeId As String)
        Dim oDevice As clsDevice
        Dim oProjectNode As PWID.IPACTwareProjectNode
        Try
            oDevice = m_colRefId.Item(sRef)
            m_colRefId.Remove(sRef)
        Catch ex As Exception
        End Try
        oProjectNode = GetProjectNode(sNodeId)
        ' Plain channel nodes are ignored. The ref entry has already been removed by this point.
        If oProjectNode.Typ = PACTwareEnumProjectNodeTyp.ID_CHANNEL Then
            Exit Sub
        End If
        If Not oDevice Is Nothing Then
            SetDtmAddress(sNodeId, oDevice.FdtScan_ShortAddress)
            oDevice.Added = True
            oDevice.Id = sNodeId
            If m_bScanStarted = True Then
                GetNextDeviceScanItem()
            End If
        Else
            oProjectNode.AddEventSink(Me)
            AddProjectNode(oProjectNode)
        End If
        oProjectNode = Nothing
    End Sub
    ''' <summary>
    ''' Raised only during a scan, completing a save started by StartSave.
    ''' </summary>
    Public Sub OnProjSaved()
        If m_bScanStarted Then
            RaiseEvent OnProjectSaved()
        End If
    End Sub
#End Region

#Region "private"
    ''' <summary>
    ''' Hands the short address to the FDT helper for the node's DTM object. Returns False when the
    ''' node or its object is missing or anything throws.
    ''' </summary>
    Private Function SetDtmAddress(ByVal sDtmId As String, ByVal sAddr As String) As Boolean
        Dim bSuccess As Boolean
        Dim oObject As Object

        bSuccess = False
        Dim oProjectNode As PWID.IPACTwareProjectNode

        Try
            oProjectNode = GetProjectNode(sDtmId)
            If Not oProjectNode Is Nothing Then
                oObject = oProjectNode.ObjectPointer
                If oObject Is Nothing = False Then
                    bSuccess = m_oFDT.SetDtmAddress(oObject, sAddr)
                End If

            End If
        Catch
        End Try
        Return bSuccess
    End Function
#End Region

#Region "the standards"

    ''' <summary>
    ''' The collections and the FDT helper exist from construction on; the asynchronizer must be
    ''' supplied later through Asyncronizer.
    ''' </summary>
    Public Sub New()
        m_colCommDtms = New Collection
        m_oFDT = New clsFDT12
        modFDT12Utils.Init()
        m_colRefId = New Collection
        m_bDtmConnection = False
        m_oAdditionalScanXml = New clsXml
    End Sub

    ''' <summary>
    ''' Clears all entries, destroys the FDT helper and drops the state, after which the instance
    ''' can no longer scan.
    ''' </summary>
    Public Sub Destroy()

        ClearCommDTMs()
        m_colCommDtms = Nothing

        If m_oFDT Is Nothing = False Then
            m_oFDT.Destroy()
        End If
        m_oFDT = Nothing

        m_bScanStarted = False

        m_colRefId = Nothing
        m_oAdditionalScanXml = Nothing
    End Sub

#Region "TimeOut"

    ''' <summary>
    ''' Ignores callbacks that carry an old token. The first accepted callback enters the timeout
    ''' phase; later ones report progress and count ticks. Once more than 7 ticks have passed, the
    ''' timer is disposed, the timeout is announced as finished and hidden, and m_bHardReset is set.
    ''' DisposeTimeOutTimer checks the token again under the lock, in case the timer was replaced in
    ''' the meantime.
    ''' </summary>
    Private Sub OnCallTimeOut(ByVal state As Object)
        If state IsNot m_oTimeOutState Then Exit Sub

        If m_bTimeOut Then
            If m_iTimeOutTicks > 7 Then
                If DisposeTimeOutTimer(state) Then
                    RaiseEvent OnTimeOutFinished()
                    RaiseEvent OnTimeOutHide()
                    m_bHardReset = True
                End If
            Else
                RaiseEvent OnTimeOutProgress()
                m_iTimeOutTicks += 1
            End If
        Else
            m_bTimeOut = True
            m_iTimeOutTicks = 0
            RaiseEvent OnTimeOutStarted()
        End If
    End Sub
#End Region

#Region "CommDTM events"
    ''' <summary>
    ''' Handlers wired to each comm DTM entry in AddProjectNode; a connect request goes through
    ''' ConnectCommDtm.
    ''' </summary>
    Private Sub OnCommDtmNodeConnected(ByVal oCommDtm As clsNodeExt)
        ConnectCommDtm(oCommDtm)
    End Sub

    ''' <summary>
    ''' Finds the entry by reference and deletes it by position.
    ''' </summary>
    Private Sub OnCommDtmNodeRemoved(ByVal oCommDtm As clsNodeExt)
        Dim i As Integer
        Dim oCommDtmItem As clsNodeExt
        For i = 1 To m_colCommDtms.Count
            oCommDtmItem = m_colCommDtms.Item(i)
            If oCommDtmItem Is oCommDtm Then
                Exit For
            End If
        Next
        DeleteCommDtm(i)
    End Sub

    Private Sub OnCommDtmNodeExcluded(ByVal oCommDtm As clsNodeExt)
        RaiseEvent OnCommDtmUpdated(oCommDtm)
    End Sub

    ''' <summary>
    ''' Restricts the selectors to this entry and resets the single-visit guard before announcing a
    ''' manual scan; OnCommDtmApply does the same for a manual apply.
    ''' </summary>
    Private Sub OnCommDtmScan(ByVal oCommDtm As clsNodeExt)
        m_oSelectedCommDtm = oCommDtm
        m_bScanOnlySelected = True
        m_bSelectedProcessed = False
        RaiseEvent OnManualScanStarted()
    End Sub

    Private Sub OnCommDtmApply(ByVal oCommDtm As clsNodeExt)
        m_oSelectedCommDtm = oCommDtm
        m_bScanOnlySelected = True
        m_bSelectedProcessed = False
        RaiseEvent OnManualApplyStarted()
    End Sub
    ''' <summary>
    ''' Answers with the node's Loaded flag, or False when the node is gone.
    ''' </summary>
    Private Sub OnCommDtmInstantiatedStatus(ByRef oCommDtm As clsCommDtm, ByRef bInstantiated As Boolean)
        Dim oProjectNode As PWID.IPACTwareProjectNode
        oProjectNode = GetProjectNode(oCommDtm.Id)
        bInstantiated = False
        If oProjectNode Is Nothing = False Then
            bInstantiated = oProjectNode.Loaded
        End If
        oProjectNode = Nothing
    End Sub
#End Region

#Region "Device events"
    Private Sub OnDeviceNodeConnected(ByVal oDtm As clsNodeExt)
        ConnectDtm(oDtm)
    End Sub

    ''' <summary>
    ''' Deletes the device from its channel if it is still in the tree.
    ''' </summary>
    Private Sub OnDeviceNodeRemoved(ByVal oDtm As clsNodeExt)
        Dim bSuccess As Boolean
        Dim iPos As Integer
        Dim oChannel As clsChannel
        Dim oCommDtm As clsCommDtm
        bSuccess = FindDeviceInTree(oDtm.Id, oCommDtm, oChannel, iPos)
        If bSuccess Then
            DeleteDevice(oChannel, iPos)
        End If
        oCommDtm = Nothing
        oChannel = Nothing
    End Sub

    ''' <summary>
    ''' Applying a single device inserts its node under the channel found for it in the tree.
    ''' </summary>
    Private Sub OnDeviceNodeApply(ByVal oDtm As clsNodeExt)
        Dim bSuccess As Boolean
        Dim iPos As Integer
        Dim oChannel As clsChannel
        Dim oCommDtm As clsCommDtm
        bSuccess = FindDeviceInTree(oDtm.Id, oCommDtm, oChannel, iPos)
        If bSuccess Then
            InstantiateDtm(oChannel.Id, oDtm)
        End If
        oCommDtm = Nothing
        oChannel = Nothing
    End Sub

#End Region

#Region "IDtmEvents"
    ''' <summary>
    ''' Result of one channel scan. The returned collection becomes the channel's device list, and
    ''' each device gets its handlers; Nothing becomes an empty collection. The devices found add to
    ''' m_iNumFoundDevices. Lookups use the comm DTM id key and the channel index key. Any failure
    ''' is swallowed, and OnChannelUpdated and the next channel step follow in every case.
    ''' </summary>
    Private Sub m_oFDT_IDtmEvents_OnScanResponse(ByVal sCommDtmId As String, ByVal sChannelIndex As String, ByVal colDevices As Collection) Handles m_oFDT.IDtmEvents_OnScanResponse
        Dim iDevice As Integer
        Dim oChannel As clsChannel
        Dim oCommDtm As clsCommDtm
        Try
            oCommDtm = m_colCommDtms.Item(sCommDtmId)
            oChannel = oCommDtm.Channels.Item(sChannelIndex)

            oChannel.colDevices = colDevices
            If Not oChannel.colDevices Is Nothing Then
                Dim oDevice As clsDevice
                If oChannel.colDevices.Count > 0 Then
                    For iDevice = 1 To oChannel.colDevices.Count
                        oDevice = oChannel.colDevices.Item(iDevice)
                        AddHandler oDevice.OnConnected, AddressOf OnDeviceNodeConnected
                        AddHandler oDevice.OnDeleted, AddressOf OnDeviceNodeRemoved
                        AddHandler oDevice.OnApply, AddressOf OnDeviceNodeApply
                    Next
                End If
                m_iNumFoundDevices = m_iNumFoundDevices + colDevices.Count
            Else
                oChannel.colDevices = New Collection
            End If
            StopTimeOutTimer(False)
        Catch ex As Exception
            ex = Nothing
        End Try
        RaiseEvent OnChannelUpdated(oChannel, oCommDtm)
        GetNextScanItem()
    End Sub

    ''' <summary>
    ''' Every progress report restarts the 10 s timeout, so a scan that keeps reporting never
    ''' reaches expiry. The text names the current comm DTM and channel from the cursors; after a
    ''' cancel it shows the cancel text and starts no timer.
    ''' </summary>
    Private Sub m_oFDT_IDtmEvents_OnProgress(ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Handles m_oFDT.IDtmEvents_OnProgress
        Dim iPercent As Integer
        Dim oCommDtm As clsCommDtm
        Dim oChannel As clsChannel
        Dim sMessage As String

        oCommDtm = m_eCommDtms.Current
        oChannel = m_eChannels.Current
        iPercent = Integer.Parse(CStr(percent))
        StopTimeOutTimer(False)
        If m_bScanStarted Then
            sMessage = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ProgressFdtScan)
            sMessage = sMessage.Replace("[DTM]", oCommDtm.Name)
            sMessage = sMessage.Replace("[CH]", oChannel.Name)
            StartTimeOutTimer()
        Else
            sMessage = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.CancelCurrentOperation)
        End If
        RaiseEvent OnProgress(sMessage, title, iPercent, show)
    End Sub
#End Region

#Region "OnError"
    ''' <summary>
    ''' Logs and raises an FDT error, prefixed with the current comm DTM name and, when a device
    ''' cursor exists, the device's short address. Example: two leading spaces, the comm DTM name, a
    ''' colon, then Address &lt;3&gt;: and the error text.
    ''' </summary>
    Private Sub m_oFDT_OnError(ByVal enumError As clsLanguageMessages.enumErrorMessages) Handles m_oFDT.OnError
        Dim sMessage As String
        Dim oDevice As clsDevice
        Dim oCommDtm As clsCommDtm

        Dim sAddress As String = ""
        If m_eDevices IsNot Nothing Then
            oDevice = CType(m_eDevices.Current, clsDevice)
            If oDevice IsNot Nothing Then sAddress = "Address <" + oDevice.FdtScan_ShortAddress + ">: "
        End If
        oCommDtm = CType(m_eCommDtms.Current, clsCommDtm)
        If oCommDtm Is Nothing = False Then
            sMessage = "  " + oCommDtm.Name + ": " + sAddress + clsLanguageMessages.GetErrorMessage(enumError)
        Else
            sMessage = sAddress + clsLanguageMessages.GetErrorMessage(enumError)
        End If
        PWBOLog.Add(PWAddin, PACTwareEnumLogTyp.ID_LOG_ERROR, sMessage)
        RaiseEvent OnError(sMessage)

    End Sub
#End Region

    ''' <summary>
    ''' Online data result for the current device. On success the device is matched against the
    ''' catalogue and updated; either way the timeout is stopped and the next device is queued.
    ''' </summary>
    Private Sub m_oFDT_OnOnlineGetData(ByVal bResult As Boolean, ByVal oDevice As clsDevice) Handles m_oFDT.OnOnlineGetData
        Dim oDeviceCurr As clsDevice
        StopTimeOutTimer(False)
        If bResult Then
            oDeviceCurr = CType(m_eDevices.Current, clsDevice)
            oDeviceCurr = oDevice
            MatchDevice(oDeviceCurr)
            RaiseEvent OnDeviceUpdated(oDevice)
        End If
        GetNextDeviceScanItem()
    End Sub
    ''' <summary>
    ''' A stopped channel scan, or a stopped online read below, moves its pass on just as a normal
    ''' result would.
    ''' </summary>
    Private Sub m_oFDT_OnScanStopped() Handles m_oFDT.OnScanStopped
        GetNextScanItem()
    End Sub

    Private Sub m_oFDT_OnOnlineScanStopped() Handles m_oFDT.OnOnlineScanStopped
        GetNextDeviceScanItem()
    End Sub

#End Region

#Region "AsyncMethod Callback"
    ''' <summary>
    ''' Asynchronizer errors go to the host log only.
    ''' </summary>
    Private Sub m_oAsynchronizer_OnError(ByVal oMsg As String) Handles m_oAsynchronizer.OnError
        PWBOLog.Add(PWAddin, PACTwareEnumLogTyp.ID_LOG_ERROR, oMsg)
    End Sub

    ''' <summary>
    ''' Handler of the FDT scan pass. For each channel it clears the old devices, starts the timeout
    ''' and requests a scan; the scan response later queues the next step.
    ''' </summary>
    Private Sub OnGetNextChannel(ByVal oResult As Object, ByVal oState As Object)
        Dim oChannel As clsChannel
        Dim oCommDtm As clsCommDtm

        oChannel = CType(oResult, clsChannel)
        oCommDtm = m_eCommDtms.Current
        ' When channels are exhausted or the scan has been stopped, the pass ends here.
        If Not m_bNoMoreChannels And m_bScanStarted Then
            ClearDevices(oChannel)
            StartTimeOutTimer()
            If Not m_oFDT.StartScanChannel(oCommDtm.Id, oChannel) Then
                ' A channel refusing the scan is skipped; the scan goes on with the next one.
                GetNextScanItem()
            Else
                Dim sMessage As String
                sMessage = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ProgressFdtScan)
                sMessage = sMessage.Replace("[DTM]", oCommDtm.Name)
                sMessage = sMessage.Replace("[CH]", oChannel.Name)
                RaiseEvent OnProgress(sMessage, "", 0, True)
            End If
        Else
            OnNoMoreChannels()
        End If
    End Sub

    ''' <summary>
    ''' Handler of the online data pass. A device is requested together with the extra scan XML, and
    ''' the pass waits for m_oFDT_OnOnlineGetData; a missing device or comm DTM skips ahead.
    ''' </summary>
    Private Sub OnGetNextDevice(ByVal oResult As Object, ByVal oState As Object)
        Dim iPercent As Integer
        Dim oDevice As clsDevice
        Dim sMessageStatus As String
        Dim sMessageTitel As String
        Dim oCommDtm As clsCommDtm
        Dim oChannel As clsChannel
        If Not m_bNoMoreDevices And m_bScanStarted Then
            oCommDtm = m_eCommDtms.Current
            If Not oResult Is Nothing And Not oCommDtm Is Nothing Then
                oDevice = CType(oResult, clsDevice)
                oChannel = CType(m_eChannels.Current, clsChannel)

                sMessageStatus = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ProgressOnlineScan)
                sMessageTitel = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ProgressOnlineDeviceInfo)

                sMessageTitel = sMessageTitel.Replace("[CH]", oChannel.Name)
                sMessageTitel = sMessageTitel.Replace("[ADDR]", oDevice.FdtScan_ShortAddress)
                sMessageTitel = sMessageTitel.Replace("[DTM]", oCommDtm.Name)
                ' / yields a Double that is rounded on assignment: 3 of 12 gives 25, and 1 of 8
                ' gives 12.5, rounded to 12.
                iPercent = m_cDevicesProcessed / m_iNumFoundDevices * 100
                RaiseEvent OnProgress(sMessageStatus, sMessageTitel, iPercent, True)
                m_oFDT.AdditionalScan = Config_AdditionalScan

                StartTimeOutTimer()

                m_oFDT.GetOnlineDevicesData(oChannel, oDevice, m_oAdditionalScanXml.OuterXml)
            Else
                GetNextDeviceScanItem()
            End If
        Else
            RaiseEvent OnProgress("", "", 100, False)
            OnNoMoreDevices()
        End If
        m_cDevicesProcessed = m_cDevicesProcessed + 1
    End Sub
    ''' <summary>
    ''' Handler of the comm DTM connection pass; progress counts over all comm DTMs, disabled ones
    ''' included. A sent connect request waits for ConnectProjectNode to queue the next entry;
    ''' otherwise the next one is queued here.
    ''' </summary>
    Private Sub OnGetNextCommDtm(ByVal oResult As Object, ByVal oState As Object)
        Dim iPercent As Integer
        Dim oCommDtm As clsCommDtm
        Dim sMessageStatus As String
        Dim sMessageTitel As String


        oCommDtm = oResult
        If Not m_bNoMoreCommDtms And m_bScanStarted Then
            Dim oProjectNode As PWID.IPACTwareProjectNode
            oProjectNode = GetProjectNode(oCommDtm.Id)
            If Not oProjectNode Is Nothing Then
                sMessageStatus = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConnectCommDtm)
                sMessageTitel = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConnectFoundDtmsInfo)
                sMessageTitel = sMessageTitel.Replace("[DTM]", oProjectNode.Caption)
                iPercent = m_cDevicesProcessed / m_colCommDtms.Count * 100
                RaiseEvent OnProgress(sMessageStatus, sMessageTitel, iPercent, True)
                If Not ConnectCommDtm(oCommDtm) Then
                    GetNextCommDtm()
                End If
            Else
                GetNextCommDtm()
            End If
        Else
            RaiseEvent OnProgress("", "", 100, False)
            OnNoMoreCommDtms()
        End If
        m_cDevicesProcessed = m_cDevicesProcessed + 1
    End Sub
    ''' <summary>
    ''' Handler of the found-device connection pass. Only devices with a project node are connected,
    ''' and a sent request waits for OnNodeConnected.
    ''' </summary>
    Private Sub OnGetNextConnectingDevice(ByVal oResult As Object, ByVal oState As Object)
        Dim iPercent As Integer
        Dim oDevice As clsDevice
        Dim sMessageStatus As String
        Dim sMessageTitel As String

        If Not m_bNoMoreDevices And m_bScanStarted Then
            oDevice = CType(oResult, clsDevice)
            Dim oProjectNode As PWID.IPACTwareProjectNode
            oProjectNode = GetProjectNode(oDevice.Id)
            If Not oProjectNode Is Nothing Then
                sMessageStatus = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConnectFoundDtms)
                sMessageTitel = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConnectFoundDtmsInfo)
                sMessageTitel = sMessageTitel.Replace("[DTM]", oProjectNode.Caption)
                iPercent = m_cDevicesProcessed / m_iNumFoundDevices * 100
                RaiseEvent OnProgress(sMessageStatus, sMessageTitel, iPercent, True)
                If Not ConnectDtm(oDevice) Then
                    GetNextDeviceScanItem()
                End If
            Else
                GetNextDeviceScanItem()
            End If
        Else
            RaiseEvent OnProgress("", "", 100, False)
            OnNoMoreConnectingDevices()
        End If
        m_cDevicesProcessed = m_cDevicesProcessed + 1
    End Sub

    ''' <summary>
    ''' Upload pass handler; every device queues the next one right away, whether it has a node or
    ''' not.
    ''' </summary>
    Private Sub OnGetNextUploadDevice(ByVal oResult As Object, ByVal oState As Object)
        Dim iPercent As Integer
        Dim oDevice As clsDevice
        Dim sMessageStatus As String
        Dim sMessageTitel As String

        If Not m_bNoMoreDevices And m_bScanStarted Then

            oDevice = CType(oResult, clsDevice)
            Dim oProjectNode As PWID.IPACTwareProjectNode
            oProjectNode = GetProjectNode(oDevice.Id)
            If Not oProjectNode Is Nothing Then
                sMessageStatus = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.UploadFoundDtms)
                sMessageTitel = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.UploadFoundDtmsInfo)
                sMessageTitel = sMessageTitel.Replace("[DTM]", oProjectNode.Caption)
                iPercent = m_cDevicesProcessed / m_iNumFoundDevices * 100
                RaiseEvent OnProgress(sMessageStatus, sMessageTitel, iPercent, True)
                UploadDtm(oDevice)
            End If
            GetNextDeviceScanItem()
        Else
            RaiseEvent OnProgress("", "", 100, False)
            OnNoMoreUploadDevices()
        End If
        m_cDevicesProcessed = m_cDevicesProcessed + 1
    End Sub

    ''' <summary>
    ''' Add pass handler. Only devices whose best DTM is rated Best or BestByDevRevLev are inserted;
    ''' the others are skipped. A successful insert waits for OnNodeAdded to queue the next device.
    ''' </summary>
    Private Sub OnGetNextAddingDevice(ByVal oResult As Object, ByVal oState As Object)
        Dim iPercent As Integer
        Dim oDevice As clsDevice, oDtm As clsDtm, oCommDtm As clsCommDtm
        Dim oChannel As clsChannel
        Dim sMessageStatus As String
        Dim sMessageTitel As String

        If Not m_bNoMoreDevices And m_bScanStarted Then
            oDevice = CType(oResult, clsDevice)
            oCommDtm = CType(m_eCommDtms.Current, clsCommDtm)
            oChannel = CType(m_eChannels.Current, clsChannel)
            If Not oDevice.MostCorrectDTM Is Nothing Then
                If oDevice.MatchingQuality = enumMatchingQuality.Best Or oDevice.MatchingQuality = enumMatchingQuality.BestByDevRevLev Then
                    oDtm = CType(oDevice.MostCorrectDTM, clsDtm)
                End If
            End If
            If Not oDtm Is Nothing Then
                sMessageStatus = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConnectFoundDtms)
                sMessageTitel = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConnectFoundDtmsInfo)
                sMessageTitel = sMessageTitel.Replace("[DTM]", oDtm.Name)
                iPercent = m_cDevicesProcessed / m_iNumFoundDevices * 100
                RaiseEvent OnProgress(sMessageStatus, sMessageTitel, iPercent, True)
                If Not oChannel Is Nothing Then
                    If Not InstantiateDtm(oChannel.Id, oDevice) Then
                        GetNextDeviceScanItem()
                    End If
                End If
            Else
                GetNextDeviceScanItem()
            End If
        Else
            RaiseEvent OnProgress("", "", 100, False)
            OnNoMoreAddingDevices()
        End If
        m_cDevicesProcessed = m_cDevicesProcessed + 1
    End Sub
#End Region

#Region "IPACTwareAddinEvents"
    ''' <summary>
    ''' Passes a host language change on to listeners.
    ''' </summary>
    Public Function LanguageUpdated()
        RaiseEvent OnLanguageChanged()
    End Function
#End Region

#Region "IPACTwareProjectNodeEvents"
    ''' <summary>
    ''' Renames the matching comm DTM and stops at the first hit; other nodes are ignored.
    ''' </summary>
    Public Sub OnCaption(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal caption As System.String) Implements PWID.IPACTwareProjectNodeEvents.OnCaption
        Dim oCommDtm As clsCommDtm

        If m_colCommDtms.Count > 0 Then
            Dim oEnumerator As IEnumerator
            oEnumerator = m_colCommDtms.GetEnumerator

            While oEnumerator.MoveNext
                oCommDtm = oEnumerator.Current
                If oCommDtm.Id = descriptor.id Then
                    oCommDtm.Name = caption
                    RaiseEvent OnCommDtmUpdated(oCommDtm)
                    Exit Sub
                End If
            End While
        End If
    End Sub

    Public Sub OnChangeState(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal state As PWID.PACTwareEnumNodeChangeState) Implements PWID.IPACTwareProjectNodeEvents.OnChangeState

    End Sub

    Public Sub OnIcon(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal icon As System.Drawing.Icon) Implements PWID.IPACTwareProjectNodeEvents.OnIcon
    End Sub

    ''' <summary>
    ''' Only a change to connected online is handled here; the descriptor is passed on as the
    ''' project node.
    ''' </summary>
    Public Sub OnOnlineState(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal state As PWID.PACTwareEnumNodeOnlineState) Implements PWID.IPACTwareProjectNodeEvents.OnOnlineState
        If state = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Then

            ConnectProjectNode(descriptor, True)

        End If
    End Sub

    Public Sub OnVisible(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal visible As System.Boolean) Implements PWID.IPACTwareProjectNodeEvents.OnVisible
    End Sub
#End Region

    ''' <summary>
    ''' Signatures of the three selectors queued through StartAsyncMethod; their results come back
    ''' as oResult in the OnGetNext handlers.
    ''' </summary>
    Public Delegate Function delGetNextChannel() As clsChannel
    Public Delegate Function delGetNextCommDtm() As clsCommDtm
    Public Delegate Function delGetNextDevice() As clsDevice
End Class
