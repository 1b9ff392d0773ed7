''' <summary>
''' Keeps a part's per-project settings, one text per section key, until Save writes them to the
''' PACTware registry key (section PerProject).
''' </summary>
Public Class clsPACTwarePersist
    Private Const CREGPATH As String = "Software\PACTware\PACTware 3.5"
    Private Const CSECTION As String = "PerProject"

    Private m_Sections As New System.Collections.Generic.Dictionary(Of String, String)

    Public Sub SetPerProjectSection(ByVal value As String, ByVal key As String)
        m_Sections(key) = value
    End Sub

    ''' <summary>
    ''' Returns False when a value could not be written.
    ''' </summary>
    Public Function Save() As Boolean
        Dim ok As Boolean = True
        For Each entry As System.Collections.Generic.KeyValuePair(Of String, String) In m_Sections
            ok = SaveSettingExt(CREGPATH, CSECTION, entry.Key, entry.Value) And ok
        Next
        Return ok
    End Function
End Class
