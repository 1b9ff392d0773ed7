Imports Microsoft.Win32
Public Class clsPACTware
    Private m_Path As String
    Public ReadOnly Property Path() As String
        Get
            Return Me.m_Path
        End Get
    End Property
    Private m_XMLSchemaPath As String
    ''' <summary>
    ''' Folder of the FDT XML schemas, with a trailing separator; the current folder when the
    ''' registry names none.
    ''' </summary>
    Public ReadOnly Property XMLSchemaPath() As String
        Get
            Return Me.m_XMLSchemaPath
        End Get
    End Property
    Public Sub New()
        ' Path is read once per instance; registry changes made later are not seen.
        m_Path = GetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "", "PATH", "")
        m_Path = AddDirSep(m_Path)
        m_XMLSchemaPath = AddDirSep(GetRegValue(Registry.LocalMachine, "Software\PACTware Edition 2", "", "XmlSchemaPath", CurDir))
    End Sub
End Class
