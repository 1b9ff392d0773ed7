''' <summary>
''' A frame window: hosts one part's control (or, as a progress window, a state line, a bar and a
''' Cancel button), and is the IPACTwareWindow and the control's event sink. It closes only through
''' Unload: every window sink's UnloadValid and then the control's Unload must agree, after which the
''' sinks get OnUnload. The close box takes the same way.
''' </summary>
Public Class frmWindow
    Inherits Form
    Implements IPACTwareWindow, IPACTwareControlEvents

    Private m_UI As clsUIKernel
    Private m_Id As String
    Private m_Source As IPACTwareDescriptor
    Private m_Typ As PACTwareEnumWindowTyp
    Private m_UiTyp As PACTwareEnumUserinterfaceType
    Private m_UiTypInfo As String
    Private m_Control As IPACTwareControl
    Private m_Sinks As New List(Of IPACTwareWindowEvents)
    Private m_Unloaded As Boolean
    Private m_Cancel As Boolean
    Private m_State As Label
    Private m_Bar As ProgressBar

    Friend Sub New(ByVal ui As clsUIKernel, ByVal id As String, ByVal src As IPACTwareDescriptor, ByVal typ As PACTwareEnumWindowTyp, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String, ByVal ctrl As Control)
        m_UI = ui
        m_Id = id
        m_Source = src
        m_Typ = typ
        m_UiTyp = uityp
        m_UiTypInfo = typinfo
        If TypeOf src Is IPACTwareInfomation Then Text = CType(src, IPACTwareInfomation).Name
        If ctrl IsNot Nothing Then
            m_Control = CType(ctrl, IPACTwareControl)
            ClientSize = ctrl.Size
            ctrl.Dock = DockStyle.Fill
            Controls.Add(ctrl)
        End If
        If typ <> PACTwareEnumWindowTyp.ID_WINDOW_MDI Then
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = False
            MinimizeBox = False
        End If
        If typ = PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS Then
            Text = typinfo
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            ClientSize = New Size(360, 100)
            m_State = New Label With {.Left = 12, .Top = 10, .Width = 336, .AutoEllipsis = True}
            m_Bar = New ProgressBar With {.Left = 12, .Top = 36, .Width = 336, .Height = 18}
            Dim cancel As New Button With {.Text = "Cancel", .Left = 273, .Top = 66}
            AddHandler cancel.Click, Sub() m_Cancel = True
            Controls.AddRange(New Control() {m_State, m_Bar, cancel})
            CancelButton = cancel
        End If
    End Sub

    ''' <summary>The sinks' OnLoad runs once the window is up; a sink may unload it from there.</summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        For Each sink As IPACTwareWindowEvents In m_Sinks.ToArray()
            If m_Unloaded Then Exit For
            sink.OnLoad(Me)
        Next
    End Sub

    ''' <summary>
    ''' When the main window closes, its exit sequence unloads the windows. A DialogResult (a
    ''' button's, which Mono sets before the button's Click handlers run) closes a modal window after
    ''' the current message, as on .NET: it unloads then, unless a handler unloaded it already.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If Not m_Unloaded AndAlso e.CloseReason <> CloseReason.MdiFormClosing Then
            If Modal AndAlso DialogResult <> DialogResult.None Then
                e.Cancel = True
                BeginInvoke(New MethodInvoker(Sub() Unload()))
            Else
                e.Cancel = Not UnloadValid()
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Function UnloadValid() As Boolean
        For Each sink As IPACTwareWindowEvents In m_Sinks.ToArray()
            If Not sink.UnloadValid(Me) Then Return False
        Next
        If m_Control IsNot Nothing Then
            If Not m_Control.Unload() Then Return False
        End If
        m_Unloaded = True
        For Each sink As IPACTwareWindowEvents In m_Sinks.ToArray()
            sink.OnUnload(Me)
        Next
        m_UI.RemoveWindow(Me)
        Return True
    End Function

    ''' <summary>Closes without asking (the exit sequence, once a window refused).</summary>
    Friend Sub CloseUnasked()
        m_Unloaded = True
        m_UI.RemoveWindow(Me)
        Close()
    End Sub

    Public Function Unload() As Boolean Implements IPACTwareWindow.Unload
        If m_Unloaded Then Return True
        If Not UnloadValid() Then Return False
        Close()
        ' Mono leaves a modal window open that is closed while another one above it runs: it is
        ' hidden, and the windows its ShowDialog disabled are enabled as a close does.
        If Modal AndAlso Visible Then
            Hide()
            OnFormClosed(New FormClosedEventArgs(CloseReason.None))
        End If
        Return True
    End Function

    ''' <summary>The control has let go of the window; closing is left to Unload.</summary>
    Private Sub IPACTwareControlEvents_OnUnload() Implements IPACTwareControlEvents.OnUnload
    End Sub

    Public Function AddEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.AddEventSink
        If m_Sinks.Contains(sink) Then Return False
        m_Sinks.Add(sink)
        Return True
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.RemoveEventSink
        Return m_Sinks.Remove(sink)
    End Function

    Public Sub ShowWindow() Implements IPACTwareWindow.Show
        If Visible Then Activate() Else Show()
    End Sub

    ''' <summary>Progress windows show progress (0 to 100) and state; False once Cancel was pressed.</summary>
    Public Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean Implements IPACTwareWindow.OnProgress
        If m_Bar IsNot Nothing Then
            m_Bar.Value = CInt(Math.Max(0, Math.Min(100, progress)))
            m_State.Text = state
            m_State.Refresh()
            m_Bar.Refresh()
        End If
        Return Not m_Cancel
    End Function

    Public ReadOnly Property WindowTyp() As PACTwareEnumWindowTyp Implements IPACTwareWindow.Typ
        Get
            Return m_Typ
        End Get
    End Property

    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IPACTwareWindow.Source
        Get
            Return m_Source
        End Get
    End Property

    Public ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType Implements IPACTwareWindow.UiTyp
        Get
            Return m_UiTyp
        End Get
    End Property

    Public ReadOnly Property UiTypInfo() As String Implements IPACTwareWindow.UiTypInfo
        Get
            Return m_UiTypInfo
        End Get
    End Property

    Public Property Caption() As String Implements IPACTwareWindow.Caption
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    Public Property Language() As Integer Implements IPACTwareWindow.Language
        Get
            If m_Control Is Nothing Then Return m_UI.Language
            Return m_Control.Language
        End Get
        Set(ByVal value As Integer)
            If m_Control IsNot Nothing Then m_Control.Language = value
        End Set
    End Property

    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
        Get
            Return "3.5"
        End Get
    End Property

    Public ReadOnly Property DescriptorTyp() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
        Get
            Return PACTwareEnumObjectTyp.ID_PWWINDOW
        End Get
    End Property

End Class
