''' <summary>
''' Measures the time from its creation; the trace routines append ToString to a method's exit
''' line.
''' </summary>
Public Class clsTimeMeasure
    Private m_Watch As Stopwatch = Stopwatch.StartNew()

    Public Overrides Function ToString() As String
        Return m_Watch.ElapsedMilliseconds & " ms"
    End Function
End Class
