' Defines two read-only data holders for the PWID interfaces: a menu item and a protocol, both
' derived from clsPWBase. Each constructor stores its arguments in private fields, and the
' properties return those fields through the interface members. No member here writes a field
' after construction. A menu item holds a reference to another item as its Parent, so items can be
' chained into a menu tree and walked upward. The protocol returns one stored id through two
' properties.
Partial Public Class clsMenuItem
    Inherits clsPWBase
    Implements PWID.IPACTwareMenuItem

    Private m_Caption As String
    Private m_Checked As Boolean
    Private m_Enabled As Boolean
    Private m_Icon As Icon
    Private m_Parent As PWID.IPACTwareMenuItem
    Private m_UiTyp As PWID.PACTwareEnumUserinterfaceType
    Private m_UiTypInfo As String
    Private m_delCallback As [Delegate]

    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareMenuItem.Caption
        Get
            Return Me.m_Caption
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements PWID.IPACTwareMenuItem.Checked
        Get
            Return Me.m_Checked
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements PWID.IPACTwareMenuItem.Enabled
        Get
            Return Me.m_Enabled
        End Get
    End Property

    Public ReadOnly Property Icon() As Icon Implements PWID.IPACTwareMenuItem.Icon
        Get
            Return Me.m_Icon
        End Get
    End Property

    Public ReadOnly Property Parent() As PWID.IPACTwareMenuItem Implements PWID.IPACTwareMenuItem.Parent
        Get
            Return Me.m_Parent
        End Get
    End Property

    Public ReadOnly Property UiTyp() As PWID.PACTwareEnumUserinterfaceType Implements PWID.IPACTwareMenuItem.UiTyp
        Get
            Return Me.m_UiTyp
        End Get
    End Property

    Public ReadOnly Property UiTypInfo() As String Implements PWID.IPACTwareMenuItem.UiTypInfo
        Get
            Return Me.m_UiTypInfo
        End Get
    End Property

    ''' <summary>
    ''' Every argument is stored exactly as passed, with no checks. A null caption, icon or parent
    ''' is kept and later returned unchanged by the matching property. Passing Nothing as parent is
    ''' what gives an item with no parent.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal checked As Boolean, ByVal enabled As Boolean, ByVal icon As Icon, ByVal parent As PWID.IPACTwareMenuItem, ByVal uityp As PWID.PACTwareEnumUserinterfaceType, ByVal uitypinfo As String)
        Me.m_Caption = caption
        Me.m_Checked = checked
        Me.m_Enabled = enabled
        Me.m_Icon = icon
        Me.m_Parent = parent
        Me.m_UiTyp = uityp
        Me.m_UiTypInfo = uitypinfo
    End Sub
End Class

''' <summary>
''' Lets a protocol be passed through the IPACTwareProtocol interface and also handled as a
''' clsPWBase descriptor.
''' </summary>
Public Class clsProtocol
    Inherits clsPWBase
    Implements PWID.IPACTwareProtocol

    Private m_Id As String
    Private m_Name As String

#Region "IPACTwareProtocol Implementation"

    ''' <summary>
    ''' Overrides the base descriptor id so that it returns m_Id. The descriptor id and the
    ''' interface Id therefore always give the same value.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return Me.m_Id
        End Get
    End Property

    Public ReadOnly Property Id1() As String Implements PWID.IPACTwareProtocol.Id
        Get
            Return Me.m_Id
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements PWID.IPACTwareProtocol.Name
        Get
            Return Me.m_Name
        End Get
    End Property


    ''' <summary>
    ''' The id passed here is what both id properties return.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal name As String)
        Me.m_Id = id
        Me.m_Name = name
    End Sub

#End Region

End Class
