' A user-control base that identifies itself to a host through a descriptor interface and an
' information interface, and that the host drives through a control interface. Most identity
' values are forwarded to a private clsPWBase instance. Initialise must come first to hand over
' the event sink, and Unload reports back through that sink before dropping it. The members are
' Overridable, so derived controls can replace any identity value.
Imports System.Drawing

Public Class ctrlPWBase
    Inherits UserControl
    Implements PWID.IPACTwareDescriptor
    Implements PWID.IPACTwareInfomation
    Implements PWID.IPACTwareControl


    Private m_PWBase As clsPWBase
    Private m_PWBaseDesc As PWID.IPACTwareDescriptor
    Private m_PWBaseInfo As PWID.IPACTwareInfomation
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents

    ' language infomation
    Private m_Language As Integer

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        m_PWBase = New clsPWBase()
        ' DirectCast requires clsPWBase to implement both interfaces, or construction fails with
        ' InvalidCastException. Keeping the interface references lets the getters below forward
        ' without casting again.
        m_PWBaseDesc = DirectCast(m_PWBase, PWID.IPACTwareDescriptor)
        m_PWBaseInfo = DirectCast(m_PWBase, PWID.IPACTwareInfomation)

    End Sub

#Region "IPACTwareDescriptor interface definition"

    Public Overridable ReadOnly Property IPACTwareDescriptor_id() As String Implements PWID.IPACTwareDescriptor.id
        Get
            ' A fixed identifier for this control type; a derived control overrides it to present
            ' its own.
            Return "{8A01BA1F-46A9-4c77-9174-CD5978C58AC9}"
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp Implements PWID.IPACTwareDescriptor.typ
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_PWUSERINTERFACE
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareDescriptor_version() As String Implements PWID.IPACTwareDescriptor.version
        Get
            Return m_PWBaseDesc.version
        End Get
    End Property

#End Region

#Region "IPACTwareInfomation interface definition"

    Public Overridable ReadOnly Property IPACTwareInfomation_Company() As String Implements PWID.IPACTwareInfomation.Company
        Get
            Return m_PWBaseInfo.Company
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_CompanyIcon() As Icon Implements PWID.IPACTwareInfomation.CompanyIcon
        Get
            Return m_PWBaseInfo.CompanyIcon
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_Description() As String Implements PWID.IPACTwareInfomation.Description
        Get
            ' Only the description is fixed here; the other information values come from
            ' clsPWBase.
            Return "PACtware 3.0 Window"
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_Icon() As Icon Implements PWID.IPACTwareInfomation.Icon
        Get
            Return m_PWBaseInfo.Icon
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareInfomation_Name() As String Implements PWID.IPACTwareInfomation.Name
        Get
            Return m_PWBaseInfo.Name
        End Get
    End Property

#End Region

#Region "IPACTwareControl interface definition"


    Public Overridable Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements PWID.IPACTwareControl.Initialise
        m_PWEvent = eventsink
        ' The same sink object is also kept as the window, so it must implement the window
        ' interface as well, or this assignment throws. srcobj, typ and typinfo are not stored.
        m_PWWindow = eventsink
        Return True
    End Function

    Public Overridable Property IPACTwareControl_Language() As Integer Implements PWID.IPACTwareControl.Language
        Get
            Return m_Language
        End Get
        Set(ByVal Value As Integer)
            ' The value is only stored; nothing in this class reads it.
            m_Language = Value
        End Set
    End Property

    Public Overridable Function IPACTwareControl_Unload() As Boolean Implements PWID.IPACTwareControl.Unload
        If Not m_PWEvent Is Nothing Then
            ' The host is told of the unload before the references are cleared. Because they are
            ' Nothing afterwards, a second Unload sends no further notification.
            m_PWEvent.OnUnload()
        End If
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        Return True
    End Function

#End Region


End Class
