''' <summary>
''' Datensatz zum Speichern der geöffneten Unterfenster
''' </summary>
Friend Class clsWindowDataSet
    Private m_Id As String
    Private m_Ctrl As Windows.Forms.Control

    Public ReadOnly Property Ctrl() As Windows.Forms.Control
        Get
            Return m_Ctrl
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' Stores the identifier and control as given; neither property has a setter, so each record
    ''' keeps this pair for its whole lifetime.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal ctrl As Windows.Forms.Control)
        m_Id = id
        m_Ctrl = ctrl
    End Sub
End Class
