' Holds a menu item's caption, checked, enabled and icon state through plain setters, and keeps a
' delegate that InvokeCallback fires only when one is set.
Option Strict Off
Option Explicit On
Imports PWID
Partial Public Class clsMenuItem
    Inherits clsPWBase
    Implements PWID.IPACTwareMenuItem
    Public Property Callback() As [Delegate]
        Get
            Return m_delCallback
        End Get
        Set(ByVal Value As [Delegate])
            m_delCallback = Value
        End Set
    End Property
    Public Sub SetCaption(ByVal sCaption As String)
        m_Caption = sCaption
    End Sub
    Public Sub SetChecked(ByVal bChecked As Boolean)
        m_Checked = bChecked
    End Sub
    Public Sub SetEnabled(ByVal bEnabled As Boolean)
        m_Enabled = bEnabled
    End Sub
    Public Sub InvokeCallback()
        If Not m_delCallback Is Nothing Then
            ' Passing Nothing as the argument array means the stored delegate must take no
            ' parameters.
            m_delCallback.DynamicInvoke(Nothing)
        End If
    End Sub
    Public Sub SetIcon(ByVal icon As System.Drawing.Icon)
        m_Icon = icon
    End Sub
End Class
