' Represents one device found by a scan. It keeps two parallel sets of identification strings, one
' from the FDT scan and one from the online scan, together with the DTM judged the best match and
' collections of related and poorly related DTMs. Its context menu shows the device's status and
' offers connect, apply and delete. Choosing a command does no work here; it raises the matching
' event with this device, and the handlers of those events do the work.
Option Strict Off
Option Explicit On

Imports PWID

Public Class clsDevice
    Inherits clsNodeExt

#Region "  Declarations  "

    Declare Sub Sleep Lib "kernel32" (ByVal ms As Integer)

    Private m_bOnline As Boolean
    Private m_enumOnlineState As enumDtmOnlineState
    Private m_bAdded As Boolean
    Private m_MatchingQuality As enumMatchingQuality

#End Region

#Region "  Constructor/Destructor   "

    ''' <summary>
    ''' Starts every identification string as empty rather than Nothing, so code that reads a field
    ''' a scan never filled gets an empty string.
    ''' </summary>
    Public Sub New()
        FdtScan_DeviceType = ""
        FdtScan_ShortAddress = ""
        FdtScan_Tag = ""
        FdtScan_ManufacturerId = ""
        FdtScan_SubDeviceType = ""

        OnlineScan_DeviceType = ""
        OnlineScan_SubDeviceType = ""
        OnlineScan_ShortAddress = ""
        OnlineScan_Tag = ""
        OnlineScan_ManufacturerId = ""
        OnlineScan_DeviceId = ""
        OnlineScan_UniversalCommandRevision = ""
        OnlineScan_SoftwareRevision = ""
        OnlineScan_HardwareRevision = ""
        CommunicationReference = ""

        OnlineScan_DeviceRevisionLevel = ""
    End Sub

#End Region

#Region "  Events  "

    'Event for DeviceUSE
    Event OnApply(ByVal oCommDtm As clsNodeExt)
    ''' <summary>
    ''' Each event is raised by the menu callback of the same name below, with this device as its
    ''' argument.
    ''' </summary>
    Event OnDeleted(ByVal oCommDtm As clsNodeExt)
    Event OnConnected(ByVal oCommDtm As clsNodeExt)
    Event OnDisconnected(ByVal oCommDtm As clsNodeExt)

#End Region

#Region "  Properties  "

    Public Property Online() As Boolean
        Get
            Return m_bOnline
        End Get
        Set(ByVal Value As Boolean)
            m_bOnline = Value
        End Set
    End Property

    ''' <summary>
    ''' The property's type differs from the field's enum; with Option Strict Off the value is
    ''' converted implicitly in both directions.
    ''' </summary>
    Public Property OnlineState() As PACTwareEnumNodeOnlineState
        Get
            Return m_enumOnlineState
        End Get
        Set(ByVal Value As PACTwareEnumNodeOnlineState)
            m_enumOnlineState = Value
        End Set
    End Property

    ''' <summary>
    ''' While False, the status item shows the added-status text instead of the connection text, and
    ''' Connect is disabled.
    ''' </summary>
    Public Property Added() As Boolean
        Get
            Return m_bAdded
        End Get
        Set(ByVal Value As Boolean)
            m_bAdded = Value
        End Set
    End Property

    Public Property MatchingQuality() As enumMatchingQuality
        Get
            Return m_MatchingQuality
        End Get
        Set(ByVal Value As enumMatchingQuality)
            m_MatchingQuality = Value
        End Set
    End Property

#End Region

