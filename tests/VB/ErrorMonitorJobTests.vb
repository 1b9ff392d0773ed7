Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' The error monitor (005) in the program as its start joins it, opened from the View menu.
''' </summary>
<Collection("Kernel")> Public Class ErrorMonitorJobTests
    Implements IDisposable

    Private ReadOnly m_Run As New ProgramRun

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closed again, so the next start does not reopen it.
        If Monitor() IsNot Nothing Then m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Fehler-Monitor")
        m_Run.Dispose()
    End Sub

    ''' <summary>The monitor's window if it is open.</summary>
    Private Function Monitor() As Form
        Return Enumerable.Range(1, m_Run.UI.Count).Select(Function(i) CType(m_Run.UI.Item(i), Form)).FirstOrDefault(Function(f) f.Controls.Find("lsvData", True).Length > 0)
    End Function

    <Fact> Public Sub AnErrorOfSeveralLinesShowsItsTextInTheList()
        ' The frame reopens the monitor when it was open at the last end.
        If Monitor() Is Nothing Then m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Fehler-Monitor")
        Dim wnd As Form = Monitor()
        ' The error window the kernel shows is closed as a user does with OK.
        m_Run.Modal.Enqueue(Sub(f) Click(f, "btOK"))
        ' A device object reports an exception as a heading, an empty line and the cause.
        CType(m_Run.Kernel, IPACTwareErrorHandler).Add(m_Run.AddNode("standinhartcomm"), "Unhandled exception" & vbCrLf & vbCrLf & "ERROR : not registered")
        Pump()
        Click(wnd, "btAcknowledge")
        Pump()
        Dim list As ListView = Find(Of ListView)(wnd, "lsvData")
        Assert.Equal("Unhandled exception  ERROR : not registered", list.Items(0).SubItems(3).Text)
        ' The row's Text cell on the screen: its text is more dark pixels than a line the height of the row.
        Dim cell As Rectangle = list.RectangleToScreen(list.Items(0).SubItems(3).Bounds)
        Using shot As New Bitmap(cell.Width, cell.Height)
            Graphics.FromImage(shot).CopyFromScreen(cell.Location, Point.Empty, cell.Size)
            Dim ink As Integer = Enumerable.Range(0, cell.Width).Sum(Function(x) Enumerable.Range(0, cell.Height).Count(Function(y) shot.GetPixel(x, y).GetBrightness() < 0.4))
            Assert.True(ink > cell.Height, "Text cell blank")
        End Using
    End Sub

End Class
