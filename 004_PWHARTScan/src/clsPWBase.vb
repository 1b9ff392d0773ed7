Public Class clsPWBase
    Implements PWID.IPACTwareDescriptor
    Implements PWID.IPACTwareInfomation

    ''' <summary>
    ''' The id is created on first read and then kept, so an instance reports one id for its
    ''' lifetime; clsMenu uses it as the collection key.
    ''' </summary>
    Public Overridable ReadOnly Property id() As String Implements PWID.IPACTwareDescriptor.id
        Get
            If m_Id = "" Then m_Id = GetGuid()
            id = m_Id
        End Get
    End Property

    ''' <summary>
    ''' Derived objects report themselves as components unless they override this.
    ''' </summary>
    Public Overridable ReadOnly Property typ() As PWID.PACTwareEnumObjectTyp Implements PWID.IPACTwareDescriptor.typ
        Get
            Return PWID.PACTwareEnumObjectTyp.ptComponent
        End Get
    End Property

    Private m_Id As String
    ''' <summary>
    ''' GetCallingAssembly yields the version of the assembly calling this getter, which need not be
    ''' the one defining a derived class.
    ''' </summary>
    Public Overridable ReadOnly Property version() As String Implements PWID.IPACTwareDescriptor.version
        Get
            Dim oAs As Reflection.Assembly
            oAs = Reflection.Assembly.GetCallingAssembly
            version = oAs.GetName.Version.ToString
        End Get
    End Property
    Public Overridable ReadOnly Property Company() As String Implements PWID.IPACTwareInfomation.Company
        Get
            Return "ZenbeFen GmbH"
        End Get
    End Property
    Public Overridable ReadOnly Property CompanyIcon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.CompanyIcon
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property Description() As String Implements PWID.IPACTwareInfomation.Description
        Get
            Return "PACtware 3.0 Hart Scan Addin"
        End Get
    End Property
    Public Overridable ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.Icon
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property Name() As String Implements PWID.IPACTwareInfomation.Name
        Get
            Return "ZX Hart Scan Addin"
        End Get
    End Property
End Class
