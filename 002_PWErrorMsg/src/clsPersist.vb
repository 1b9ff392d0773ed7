Option Explicit On
Option Strict On
Imports System.Xml
Imports PWId
Imports PWUtil3

''' <summary>
''' Handles the project saving / loading of the data for the Error message component.
''' </summary>
''' <remarks></remarks>
Public Class clsPersist

#Region "Private Member"
  Private m_addin As clsAddin
  Private m_objpersist As clsPACTwarePersist
#End Region

#Region "Consts"
  Private Const CSTR_INFOITEMS_KEY As String = "PWErrorMsg"
#End Region

#Region "Constructor"

  ''' <summary>
  ''' Every public member here catches its own exceptions and reports them through ShowExeption, so
  ''' callers never see an exception.
  ''' </summary>
  Public Sub New(ByVal addin As clsAddin)

    Try
      TraceIn()

      m_addin = addin
      ' ErrorSource and Save both act on this one persist object, so they only work together
      ' through the same clsPersist instance.
      m_objpersist = New clsPACTwarePersist

      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try

  End Sub
#End Region

#Region "Property"
  Public WriteOnly Property ErrorSource() As String
    Set(ByVal Value As String)
      Try
        TraceIn()

        ' Each assignment goes straight to the persist object with the fixed key; there is no
        ' getter, and this class keeps no copy of the value.
        m_objpersist.SetPerProjectSection(Value, CSTR_INFOITEMS_KEY)

        TraceOut()
      Catch exp As Exception
        ShowExeption(exp)
      End Try
    End Set
  End Property

#End Region

#Region "Save"
  ''' <summary>
  ''' Safe the project specific data
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Save()

    Try
      TraceIn()
      m_objpersist.Save()
      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try

  End Sub
#End Region

#Region "Export / Import"
  ''' <summary>
  ''' Export the project specific data
  ''' </summary>
  ''' <param name="Project"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Export(ByVal Project As PWID.IPACTwareProject) As System.Xml.XmlNode

    Dim retval As XmlElement = Nothing
    Try
      TraceIn()

      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try
    ' Returns Nothing when an exception was caught.
    Return retval
  End Function

  ''' <summary>
  ''' Import the project specific data
  ''' </summary>
  ''' <param name="Project"></param>
  ''' <param name="ExportNode"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Import(ByVal Project As PWID.IPACTwareProject, ByVal ExportNode As System.Xml.XmlNode) As Boolean
    Dim retval As Boolean = False
    Try
      TraceIn()

      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try
    ' Returns False when an exception was caught.
    Return retval
  End Function

#End Region


End Class
