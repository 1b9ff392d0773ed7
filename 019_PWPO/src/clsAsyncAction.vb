''' <summary>
''' One StartAsyncAction: the source of its progress window. Once the window is up the providers
''' start one after another, each after the previous one's OnEndAction; after the last the window
''' unloads. A provider whose StartAction gives False without OnEndAction counts as failed, as does
''' one that throws, whose error goes to the kernel's error handler (from the provider where it is a
''' descriptor). The close box cancels the running provider and waits for its end.
''' </summary>
Public Class clsAsyncAction
    Implements IPACTwareDescriptor, IPACTwareWindowEvents, IPACTwareAsyncActionEvents

    Private m_UI As clsUIKernel
    Private m_Refid As String
    Private m_Col As IPACTwareAsyncActionProviderCollection
    Private m_Wnd As IPACTwareWindow
    Private m_Pos As Integer
    Private m_Current As IPACTwareAsyncActionProvider
    Private m_Ended As Boolean
    Private m_Done As Boolean
    Private m_Success As Boolean = True

    Public Sub New(ByVal ui As clsUIKernel, ByVal refid As String, ByVal col As IPACTwareAsyncActionProviderCollection)
        m_UI = ui
        m_Refid = refid
        m_Col = col
    End Sub

    ''' <summary>True when every provider ended with success.</summary>
    Public ReadOnly Property Success() As Boolean
        Get
            Return m_Success
        End Get
    End Property

    Private Sub StartNext()
        m_Pos += 1
        If m_Col Is Nothing OrElse m_Pos > m_Col.Count Then
            m_Done = True
            m_Wnd.Unload()
            Exit Sub
        End If
        m_Ended = False
        m_Current = m_Col.Item(m_Pos)
        m_Wnd.OnProgress(CSng((m_Pos - 1) / m_Col.Count * 100), m_Current.Caption)
        Try
            If Not m_Current.StartAction(m_Refid, Me) AndAlso Not m_Ended Then OnEndAction(m_Refid, False)
        Catch ex As Exception
            m_UI.ReportError(If(TryCast(m_Current, IPACTwareDescriptor), Me), m_Current.Caption & ": " & ex.Message)
            If Not m_Ended Then OnEndAction(m_Refid, False)
        End Try
    End Sub

    Public Sub OnEndAction(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareAsyncActionEvents.OnEndAction
        m_Ended = True
        m_Success = m_Success And success
        m_UI.BeginInvoke(New MethodInvoker(AddressOf StartNext))
    End Sub

    Public Sub OnMessage(ByVal refid As String, ByVal message As String) Implements IPACTwareAsyncActionEvents.OnMessage
        m_Wnd.OnProgress(CSng((m_Pos - 1) / m_Col.Count * 100), message)
    End Sub

    Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        m_Wnd = wnd
        StartNext()
    End Sub

    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        If Not m_Done AndAlso m_Current IsNot Nothing Then m_Current.CancelAction(m_Refid)
        Return m_Done
    End Function

    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        m_Wnd = Nothing
    End Sub

    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return m_Refid
        End Get
    End Property

    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
        Get
            Return "3.5"
        End Get
    End Property

    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_PWPO
        End Get
    End Property

End Class
