''' <summary>
''' Holds device objects in a Visual Basic Collection keyed by descriptor id and exposes them
''' through the device collection interface. Count and Item trace entry and exit and report any
''' exception through ShowExeption instead of passing it on. The Friend Add lets exceptions reach
''' the caller.
''' </summary>
Public Class clsDOCollection
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareDeviceCollection

    Private m_Collection As Collection

    Friend Sub Add(ByVal doobj As PWID.IPACTwareDevice)
        ' ===================================================================
        ' Fügt ein Deviceobjekt hinzu.
        Dim Desc As PWID.IPACTwareDescriptor = doobj
        ' The Visual Basic Collection rejects a key already present with an ArgumentException, so
        ' each device object id can be added only once.
        m_Collection.Add(doobj, Desc.id)
    End Sub

    ' ===================================================================
    ' Diverse Eigenschaften
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{F670AFB6-B6C9-4beb-8CAE-C5064DE6F3A0}"
        End Get
    End Property
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return "PACTware Deviceobject collection"
        End Get
    End Property

    ' ===================================================================
    ' Schnittstelle zur PWID - Dll
    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareDeviceCollection.Count
        Get
            Dim RetVal As Integer = 0
            Try
                TraceIn()
                RetVal = m_Collection.Count
                TraceOut(Nothing)
            Catch ex As Exception
                ShowExeption(ex)
            End Try
            Return RetVal
        End Get
    End Property
    Public Function Item(ByVal index As Object) As PWID.IPACTwareDevice Implements PWID.IPACTwareDeviceCollection.Item
        Dim RetVal As PWID.IPACTwareDevice = Nothing
        Try
            TraceIn()
            ' The index may be a 1-based position or a string id. An unknown key or an
            ' out-of-range position throws, which is reported here and gives Nothing.
            RetVal = m_Collection.Item(index)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return RetVal
    End Function

    Public Sub New()
        m_Collection = New Collection
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim RetVal As Boolean = False
        RetVal = True

        If RetVal Then
            m_Collection = Nothing
        End If
        Return RetVal
    End Function
End Class
