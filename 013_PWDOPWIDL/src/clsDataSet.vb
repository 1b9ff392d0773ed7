''' <summary>
''' Stores one persistent-data entry as a key and string pair, which clsCatalogueNode keeps under a
''' descriptor id and writes as DataId/Data resources.
''' </summary>
Public Class clsDataSet
    'datamember for object
    Private m_Key As String
    Private m_Data As String

    Public ReadOnly Property Key() As Object
        Get
            Key = m_Key
        End Get
    End Property

    Public ReadOnly Property Data() As Object
        Get
            Data = m_Data
        End Get
    End Property

    Public Sub New(ByVal key As String, ByVal data As String)
        m_Key = key
        m_Data = data
    End Sub
End Class
