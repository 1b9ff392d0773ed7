' Draws two small circular LEDs side by side that alternate between green and the background
' colour, forming a blinking activity indicator. Toggle flips the shared m_ToggleFlag and repaints
' at once through its own Graphics. The Paint handler redraws from the same flag, so both paths
' show the same state.
Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports System.Drawing
Public Class ctrlLEDIndicator
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Outer LED size in pixels; set to 10 in the constructor and not changed elsewhere in this
    ''' class.
    ''' </summary>
    Private m_Diameter As Long
    Private m_ToggleFlag As Boolean


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_Diameter = 10
    End Sub

    Private Function Redraw(ByVal graphic As Graphics) As Object
        Dim Width As Long
        Dim Height As Long

        Height = Me.Height
        Width = Me.Width

        graphic.Clear(Me.BackColor)
        ' Both LEDs are centred vertically around the quarter-width point. For Width 100, Height
        ' 20 and diameter 10, the left LED lands at x 18 and the right at x 32, both at y 5. They
        ' always get opposite flags, so exactly one is green.
        DrawLED(graphic, CLng((Width / 2 - m_Diameter) / 2 - 2), CLng(Height / 2 - m_Diameter / 2), m_ToggleFlag)
        DrawLED(graphic, CLng((Width / 2 + m_Diameter) / 2 + 2), CLng(Height / 2 - m_Diameter / 2), Not (m_ToggleFlag))
    End Function

    Friend Sub Toggle()
        Dim graphic As Graphics
        graphic = Me.CreateGraphics

        m_ToggleFlag = Not (m_ToggleFlag)
        Redraw(graphic)

        graphic.Dispose()
    End Sub

    
    Private Sub ctrlLEDIndicator_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        Dim graphic As Graphics
        graphic = e.Graphics
        Redraw(graphic)
    End Sub


    Private Sub DrawLED(ByVal graphic As Graphics, ByVal x As Long, ByVal y As Long, ByVal backgroundflag As Boolean)
        Dim b As Brush
        Dim r As Rectangle

        b = New SolidBrush(Color.Black)
        r = New Rectangle(0, 0, CInt(m_Diameter), CInt(m_Diameter))
        r.Offset(CInt(x), CInt(y))
        graphic.FillEllipse(b, r)
        b.Dispose()

        If backgroundflag Then
            b = New SolidBrush(BackColor)
        Else
            b = New SolidBrush(Color.Green)
        End If

        ' The inner circle is 2 pixels smaller and shifted by 1, which leaves a 1-pixel black ring
        ' from the first fill. A true flag fills it with BackColor, so that LED looks off.
        r = New Rectangle(0, 0, CInt(m_Diameter - 2), CInt(m_Diameter - 2))
        r.Offset(CInt(x + 1), CInt(y + 1))
        graphic.FillEllipse(b, r)
        b.Dispose()
    End Sub

End Class
