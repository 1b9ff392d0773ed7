Option Strict Off
Option Explicit On
Imports PWID
Partial Public Class clsMenuItem
    Inherits clsPWBase
    Implements PWID.IPACTwareMenuItem
    ''' <summary>
    ''' Typed as [Delegate], so any delegate is accepted here. A delegate that needs parameters only
    ''' fails when InvokeCallback runs.
    ''' </summary>
    Public Property Callback() As [Delegate] Implements PWID.IPACTwareMenuItem.Callback
        Get
            Return m_delCallback
        End Get
        Set(ByVal Value As [Delegate])
            m_delCallback = Value
        End Set
    End Property
    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareMenuItem.Caption
        Get
            Caption = m_Caption
        End Get
    End Property
    Public ReadOnly Property Checked() As Boolean Implements PWID.IPACTwareMenuItem.Checked
        Get
            Checked = m_Checked
        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean Implements PWID.IPACTwareMenuItem.Enabled
        Get
            Enabled = m_Enabled
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base class Icon member. A reference of the base type still reaches the base
    ''' member, not m_Icon.
    ''' </summary>
    Public Shadows ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareMenuItem.Icon
        Get
            Icon = m_Icon
        End Get
    End Property
    Public ReadOnly Property Parent() As PWID.IPACTwareMenuItem Implements PWID.IPACTwareMenuItem.Parent
        Get
            Parent = m_Parent
        End Get
    End Property
    Public ReadOnly Property UiTyp() As PWID.PACTwareEnumUserinterfaceType Implements PWID.IPACTwareMenuItem.UiTyp
        Get
            UiTyp = m_UiTyp
        End Get
    End Property
    Public ReadOnly Property UiTypInfo() As String Implements PWID.IPACTwareMenuItem.UiTypInfo
        Get
            UiTypInfo = m_UiTypInfo
        End Get
    End Property
    Public Sub SetCaption(ByVal sCaption As String) Implements PWID.IPACTwareMenuItem.SetCaption
        m_Caption = sCaption
    End Sub
    Public Sub SetChecked(ByVal bChecked As Boolean) Implements PWID.IPACTwareMenuItem.SetChecked
        m_Checked = bChecked
    End Sub
    Public Sub SetEnabled(ByVal bEnabled As Boolean) Implements PWID.IPACTwareMenuItem.SetEnabled
        m_Enabled = bEnabled
    End Sub
    ''' <summary>
    ''' DynamicInvoke(Nothing) passes no arguments, so the callback must be a parameterless method.
    ''' An exception thrown inside the callback comes back wrapped in a TargetInvocationException.
    ''' With no callback set, this does nothing.
    ''' </summary>
    Public Sub InvokeCallback() Implements PWID.IPACTwareMenuItem.InvokeCallback
        If Not m_delCallback Is Nothing Then
            m_delCallback.DynamicInvoke(Nothing)
        End If
    End Sub
    Public Sub SetIcon(ByVal icon As System.Drawing.Icon) Implements PWID.IPACTwareMenuItem.SetIcon
        m_Icon = icon
    End Sub
    ''' <summary>
    ''' Stores the arguments as given. Checked, enabled and the icon change afterwards only through
    ''' the Set methods.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal checked As Boolean, ByVal enabled As Boolean, ByVal icon As System.Drawing.Icon, ByVal parent As PWID.IPACTwareMenuItem, ByVal uityp As PWID.PACTwareEnumUserinterfaceType, ByVal uitypinfo As String)
        m_Caption = caption
        m_Checked = checked
        m_Enabled = enabled
        m_Icon = icon
        m_Parent = parent
        m_UiTyp = uityp
        m_UiTypInfo = uitypinfo
    End Sub
End Class
