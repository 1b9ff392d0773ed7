' Tracing and error reporting shared by the component's classes. TraceIn and TraceOut read the
' calling method from the stack and bracket its trace lines with + and -, indented by a shared
' depth counter, so each TraceIn needs a matching TraceOut. ShowData sends each line to an
' optional late-bound trace object and to the PWBOLog logbook. ShowExeption reports a caught
' exception through PWBOError, or in a message box.
Option Explicit On
Option Strict Off

Imports System.Windows.Forms
Imports PWID
Imports PWUtil3

Module modDebug

#Region "Win32-DLL"
  Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer
#End Region

#Region "Consts"
  Public Const PROT_INFO As Integer = 0
  Public Const PROT_ERROR As Integer = 1
  Public Const PROT_TRACE As Integer = 2
#End Region

#Region "Private Member"
  Private m_Name As String
  Private m_DebugClass As PWUtil3.clsDebug

#End Region

#Region "Public Member"
  Private m_TracObj As Object = Nothing
#End Region

  Private m_Initialized As Boolean = False
  Private m_StackDepth As Integer = 0

  ''' <summary>
  ''' Runs once, started lazily from ShowData. It must run before m_DebugClass is used, because that
  ''' object is the source of every log and error entry.
  ''' </summary>
  Private Sub Initialize()
    If m_Initialized = True Then Exit Sub

    Dim asm As System.Reflection.Assembly

    asm = System.Reflection.Assembly.GetCallingAssembly
    m_Name = asm.FullName
    m_Name = PWUtil3.clsStringUtil.NextString(m_Name, ",", "", False)
    m_DebugClass = New PWUtil3.clsDebug
    m_Initialized = True

  End Sub
  Public Sub ShowExeption(ByVal exp As Exception)
    Try
      Dim stackframe As System.Diagnostics.StackFrame
      Dim methodbase As System.Reflection.MethodBase
      Dim state As Boolean = True

      ' Frame 1 is the method whose Catch block called here, so the report names that method and
      ' not ShowExeption.
      stackframe = New System.Diagnostics.StackFrame(1)
      methodbase = stackframe.GetMethod

      ' The value 1 is PROT_ERROR. This call also runs Initialize, so m_DebugClass is set before
      ' PWBOError.Add uses it below.
      ShowData(1, Space(m_StackDepth) & "ERROR: " & exp.Message)

      If Not PWBOError Is Nothing Then
        Try
          PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & "METHOD: " & methodbase.ReflectedType.Name & "->" & methodbase.Name & vbNewLine & "ERROR : " & exp.ToString)
        Catch
          state = False
        End Try
      Else
        state = False
      End If

      ' Falls back to a message box when no error handler is assigned or its Add threw.
      If state = False Then
        MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbNewLine & vbNewLine & "METHOD: " & methodbase.ReflectedType.Name & "->" & methodbase.Name & vbNewLine & "ERROR : " & exp.ToString, MsgBoxStyle.Information)
      End If
    Catch
      'Nothing should happend
    End Try
  End Sub

  Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
    Initialize()

    Try
      If Not m_TracObj Is Nothing Then
        ' This late-bound call needs Option Strict Off. If it throws, the object is dropped and
        ' later lines go only to the logbook.
        m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) + datastr)
      End If
    Catch ex As Exception
      m_TracObj = Nothing
    End Try

    Dim logtyp As PWID.PACTwareEnumLogTyp
    If Not PWBOLog Is Nothing Then
      ' PROT_INFO and any unknown value map to the debug log type.
      Select Case typ
        Case PROT_ERROR
          logtyp = PACTwareEnumLogTyp.ID_LOG_ERROR
        Case PROT_TRACE
          logtyp = PACTwareEnumLogTyp.ID_LOG_TRACE
        Case Else
          logtyp = PACTwareEnumLogTyp.ID_LOG_DEBUG
      End Select
      PWBOLog.Add(m_DebugClass, logtyp, datastr)
    End If
  End Sub

  Public Sub TraceFDTIn(ByVal text As String)
    Try
      ShowData(PROT_TRACE, "+FDT->" & text)
      m_StackDepth = m_StackDepth + 1
    Catch
      'Nothing
    End Try
  End Sub

  Public Sub TraceIn()
    Try

      Dim stackframe As System.Diagnostics.StackFrame
      Dim methodbase As System.Reflection.MethodBase

      stackframe = New System.Diagnostics.StackFrame(1)
      methodbase = stackframe.GetMethod

      ShowData(PROT_TRACE, "+" & methodbase.ReflectedType.Name & "->" & methodbase.Name)
      m_StackDepth = m_StackDepth + 1
    Catch
      'Nothing
    End Try
  End Sub

  Public Sub TraceOut(Optional ByVal debugtime As clsTimeMeasure = Nothing)
    Try

      Dim stackframe As System.Diagnostics.StackFrame
      Dim methodbase As System.Reflection.MethodBase
      Dim text As String

      stackframe = New System.Diagnostics.StackFrame(1)
      ' The depth drops before printing so the exit line lines up with its entry. For example,
      ' TraceIn at depth 0 prints "+X" unindented and leaves depth 1, and TraceOut then returns it
      ' to 0 and prints "-X" unindented. The clamp stops an unmatched TraceOut from making the
      ' depth negative.
      m_StackDepth = m_StackDepth - 1
      If m_StackDepth < 0 Then m_StackDepth = 0
      methodbase = stackframe.GetMethod
      text = methodbase.ReflectedType.Name & "->" & methodbase.Name
      If Not debugtime Is Nothing Then
        text = text & " (" & debugtime.ToString & ")"
      End If
      ShowData(PROT_TRACE, "-" & text)
    Catch
      'Nothing
    End Try
  End Sub

  Public Sub TraceFDTOut(ByVal text As String)
    Try

      m_StackDepth = m_StackDepth - 1
      If m_StackDepth < 0 Then m_StackDepth = 0
      ShowData(PROT_TRACE, "-FDT->" & text)
    Catch
      'Nothing
    End Try
  End Sub

End Module
