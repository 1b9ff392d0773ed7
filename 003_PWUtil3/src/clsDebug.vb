' Describes a debug component to its host through the descriptor and information interfaces,
' returning fixed values for everything except Name. The constructor records Name once, from
' whichever assembly creates the instance, so it reflects the caller rather than the assembly
' holding this class.
Imports PWID
Imports System.Drawing
Imports System.Reflection
Public Class clsDebug
    Implements PWID.IPACTwareDescriptor, PWID.IPACTwareInfomation

    ''' <summary>
    ''' Assigned only in the constructor; Name returns it unchanged.
    ''' </summary>
    Private m_Name As String
#Region "PWID.IPACTwareDescriptor"
    Public ReadOnly Property id() As String Implements PWID.IPACTwareDescriptor.id
        Get
            ' The same fixed identifier is returned for every instance.
            id = "{7AFF7D22-7478-4a03-832A-98E9595D0369}"
        End Get
    End Property

    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements PWID.IPACTwareDescriptor.typ
        Get
            typ = PACTwareEnumObjectTyp.ID_OTHERS
        End Get
    End Property

    Public ReadOnly Property version() As String Implements PWID.IPACTwareDescriptor.version
        Get

        End Get
    End Property
#End Region

    Public ReadOnly Property Company() As String Implements PWID.IPACTwareInfomation.Company
        Get
            Company = "PACTware Consrtium e.V."
        End Get
    End Property

    Public ReadOnly Property CompanyIcon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.CompanyIcon
        Get
            ' No icon is supplied, so consumers receive Nothing here and from Icon.
            CompanyIcon = Nothing
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements PWID.IPACTwareInfomation.Description
        Get
            Description = ""
        End Get
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.Icon
        Get
            Icon = Nothing
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements PWID.IPACTwareInfomation.Name
        Get
            Name = m_Name
        End Get
    End Property

    Public Sub New()
        ' GetCallingAssembly gives the assembly of the code that called New, not this class's own.
        Dim asm As Assembly = Assembly.GetCallingAssembly
        m_Name = asm.FullName
        m_Name = NextString(m_Name, ",", "", False)
    End Sub

End Class
