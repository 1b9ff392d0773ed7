' Sends debug, trace and error text to up to two outputs: a late-bound COM trace object, created
' only when a process with a particular main window title is running, and the host log held in a
' global. ShowData starts the one-time setup itself, so any public routine may be called first.
' TraceIn and TraceOut bracket a method and share a depth counter that indents the tracer's lines
' by one space per open level. ShowExeption logs the error, then reports it to the global error
' handler or, failing that, in a message box.
Option Explicit On

Friend Module modDebug
    Public Const PROT_INFO As Int32 = 0
    Public Const PROT_ERROR As Int32 = 1
    Public Const PROT_TRACE As Int32 = 2

    Private m_Name As String
    Private m_DebugClass As PWUtil3.clsDebug

    Private m_TracObj As Object = Nothing
    Private m_Initialized As Boolean = False
    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Int32, ByVal lpWindowName As String) As Int32
    Private m_StackDepth As Int32 = 0
    ''' <summary>
    ''' m_Initialized is set before the tracer lookup, so a missing tracer window or a failed
    ''' CreateObject is not retried on later calls.
    ''' </summary>
    Private Sub Initialize()
        If m_Initialized Then
            Exit Sub
        End If

        Dim Ass As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly()
        m_Name = Ass.FullName
        ' An assembly full name starts with its simple name followed by a comma, so cutting at ','
        ' leaves that name as the label sent with each tracer line.
        m_Name = PWUtil3.clsStringUtil.NextString(m_Name, ",", "", False)
        m_DebugClass = New PWUtil3.clsDebug
        m_Initialized = True

        ' prüfen ob das Logwindow vorhanden ist
        ' sonst kein Tracing einschalten
        If Not Array.Exists(Process.GetProcesses(), Function(p) p.MainWindowTitle = "SELBERO Debug Tracer") Then
            ' Without the tracer window, m_TracObj stays Nothing and only the host log receives
            ' output.
            Exit Sub
        End If
        Try
            m_TracObj = CreateObject("FSDebugTrace.clsDebugTrace")
        Catch ex As System.Exception
            m_TracObj = Nothing
        End Try

    End Sub

    Public Sub ShowExeption(ByVal exp As System.Exception)
        Try

            Dim bSend As Boolean

            ' Frame 1 is the method that called ShowExeption, whose type and name go into the
            ' report.
            Dim str As New System.Diagnostics.StackFrame(1)
            Dim meth As System.Reflection.MethodBase

            ' Method:
            meth = str.GetMethod

            bSend = True
            ' This call also runs Initialize, which sets m_DebugClass before it is passed to the
            ' error handler below.
            ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)


            If PWBOError IsNot Nothing Then
                Try
                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbCrLf & vbCrLf & "METHOD: " & meth.ReflectedType.Name & "->" & meth.Name & vbCrLf & "ERROR : " & exp.ToString)
                Catch
                    bSend = False
                End Try
            Else
                bSend = False
            End If
            ' The message box appears when no error handler is set or when its Add throws.
            If Not bSend Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbCrLf & vbCrLf & "METHOD: " & meth.ReflectedType.Name & "->" & meth.Name & vbCrLf & "ERROR : " & exp.ToString, MsgBoxStyle.Information)
            End If

        Catch
        End Try
    End Sub

    Public Sub ShowData(ByVal typ As Int32, ByVal datastr As String)
        Initialize()
        Dim newtyp As PWID.PACTwareEnumLogTyp

        ' A tracer call that throws drops the object, so later messages skip it.
        Try
            If Not m_TracObj Is Nothing Then
                m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)
            End If
        Catch
            m_TracObj = Nothing
        End Try
        If PWBOLog Is Nothing Then
            Exit Sub
        End If


        ' PROT_INFO and any unknown value map to the debug level.
        Select Case typ
            Case PROT_ERROR
                newtyp = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR
            Case PROT_TRACE
                newtyp = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE
            Case Else
                newtyp = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG
        End Select

        ' The host log receives the text without the depth indent that the tracer gets.
        PWBOLog.Add(m_DebugClass, newtyp, datastr)
    End Sub

    Public Sub TraceIn()
        Try
            Dim str As New System.Diagnostics.StackFrame(1)
            Dim meth As System.Reflection.MethodBase

            ' Method:
            meth = str.GetMethod
            ShowData(PROT_TRACE, "+" & meth.ReflectedType.Name & "->" & meth.Name)
            ' The depth grows after the '+' line, so that line keeps the outer indent and the
            ' method's own messages sit one space deeper.
            m_StackDepth = m_StackDepth + 1
        Catch
        End Try
    End Sub

    Public Sub TraceOut(Optional ByVal debugtime As PWUtil3.clsTimeMeasure = Nothing)
        Try
            Dim str As New System.Diagnostics.StackFrame(1)
            Dim meth As System.Reflection.MethodBase
            ' The depth shrinks before printing, so the '-' line lines up with its '+' line; the
            ' clamp keeps an unmatched TraceOut from going negative.
            m_StackDepth = m_StackDepth - 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If

            ' Method:
            meth = str.GetMethod

            Dim tmp As String = meth.ReflectedType.Name & "->" & meth.Name
            If Not debugtime Is Nothing Then
                tmp = tmp & " (" & debugtime.ToString & ")"
            End If
            ShowData(PROT_TRACE, "-" & tmp)
        Catch
        End Try
    End Sub
End Module
