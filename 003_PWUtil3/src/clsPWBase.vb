''' <summary>
''' Common base for the plug-in's objects. It supplies descriptor and information defaults that
''' derived classes override, a lazily created id, and a dispose pattern in which the derived
''' Dispose(Boolean) decides whether disposal counts as done.
''' </summary>
Public Class clsPWBase
    Implements PWID.IPACTwareDescriptor
    Implements PWID.IPACTwareInfomation
    Implements IDisposable

    Private m_IsDisposed As Boolean

    ''' <summary>
    ''' True once Dispose has run and the derived Dispose(Boolean) reported success; derived
    ''' classes check it before touching members they released.
    ''' </summary>
    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return m_IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' Derived classes release their references here and return whether they did.
    ''' </summary>
    Protected Overridable Function Dispose(ByVal disposing As Boolean) As Boolean
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) runs only while the flag is unset. A derived override that returns False
        ' leaves the flag clear, so a later Dispose call tries again.
        If Not m_IsDisposed Then m_IsDisposed = Dispose(True)
    End Sub

    Public Overridable ReadOnly Property IPACTwareDescriptor_id() As String Implements PWID.IPACTwareDescriptor.id
        Get
            ' The id is created on first read and kept, so every later read returns the same
            ' value. Collections keyed by it, such as clsMenu, rely on that staying stable.
            If m_Id = "" Then m_Id = GetGuid()
            IPACTwareDescriptor_id = m_Id
        End Get
    End Property

    Public Overridable ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp Implements PWID.IPACTwareDescriptor.typ
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_OTHERS
        End Get
    End Property

    Private m_Id As String
    Public Overridable ReadOnly Property IPACTwareDescriptor_version() As String Implements PWID.IPACTwareDescriptor.version
        Get
            Dim oAs As Reflection.Assembly
            ' GetCallingAssembly names the assembly of the code that reads this property, not
            ' necessarily the one that defines the derived class. The version can therefore differ
            ' by caller.
            oAs = Reflection.Assembly.GetCallingAssembly
            IPACTwareDescriptor_version = oAs.GetName.Version.ToString
        End Get
    End Property
    Public Overridable ReadOnly Property IPACTwareInfomation_Company() As String Implements PWID.IPACTwareInfomation.Company
        Get
            Return "ZenbeFen GmbH"
        End Get
    End Property
    ''' <summary>
    ''' Both icon properties return Nothing unless overridden, so consumers must allow for a missing
    ''' icon.
    ''' </summary>
    Public Overridable ReadOnly Property IPACTwareInfomation_CompanyIcon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.CompanyIcon
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property IPACTwareInfomation_Description() As String Implements PWID.IPACTwareInfomation.Description
        Get
            Return ""
        End Get
    End Property
    Public Overridable ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon Implements PWID.IPACTwareInfomation.Icon
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property IPACTwareInfomation_Name() As String Implements PWID.IPACTwareInfomation.Name
        Get
            ' Parts override this with their own name; otherwise the class name stands for it.
            Return Me.GetType.Name
        End Get
    End Property
End Class
