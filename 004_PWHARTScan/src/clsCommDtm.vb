' Models one communication DTM node of a scan tree, keeping its name, icon, channel collection and
' online, connecting, disabled and instantiated flags. GetMenu builds a context menu whose items
' are enabled from those flags and whose callbacks only raise events, so listeners do the
' connecting, scanning, applying, excluding and deleting. Reading the Instantiated property first
' raises OnCheckInstantiatedStatus, which lets a handler refresh the instantiated flag. Destroy
' tears down each child channel and clears the collection and the instantiated and connecting
' flags.
Option Strict Off
Option Explicit On
Imports PWID
Public Class clsCommDtm
    Inherits clsNodeExt

    Public Event OnApply(ByVal oCommDtm As clsNodeExt)
    Public Event OnScan(ByVal oCommDtm As clsNodeExt)
    Public Event OnDisconnected(ByVal oCommDtm As clsNodeExt)
    Public Event OnConnected(ByVal oCommDtm As clsNodeExt)
    Public Event OnDeleted(ByVal oCommDtm As clsNodeExt)
    ''' <summary>
    ''' Both arguments are ByRef, so a handler can write the current status straight into the
    ''' caller's m_bInstantiated field.
    ''' </summary>
    Public Event OnCheckInstantiatedStatus(ByRef oCommDtm As clsCommDtm, ByRef bInstantiated As Boolean)
    Public Event OnExcludeChanged(ByVal oCommDtm As clsNodeExt)

    Private m_colChannels As New Collection()
    Private m_Icon As System.Drawing.Icon
    Private m_sName As String
    Private m_bOnline As Boolean
    Private m_bDisabled As Boolean
    Private m_bInstantiated As Boolean
    Private m_bConnecting As Boolean = False

    Public Property Name() As String
        Get
            Return m_sName
        End Get
        Set(ByVal Value As String)
            m_sName = Value
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Icon
        Get
            Return m_Icon
        End Get
    End Property
    Public Property Channels() As Collection
        Get
            Return m_colChannels
        End Get
        Set(ByVal Value As Collection)
            m_colChannels = Value
        End Set
    End Property
    Public Property Online() As Boolean
        Get
            Return m_bOnline
        End Get
        Set(ByVal Value As Boolean)
            m_bOnline = Value
        End Set
    End Property
    Public Property IsConnecting() As Boolean
        Get
            Return m_bConnecting
        End Get
        Set(ByVal Value As Boolean)
            m_bConnecting = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so the Boolean flag comes back boxed as Object.
    ''' </summary>
    Public ReadOnly Property Disabled()
        Get
            Return m_bDisabled
        End Get
    End Property
    Public Property Instantiated()
        Get
            ' Handlers run before the return, so the value returned is whatever they left in
            ' m_bInstantiated.
            RaiseEvent OnCheckInstantiatedStatus(Me, m_bInstantiated)
            Return m_bInstantiated
        End Get
        Set(ByVal Value)
            m_bInstantiated = Value
        End Set
    End Property

    Public Overrides Function GetMenu() As PWUtil3.clsMenu
        GetMenu = New clsMenu()


        Dim o As PWUtil3.clsMenuItem
        Dim sCaption As String

        ' The block is empty, but reading Instantiated raises the status event and refreshes
        ' m_bInstantiated before the checks below use the field directly.
        If Instantiated Then
        End If

        ' Status caption has three cases: not instantiated gives the instantiation message
        ' whatever the online flag, otherwise online picks the connected message and offline the
        ' disconnected one.
        If m_bInstantiated = True Then
            If m_bOnline = True Then
                sCaption = Localization.GetMenuMessage(PWHARTScan.clsLanguageMessages.enumMenu.CommDtmConnectStatus)
                'Online
            Else
                sCaption = Localization.GetMenuMessage(PWHARTScan.clsLanguageMessages.enumMenu.CommDtmDisconnectStatus)
                'Offline
            End If
        Else
            sCaption = Localization.GetMenuMessage(PWHARTScan.clsLanguageMessages.enumMenu.CommDtmInstantiationStatus)
        End If

        o = New PWUtil3.clsMenuItem(sCaption, False, False, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, Nothing)
        Dim oIcon As System.Drawing.Icon
        ' The icon is loaded from a resource embedded in this assembly and looked up by name
        ' within this type's namespace.
        oIcon = New System.Drawing.Icon(Me.GetType(), "Info.ico")
        o.SetIcon(oIcon)
        GetMenu.Add(o)

        AddSeparator(GetMenu)

        '- Connect -
        sCaption = Localization.GetMenuMessage(clsLanguageMessages.enumMenu.CommDtmConnect)
        o = New PWUtil3.clsMenuItem(sCaption, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, Nothing)
        ' Connect is offered only while the node is not online.
        If m_bOnline = True Then
            o.SetEnabled(False)
        Else
            o.SetEnabled(True)
        End If
        ' Choosing the item runs cbConnected, which raises OnConnected with this node.
        o.Callback = New delCallback(AddressOf cbConnected)
        oIcon = New System.Drawing.Icon(Me.GetType(), "Connect.ico")
        o.SetIcon(oIcon)
        GetMenu.Add(o)
        AddSeparator(GetMenu)

        '- scan -
        sCaption = Localization.GetMenuMessage(clsLanguageMessages.enumMenu.CommDtmScan)
        o = New PWUtil3.clsMenuItem(sCaption, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, Nothing)
        ' All three conditions must hold for Scan to be enabled; for example online, instantiated
        ' but disabled gives True for the middle test and the item is greyed out.
        If m_bOnline <> True Or m_bDisabled = True Or m_bInstantiated <> True Then
            o.SetEnabled(False)
        Else
            o.SetEnabled(True)
        End If
        o.Callback = New delCallback(AddressOf cbScan)
        GetMenu.Add(o)

        sCaption = Localization.GetMenuMessage(clsLanguageMessages.enumMenu.CommDtmApply)
        o = New PWUtil3.clsMenuItem(sCaption, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, Nothing)
        ' Apply uses the same gate as Scan: online, not disabled and instantiated.
        If m_bOnline <> True Or m_bDisabled = True Or m_bInstantiated <> True Then
            o.SetEnabled(False)
        Else
            o.SetEnabled(True)
        End If
        o.Callback = New delCallback(AddressOf cbApply)
        oIcon = New System.Drawing.Icon(Me.GetType(), "AddFoundAll.ico")
        o.SetIcon(oIcon)
        GetMenu.Add(o)

        ' Disable/Enable CommDtm button
        AddSeparator(GetMenu)
        sCaption = Localization.GetMenuMessage(clsLanguageMessages.enumMenu.CommDtmEnabled)
        o = New PWUtil3.clsMenuItem(sCaption, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, Nothing)
        ' The exclude toggle is usable only after instantiation.
        If m_bInstantiated = True Then
            o.SetEnabled(True)
        Else
            o.SetEnabled(False)
        End If

        ' The check mark shows the disabled flag, so a checked item means the node is currently
        ' excluded.
        o.SetChecked(m_bDisabled)
        o.Callback = New delCallback(AddressOf cbDisabled)
        GetMenu.Add(o)

        '- delete -
        sCaption = Localization.GetMenuMessage(clsLanguageMessages.enumMenu.CommDtmDelete)
        o = New PWUtil3.clsMenuItem(sCaption, False, True, Nothing, Nothing, PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, Nothing)
        o.Callback = New delCallback(AddressOf cbDeleted)
        oIcon = New System.Drawing.Icon(Me.GetType(), "Remove.ico")
        o.SetIcon(oIcon)

        ' Delete is likewise enabled only for an instantiated node.
        If m_bInstantiated = True Then
            o.SetEnabled(True)
        Else
            o.SetEnabled(False)
        End If
        GetMenu.Add(o)


    End Function

    ''' <summary>
    ''' Flips the disabled flag before raising the event, so handlers see the new value; the menu
    ''' shows it the next time GetMenu builds it.
    ''' </summary>
    Private Sub cbDisabled()
        If m_bDisabled = True Then
            m_bDisabled = False
        Else
            m_bDisabled = True
        End If

        RaiseEvent OnExcludeChanged(Me)
    End Sub
    Private Sub cbDeleted()
        RaiseEvent OnDeleted(Me)
    End Sub
    Private Sub cbConnected()
        RaiseEvent OnConnected(Me)
    End Sub
    Private Sub cbScan()
        RaiseEvent OnScan(Me)
    End Sub
    Private Sub cbApply()
        RaiseEvent OnApply(Me)
    End Sub


    ''' <summary>
    ''' The name starts as the localized unknown-DTM title and is replaced only by a non-empty
    ''' sName; in VB string comparison Nothing equals "", so Nothing also keeps the default.
    ''' </summary>
    Public Sub New(ByVal sId As String, ByVal icon As System.Drawing.Icon, ByVal sName As String)
        m_Icon = icon
        m_bInstantiated = False
        m_sName = Localization.GetMessage(clsLanguageMessages.enumMessages.TitleUnknownCommDtm)
        'assign name if present
        If "" <> sName Then
            m_sName = sName
        End If
        ' Id belongs to the base class and identifies the node.
        Id = sId
    End Sub
    Public Sub Destroy()
        'destroy all children
        If Not m_colChannels Is Nothing Then
            Dim o As PWHARTScan.clsChannel
            Dim i As Integer
            ' Collection indexes start at 1, so the loop runs from 1 to Count; an empty collection
            ' skips it.
            For i = 1 To m_colChannels.Count
                o = CType(m_colChannels.Item(i), PWHARTScan.clsChannel)
                If Not o Is Nothing Then
                    o.Destroy()
                End If
            Next
        End If
        ' Channels returns Nothing afterwards, and a second Destroy call skips the loop.
        m_colChannels = Nothing
        m_bInstantiated = False
        m_bConnecting = False
    End Sub
End Class
