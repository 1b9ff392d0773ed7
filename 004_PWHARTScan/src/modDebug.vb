''' <summary>
''' Diagnostic output. ShowData sends each line to the host log PWBOLog when it is set, and to an
''' external COM tracer object that is created only while a tracer window is open. TraceIn and
''' TraceOut bracket a method, log its class and name from the stack, and move a shared depth
''' counter that indents tracer lines, so the calls must be paired. ShowExeption reports an
''' exception with the catching method, using PWBOError and falling back to a message box.
''' </summary>
Module modDebug

    ' Level 0 = Info
    ' Level 1 = Error
    ' Level 2 = Trace

    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    Private m_TracObj As Object = Nothing
    Private m_Name As String

    Private m_DebugClass As clsDebug

    Private m_Initialized As Boolean = False

    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer

    Private Sub Initialize()

        If m_Initialized = False Then

            Dim ass As System.Reflection.Assembly
            ' Initialize is only called from ShowData in this module, so the calling assembly is
            ' this one. Its full name ("Name, Version=..., ...") supplies the name that tags
            ' tracer lines.
            ass = System.Reflection.Assembly.GetCallingAssembly()
            m_Name = ass.FullName
            m_Name = NextString(m_Name, ",", "", False)
            m_DebugClass = New clsDebug()

            ' The tracer object is created only while a window with this title is open (looked up
            ' managed, without user32).
            If Array.Exists(Process.GetProcesses(), Function(p) p.MainWindowTitle = "SELBERO Debug Tracer") Then
                Try
                    m_TracObj = CreateObject("FSDebugTrace.clsDebugTrace")
                Catch ex As Exception
                    m_TracObj = Nothing
                    ' When COM creation fails, the tracer stays unset and ShowData writes to the
                    ' log only.
                    Exit Sub
                End Try
            End If
        End If

    End Sub

    Private m_StackDepth As Integer = 0

    Public Sub ShowExeption(ByVal exp As Exception)

        Try

            Dim alreadyAdded As Boolean = True
            Dim method As System.Reflection.MethodBase
            ' Frame 1 is the caller of ShowExeption, so the report names the method that caught
            ' the exception rather than this one.
            Dim mstackTrace As New StackFrame(1)
            method = mstackTrace.GetMethod
            ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)

            If Not PWBOError Is Nothing Then
                Try
                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbCrLf & vbCrLf & _
                                                "METHOD: " & method.ReflectedType.Name & "->" & method.Name & vbCrLf & _
                                                 "ERROR : " & exp.ToString)

                Catch ex As Exception
                    alreadyAdded = False
                End Try
            Else
                alreadyAdded = False
            End If

            ' The message box appears when no error sink is set or its Add throws. The outer empty
            ' Catch keeps reporting from ever raising an error itself.
            If alreadyAdded = False Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbCrLf & vbCrLf & _
                       "METHOD: " & method.ReflectedType.Name & "->" & method.Name & vbCrLf & _
                       "ERROR : " & exp.ToString, MsgBoxStyle.Information)
            End If

        Catch
        End Try

    End Sub

    Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
        Dim typ2 As PWID.PACTwareEnumLogTyp

        ' Initialize the protocol mechanism

        Initialize()

        Try
            If Not m_TracObj Is Nothing Then
                Call m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)
            End If
        Catch
            ' Any failure of the late-bound call drops the tracer, so later lines skip it instead
            ' of failing again.
            m_TracObj = Nothing
        End Try

        If Not PWBOLog Is Nothing Then
            ' PROT_INFO and any unknown level map to the debug log type. The log gets the text
            ' without the depth indentation.
            Select Case typ
                Case PROT_ERROR
                    typ2 = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR
                Case PROT_TRACE
                    typ2 = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE
                Case Else
                    typ2 = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG
            End Select
            PWBOLog.Add(m_DebugClass, typ2, datastr)
        End If
    End Sub

    Public Sub TraceIn()

        Try
            Dim method As System.Reflection.MethodBase
            Dim mstackTrace As New StackFrame(1)
            method = mstackTrace.GetMethod
            ShowData(PROT_TRACE, "+" & method.ReflectedType.Name & "->" & method.Name)
            ' Depth grows only after the entry line is written. For example, A entering at depth 0
            ' writes its "+" line unindented, and the lines inside A are indented by one space.
            m_StackDepth = m_StackDepth + 1
        Catch
        End Try

    End Sub

    Public Sub TraceOut()

        Try
            Dim method As System.Reflection.MethodBase
            Dim mstackTrace As New StackFrame(1)
            ' Decrementing before writing lines up the exit line with its entry line. The clamp at
            ' 0 keeps an unmatched TraceOut from passing a negative count to Space, which would
            ' throw.
            m_StackDepth = m_StackDepth - 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If
            method = mstackTrace.GetMethod
            ShowData(PROT_TRACE, "-" & method.ReflectedType.Name & "->" & method.Name)
        Catch
        End Try
    End Sub


End Module