#Region "  IBase implementing  "

    ''' <summary>
    ''' Builds a new menu on each call, so item states reflect the current Online, Added and
    ''' MostCorrectDTM values. Delete is never disabled.
    ''' </summary>
    Public Overrides Function GetMenu() As clsMenu

        Dim PrevMenu As clsMenu
        Dim PrevMenuItem As clsMenuItem
        Dim MenuText As String
        MenuText = ""

        PrevMenu = New clsMenu

        If Online Then
            MenuText = clsLanguageMessages.GetMenuMessage(clsLanguageMessages.enumMenu.DeviceConnectStatus)
        Else
            MenuText = clsLanguageMessages.GetMenuMessage(clsLanguageMessages.enumMenu.DeviceDisconnectStatus)
        End If

        ' The added-status text overrides the connection text, so a device that is not added shows
        ' it whether online or not.
        If m_bAdded = False Then MenuText = clsLanguageMessages.GetMenuMessage(clsLanguageMessages.enumMenu.DeviceAddedStatus)

        PrevMenuItem = New clsMenuItem(MenuText, False, False, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Nothing)
        PrevMenuItem.SetIcon(New Icon(Me.GetType, "Info.ico"))

        PrevMenu.Add(PrevMenuItem)

        AddSeparator(PrevMenu)

        MenuText = clsLanguageMessages.GetMenuMessage(clsLanguageMessages.enumMenu.DeviceConnect)

        PrevMenuItem = New clsMenuItem(MenuText, False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Nothing)
        ' Connect is enabled only for an added, offline device that has a best-match DTM. For
        ' example, Added True, Online False and MostCorrectDTM set gives enabled; switching Online
        ' to True disables it.
        If m_bAdded = False Or Me.Online = True Or MostCorrectDTM Is Nothing Then
            PrevMenuItem.SetEnabled(False)
        Else
            PrevMenuItem.SetEnabled(True)
        End If

        PrevMenuItem.Callback = New delCallback(AddressOf cbConnected)

        PrevMenuItem.SetIcon(New Icon(Me.GetType, "Connect.ico"))

        PrevMenu.Add(PrevMenuItem)

        AddSeparator(PrevMenu)

        MenuText = clsLanguageMessages.GetMenuMessage(clsLanguageMessages.enumMenu.DeviceApply)
        PrevMenuItem = New clsMenuItem(MenuText, False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Nothing)
        ' Apply needs only a best-match DTM, whatever Added or Online are.
        If MostCorrectDTM Is Nothing Then
            PrevMenuItem.SetEnabled(False)
        Else
            PrevMenuItem.SetEnabled(True)
        End If

        PrevMenuItem.Callback = New delCallback(AddressOf cbApply)

        PrevMenuItem.SetIcon(New Icon(Me.GetType, "AddFound.ico"))

        PrevMenu.Add(PrevMenuItem)

        AddSeparator(PrevMenu)

        MenuText = clsLanguageMessages.GetMenuMessage(clsLanguageMessages.enumMenu.DeviceDelete)
        PrevMenuItem = New clsMenuItem(MenuText, False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Nothing)

        PrevMenuItem.Callback = New delCallback(AddressOf cbDeleted)

        PrevMenuItem.SetIcon(New Icon(Me.GetType, "Remove.ico"))

        PrevMenu.Add(PrevMenuItem)

        GetMenu = PrevMenu

    End Function

    Private Sub cbDeleted()
        RaiseEvent OnDeleted(Me)
    End Sub

    Private Sub cbConnected()
        RaiseEvent OnConnected(Me)
    End Sub

    Private Sub cbApply()
        RaiseEvent OnApply(Me)
    End Sub

#End Region

#Region "  Enums and Callback  "

    Public FdtScan_DeviceType As String
    Public FdtScan_ShortAddress As String
    Public FdtScan_Tag As String
    Public FdtScan_ManufacturerId As String
    Public FdtScan_SubDeviceType As String
    Public OnlineScan_DeviceType As String
    Public OnlineScan_SubDeviceType As String
    Public OnlineScan_ShortAddress As String
    Public OnlineScan_Tag As String
    Public OnlineScan_ManufacturerId As String
    Public OnlineScan_DeviceId As String
    Public OnlineScan_UniversalCommandRevision As String
    Public OnlineScan_SoftwareRevision As String
    Public OnlineScan_HardwareRevision As String
    Public OnlineScan_DeviceRevisionLevel As String
    Public CommunicationReference As String
    ''' <summary>
    ''' Best-matching DTM for this device; Nothing disables Connect and Apply in the menu.
    ''' </summary>
    Public MostCorrectDTM As Object
    ''' <summary>
    ''' Each instance gets its own new collections, so they start empty and are not shared between
    ''' devices.
    ''' </summary>
    Public RelatedDTMs As New Collection
    Public BadRelatedDTMs As New Collection
    Public iIconIndex As Integer


#End Region

End Class
