''' <summary>
''' Trace output for the library's own classes: entries and exits of methods and caught exceptions
''' go to System.Diagnostics.Trace, named after the calling method.
''' </summary>
Friend Module modDebug

    Private m_StackDepth As Integer = 0

    Public Sub ShowExeption(ByVal exp As Exception)
        Try
            Dim method As System.Reflection.MethodBase = New StackFrame(1).GetMethod
            Trace.WriteLine(Space(m_StackDepth) & "ERROR: " & method.ReflectedType.Name & "->" & method.Name & ": " & exp.ToString)
        Catch
        End Try
    End Sub

    Public Sub TraceIn()
        Try
            Dim method As System.Reflection.MethodBase = New StackFrame(1).GetMethod
            Trace.WriteLine(Space(m_StackDepth) & "+" & method.ReflectedType.Name & "->" & method.Name)
            m_StackDepth = m_StackDepth + 1
        Catch
        End Try
    End Sub

    Public Sub TraceOut()
        Try
            Dim method As System.Reflection.MethodBase = New StackFrame(1).GetMethod
            m_StackDepth = Math.Max(m_StackDepth - 1, 0)
            Trace.WriteLine(Space(m_StackDepth) & "-" & method.ReflectedType.Name & "->" & method.Name)
        Catch
        End Try
    End Sub

End Module
