Namespace ButtonLibrary

    ''' <summary>
    ''' Push button of the frame's button bars.
    ''' </summary>
    Public Class CommandButton
        Inherits Button
    End Class

    ''' <summary>
    ''' Bar of buttons at the bottom of a window. Buttons keep their designer places and anchors;
    ''' a control given a minimum or maximum width stretches over the room between its left and
    ''' right neighbours whenever the bar lays out, but never below its minimum or, when the
    ''' maximum is not 0, above its maximum.
    ''' </summary>
    Public Class ButtonBar
        Inherits Panel

        Private Const GAP As Integer = 4
        Private m_MinWidth As New System.Collections.Generic.Dictionary(Of Control, Integer)
        Private m_MaxWidth As New System.Collections.Generic.Dictionary(Of Control, Integer)
        Private m_UseMaxLeftOffset As Boolean

        ''' <summary>
        ''' True: a stretching control starts right after its left neighbours. False: it keeps its
        ''' designer left edge and only its right edge follows the bar.
        ''' </summary>
        Public Property UseMaxLeftOffset() As Boolean
            Get
                Return m_UseMaxLeftOffset
            End Get
            Set(ByVal Value As Boolean)
                m_UseMaxLeftOffset = Value
                PerformLayout()
            End Set
        End Property

        Public Sub SetMinWidth(ByVal ctrl As Control, ByVal width As Integer)
            m_MinWidth(ctrl) = width
            PerformLayout()
        End Sub

        ''' <summary>
        ''' 0 means no maximum.
        ''' </summary>
        Public Sub SetMaxWidth(ByVal ctrl As Control, ByVal width As Integer)
            m_MaxWidth(ctrl) = width
            PerformLayout()
        End Sub

        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            Dim ctrl As Control
            Dim other As Control
            Dim left As Integer
            Dim right As Integer
            Dim width As Integer
            For Each ctrl In Controls
                If m_MinWidth.ContainsKey(ctrl) OrElse m_MaxWidth.ContainsKey(ctrl) Then
                    left = If(m_UseMaxLeftOffset, 0, ctrl.Left - GAP)
                    right = ClientSize.Width
                    For Each other In Controls
                        If other IsNot ctrl AndAlso other.Visible Then
                            If other.Left < ctrl.Left AndAlso m_UseMaxLeftOffset Then left = Math.Max(left, other.Right)
                            If other.Left > ctrl.Left Then right = Math.Min(right, other.Left)
                        End If
                    Next
                    width = right - left - 2 * GAP
                    If m_MaxWidth.ContainsKey(ctrl) AndAlso m_MaxWidth(ctrl) > 0 Then width = Math.Min(width, m_MaxWidth(ctrl))
                    If m_MinWidth.ContainsKey(ctrl) Then width = Math.Max(width, m_MinWidth(ctrl))
                    ctrl.SetBounds(left + GAP, ctrl.Top, width, ctrl.Height)
                End If
            Next
        End Sub
    End Class

End Namespace
