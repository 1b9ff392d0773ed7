''' <summary>
''' Pairs display text with a numeric id for list controls; ToString returns the text for display,
''' and Id converts the stored value to Long.
''' </summary>
Public Class clsComboItem

    Dim m_Text As String
    Dim m_Id As String

    Public Overrides Function ToString() As String
        Return m_Text
    End Function
    Public ReadOnly Property Text() As String
        Get
            Text = m_Text
        End Get
    End Property
    Public ReadOnly Property Id() As Long
        Get
            Id = m_Id
        End Get
    End Property
    Sub New(ByVal text As String, ByVal id As Long)
        m_Text = text
        m_Id = id
    End Sub
End Class
