''' <summary>
''' Sends diagnostic text to an optional trace object and to PWBOLog, indenting trace lines by a
''' shared nesting depth. On first use, ShowData records a name cut from the assembly's full name
''' and a clsDebug sender. It maps PROT_ERROR to error, PROT_TRACE to debug and any other type to
''' the trace log level. TraceIn and TraceFDTIn log "+" and then raise the depth. TraceOut and
''' TraceFDTOut lower it, clamped at zero, and then log "-", so paired calls keep indentation
''' aligned. ShowExeption reports the calling method through PWBOError, using a message box if that
''' is absent or throws.
''' </summary>
Module modDebug
    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2
    Private m_Name As String
    Private m_DebugClass As PWUtil3.clsDebug
    Private m_TracObj As Object = Nothing
    Private m_Initialized As Boolean = False
    Private m_StackDepth As Integer = 0

    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Integer, _
        ByVal lpWindowName As String) As Integer

    Private Sub Initialize()
        If m_Initialized Then
            Exit Sub
        End If
        Dim assmeb As System.Reflection.Assembly = System.Reflection.Assembly.GetCallingAssembly
        m_Name = assmeb.FullName
        m_Name = PWUtil3.clsStringUtil.NextString(m_Name, ",", "", False)
        m_DebugClass = New PWUtil3.clsDebug
        m_Initialized = True
    End Sub
    Sub ShowExeption(ByVal exp As Exception)
        Try
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(1)
            Dim blistserror As Boolean = True
            Dim mtd As System.Reflection.MethodBase = st.GetMethod
            ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)
            If Not PWBOError Is Nothing Then
                Try
                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & "METHOD: " & mtd.ReflectedType.Name & "->" & mtd.Name & vbNewLine & "ERROR : " & exp.ToString)
                Catch ex As Exception
                    blistserror = False
                End Try
            Else
                blistserror = False
            End If
            If Not blistserror Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & "METHOD: " & mtd.ReflectedType.Name & "->" & mtd.Name & vbNewLine & "ERROR : " & exp.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
        Dim logtype As PWID.PACTwareEnumLogTyp
        Initialize()
        Try
            If Not m_TracObj Is Nothing Then
                m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)
            End If
        Catch ex As Exception
            m_TracObj = Nothing
        End Try
        If Not PWBOLog Is Nothing Then
            Select Case typ
                Case PROT_ERROR
                    logtype = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR
                Case PROT_TRACE
                    logtype = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG
                Case Else
                    logtype = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE
            End Select
            PWBOLog.Add(m_DebugClass, logtype, datastr)
        End If

    End Sub
    Sub TraceFDTIn(ByVal text As String)
        Try
            ShowData(PROT_TRACE, "+FDT->" & text)
            m_StackDepth = m_StackDepth + 1
        Catch ex As Exception

        End Try
    End Sub
    Sub TraceIn()
        Dim mtd As System.Reflection.MethodBase

        Try
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(1)
            mtd = st.GetMethod
            ShowData(PROT_TRACE, "+" & mtd.ReflectedType.Name & "->" & mtd.Name)
            m_StackDepth = m_StackDepth + 1
        Catch ex As Exception

        End Try
    End Sub
    Sub TraceOut(Optional ByVal debugtime As PWUtil3.clsTimeMeasure = Nothing)
        Dim mtd As System.Reflection.MethodBase

        Try
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(1)
            m_StackDepth = m_StackDepth - 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If
            mtd = st.GetMethod
            Dim debugtext As String
            debugtext = mtd.ReflectedType.Name & "->" & mtd.Name
            If Not debugtime Is Nothing Then
                debugtext = debugtext & " (" & debugtime.ToString & ")"
            End If
            ShowData(PROT_TRACE, "-" & debugtext)
        Catch ex As Exception

        End Try
    End Sub
    Sub TraceFDTOut(ByVal text As String)
        Try
            m_StackDepth = m_StackDepth - 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If
            ShowData(PROT_TRACE, "-FDT->" & text)
        Catch ex As Exception

        End Try
    End Sub
End Module
