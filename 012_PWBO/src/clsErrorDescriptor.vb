''' <summary>
''' Describes one error by source, description, time and id for the error descriptor interface. All
''' values are fixed at construction and are read-only afterwards.
''' </summary>
Public Class clsErrorDescriptor
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareErrorDescriptor

    Private m_Description As String             ' Interface IPACTwareErrorDescriptor
    Private m_TimeStamp As Date                 ' Interface IPACTwareErrorDescriptor
    Private m_Id As String                      ' Interface IPACTwareErrorDescriptor
    Private m_Source As PWID.IPACTwareDescriptor        ' Interface IPACTwareErrorDescriptor

    ' ===================================================================
    ' Schnittstelle zu PWID.IPACTwareErrorDescriptor
    Public ReadOnly Property Description() As String Implements PWID.IPACTwareErrorDescriptor.Description
        Get
            Return m_Description
        End Get
    End Property
    Public ReadOnly Property Id() As String Implements PWID.IPACTwareErrorDescriptor.Id
        Get
            Return m_Id
        End Get
    End Property
    Public ReadOnly Property Source() As PWID.IPACTwareDescriptor Implements PWID.IPACTwareErrorDescriptor.Source
        Get
            Return m_Source
        End Get
    End Property
    Public ReadOnly Property TimeStamp() As Date Implements PWID.IPACTwareErrorDescriptor.TimeStamp
        Get
            Return m_TimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Leaves every field at its default: no source, no description, no id and the default date.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal source As PWID.IPACTwareDescriptor, ByVal description As String)
        m_Source = source
        m_Description = description
        ' Stamps the local time of creation and a freshly generated GUID string as the id, so two
        ' errors with the same text still differ by id.
        m_TimeStamp = Now
        m_Id = System.Guid.NewGuid().ToString()
    End Sub

End Class
