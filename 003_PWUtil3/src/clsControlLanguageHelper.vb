''' <summary>
''' Translates a window: its texts live in the language file section named after the window's
''' class, the window's own caption under the window's name and each child control's text (and
''' tool tip, under name.ToolTip) under the child's name. The designer texts are taken as the
''' defaults when the helper is created, so switching back to the default language restores them.
''' </summary>
Public Class clsControlLanguageHelper
    Private m_Language As clsLanguage
    Private m_Control As Control
    Private m_ToolTip As ToolTip
    Private m_Section As String
    Private m_Texts As New System.Collections.Generic.Dictionary(Of Control, String)
    Private m_Tips As New System.Collections.Generic.Dictionary(Of Control, String)

    Public Sub New(ByVal language As clsLanguage, ByVal ctrl As Control, ByVal tooltip As ToolTip)
        m_Language = language
        m_Control = ctrl
        m_ToolTip = tooltip
        m_Section = TypeName(ctrl)
        CollectDefaults(ctrl)
    End Sub

    Private Sub CollectDefaults(ByVal ctrl As Control)
        Dim child As Control
        m_Texts(ctrl) = ctrl.Text
        If Not m_ToolTip Is Nothing Then m_Tips(ctrl) = m_ToolTip.GetToolTip(ctrl)
        For Each child In ctrl.Controls
            CollectDefaults(child)
        Next
    End Sub

    ''' <summary>
    ''' The text under key in the window's section, or defvalue.
    ''' </summary>
    Public Function GetString(ByVal key As String, ByVal defvalue As String) As String
        Return m_Language.GetString(m_Section, key, defvalue)
    End Function

    ''' <summary>
    ''' Sets the window's and its child controls' texts and tool tips in the current language.
    ''' Controls without a name keep their texts.
    ''' </summary>
    Public Sub Update()
        Dim entry As System.Collections.Generic.KeyValuePair(Of Control, String)
        For Each entry In m_Texts
            If entry.Key.Name <> "" And entry.Value <> "" Then
                entry.Key.Text = GetString(entry.Key.Name, entry.Value)
            End If
        Next
        For Each entry In m_Tips
            If entry.Key.Name <> "" And entry.Value <> "" Then
                m_ToolTip.SetToolTip(entry.Key, GetString(entry.Key.Name & ".ToolTip", entry.Value))
            End If
        Next
    End Sub
End Class
