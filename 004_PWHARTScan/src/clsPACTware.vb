Imports Microsoft.Win32
Public Class clsPACTware
    Private m_Path As String
    Public ReadOnly Property Path() As String
        Get
            Return Me.m_Path
        End Get
    End Property
    Public Sub New()
        ' Path is read once per instance; registry changes made later are not seen.
        m_Path = GetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 3.0\", "", "PATH", "")
        m_Path = AddDirSep(m_Path)
    End Sub
End Class
