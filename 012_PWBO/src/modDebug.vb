''' <summary>
''' Provides trace and error reporting for this assembly, switched on by SetDebugState, which is
''' expected to run first because it records the calling assembly's short name and creates the
''' clsDebug instance passed as the source to the log and error handler. TraceIn/TraceOut and
''' TraceFDTIn/TraceFDTOut bracket calls: entry lines are written at the current depth and then
''' raise m_StackDepth, exit lines lower it first, so nested calls appear indented by one space per
''' level. ShowData forwards each line to a trace object, if one is set, and to PWBOLog;
''' ShowExeption sends exceptions to PWBOError or a message box.
''' </summary>
Module modDebug
    Private m_Name As String
    Private m_DebugClass As PWUtil3.clsDebug
    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Integer, <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpWindowName As String) As Integer

    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    Private m_TracObj As Object = Nothing
    Private m_DebugActive As Boolean = False
    Private m_StackDepth As Integer = 0

    Friend Sub SetDebugState(ByVal active As Boolean)
        Dim type As Reflection.Assembly


        type = Reflection.Assembly.GetCallingAssembly()
        m_Name = type.FullName


        ' FullName begins with the simple name followed by a comma and version details; NextString
        ' with separator "," is used to cut it at that comma.
        m_Name = PWUtil3.clsStringUtil.NextString(m_Name, ",", "", False)


        m_DebugClass = New PWUtil3.clsDebug

        m_DebugActive = active

    End Sub


    Public Sub ShowExeption(ByVal exp As Exception)
        Try
            ' Frame 1 is the method that called ShowExeption, so the report names the method where
            ' the exception was caught rather than this helper.
            Dim stFrm As New System.Diagnostics.StackFrame(1)
            Dim mb As Reflection.MethodBase

            Dim success As Boolean = True

            mb = stFrm.GetMethod()

            If m_DebugActive Then
                ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)
            End If

            ' If the error handler is not set or its Add call throws, the report falls back to a
            ' message box so it is not lost; the outer Catch keeps reporting from raising a new
            ' exception.
            If PWBOError IsNot Nothing Then
                Try
                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & _
                                  "METHOD: " & mb.ReflectedType.Name & "->" & mb.Name _
                                  & vbNewLine & "ERROR : " & exp.ToString)
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If

            If Not success Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & _
                          "METHOD: " & mb.ReflectedType.Name & "->" & mb.Name _
                          & vbNewLine & "ERROR : " & exp.ToString, MsgBoxStyle.Information)
            End If
        Catch ex As Exception
        End Try

    End Sub


    Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
        Dim proty As PWID.PACTwareEnumLogTyp


        If Not m_DebugActive Then
            Exit Sub
        End If

        Try

            If m_TracObj IsNot Nothing Then

                ' Late-bound call; if it throws, the trace object is dropped so later lines go to
                ' the log only.
                m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)
            End If

        Catch ex As Exception
            m_TracObj = Nothing
        End Try

        If PWBOLog IsNot Nothing Then

            ' PROT_ERROR maps to the error level, PROT_TRACE to debug, and PROT_INFO or any other
            ' value to the log's trace level.
            Select Case typ
                Case PROT_ERROR
                    proty = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR
                Case PROT_TRACE
                    proty = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG
                Case Else
                    proty = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE
            End Select
            PWBOLog.Add(m_DebugClass, proty, datastr)

        End If

    End Sub

    Public Sub TraceFDTIn(ByVal text As String)

        If Not m_DebugActive Then
            Exit Sub
        End If

        Try

            ShowData(PROT_TRACE, "+FDT->" & text)
            ' Depth is raised after writing, so the entry line stays at the caller's indentation
            ' and lines inside the call are indented one more space.
            m_StackDepth += 1

        Catch
        End Try

    End Sub

    Public Sub TraceIn()


        If Not m_DebugActive Then
            Exit Sub
        End If

        Try
            Dim stFrm As New System.Diagnostics.StackFrame(1)
            Dim mb As Reflection.MethodBase


            mb = stFrm.GetMethod()

            ShowData(PROT_TRACE, "+" & mb.ReflectedType.Name & "->" & mb.Name)
            m_StackDepth += 1
        Catch
        End Try

    End Sub

    Public Sub TraceOut(Optional ByVal debugtime As PWUtil3.clsTimeMeasure = Nothing)

        If Not m_DebugActive Then
            Exit Sub
        End If

        Try
            Dim stFrm As New System.Diagnostics.StackFrame(1)
            Dim mb As Reflection.MethodBase
            Dim Text As String

            ' Depth is lowered before writing so the exit line lines up with its entry line;
            ' clamping at zero keeps an unmatched TraceOut from passing a negative count to Space,
            ' which would throw.
            m_StackDepth -= 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If


            mb = stFrm.GetMethod()
            Text = mb.ReflectedType.Name & "->" & mb.Name


            If Not debugtime Is Nothing Then
                ' With a timer, a method Foo in class Bar is written as "-Bar->Foo (t)", where t
                ' is the timer's ToString text.
                Text = Text & " (" & debugtime.ToString & ")"
            End If

            ShowData(PROT_TRACE, "-" & Text)

        Catch
        End Try
    End Sub

    Public Sub TraceFDTOut(ByVal text As String)

        If Not m_DebugActive Then
            Exit Sub
        End If

        Try
            m_StackDepth -= 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If

            ShowData(PROT_TRACE, "-FDT->" & text)

        Catch
        End Try
    End Sub

End Module
