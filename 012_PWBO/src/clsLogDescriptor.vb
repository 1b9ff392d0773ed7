''' <summary>
''' Describes one log entry with source, destination, description, type and timestamp, serving both
''' log descriptor interfaces through shared properties. The constructor stamps the time and the
''' Friend Init fills in the rest. A descriptor created without Init reports empty values apart from
''' its timestamp and id.
''' </summary>
Public Class clsLogDescriptor
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareLogDescriptor, PWID.IPACTwareLogDescriptor3

    Private m_Description As String             ' Interface IPACTwareLogDescriptor
    Private m_TimeStamp As Date                 ' Interface IPACTwareLogDescriptor
    Private m_Source As PWID.IPACTwareDescriptor        ' Interface IPACTwareLogDescriptor
    Private m_Destination As PWID.IPACTwareDescriptor   ' Interface IPACTwareLogDescriptor
    Private m_Typ As PWID.PACTwareEnumLogTyp     ' Interface IPACTwareLogDesccriptor


    ''' <summary>
    ''' Called after construction and leaves the timestamp alone, so the entry keeps the moment the
    ''' object was created rather than the moment Init ran.
    ''' </summary>
    Friend Sub Init(ByVal source As PWID.IPACTwareDescriptor, ByVal destination As PWID.IPACTwareDescriptor, ByVal description As String, ByVal typ As PWID.PACTwareEnumLogTyp)
        m_Source = source
        m_Destination = destination
        m_Description = description
        m_Typ = typ
    End Sub

    ' ===================================================================
    ' Schnittstelle zu PWID.IPACTwareLogDescriptor
    Public ReadOnly Property Destination() As PWID.IPACTwareDescriptor Implements PWID.IPACTwareLogDescriptor3.Destination
        Get
            ' Destination is exposed only through the third interface version.
            Return m_Destination
        End Get
    End Property
    Public ReadOnly Property IPACTwareLogDescriptor_Description() As String Implements PWID.IPACTwareLogDescriptor.Description, PWID.IPACTwareLogDescriptor3.Description
        Get
            Return m_Description
        End Get
    End Property
    Public ReadOnly Property IPACTwareLogDescriptor_Id() As String Implements PWID.IPACTwareLogDescriptor.Id, PWID.IPACTwareLogDescriptor3.Id
        Get
            ' No separate id is stored. The log id is the object's own descriptor id, read by
            ' casting itself to IPACTwareDescriptor.
            Return CType(Me, PWID.IPACTwareDescriptor).id
        End Get
    End Property
    Public ReadOnly Property IPACTwareLogDescriptor_Source() As PWID.IPACTwareDescriptor Implements PWID.IPACTwareLogDescriptor.Source, PWID.IPACTwareLogDescriptor3.Source
        Get
            Return m_Source
        End Get
    End Property
    Public ReadOnly Property IPACTwareLogDescriptor_TimeStamp() As Date Implements PWID.IPACTwareLogDescriptor.TimeStamp, PWID.IPACTwareLogDescriptor3.TimeStamp
        Get
            Return m_TimeStamp
        End Get
    End Property
    Public ReadOnly Property IPACTwareLogDescriptor_Typ() As PWID.PACTwareEnumLogTyp Implements PWID.IPACTwareLogDescriptor.Typ, PWID.IPACTwareLogDescriptor3.Typ
        Get
            Return m_Typ
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ' The timestamp is the local time of construction.
        m_TimeStamp = Now
    End Sub
End Class
