' Routes trace, log and exception output to an optional late-bound trace object and to the host's
' log and error-handler interfaces. ShowData is the hub that every other routine calls. It sets up
' the module name once, sends depth-indented text to the trace object, and maps PROT_ codes to log
' types for PWBOLog. TraceIn and TraceFDTIn raise a shared depth counter, and TraceOut and
' TraceFDTOut lower it, so entries and exits must be paired to keep the indentation right.
' ShowExeption reports through PWBOError and uses a message box if that path fails.
Option Strict Off
Option Explicit On

Imports PWUtil3
Imports System.Reflection
Imports PWID
Imports System.Windows.Forms
Imports PACTwareHelper
Imports System.Runtime.InteropServices

Module modDebug
    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    Private m_Name As String
    Private m_DebugClass As clsDebug

    Private Declare Auto Function FindWindow Lib "user32" _
                      (ByVal lpClassName As Integer, _
                      ByVal lpWindowName As String) As Int32

    ''' <summary>
    ''' Late-bound trace target that ShowData calls with the module name, type and indented text;
    ''' any exception from that call clears it, so later output skips it.
    ''' </summary>
    Private m_TracObj As Object = Nothing

    Private m_Initialized As Boolean = False

    ''' <summary>
    ''' Current trace nesting depth, used as the number of leading spaces; it is raised on entry,
    ''' lowered on exit and clamped at zero.
    ''' </summary>
    Private m_StackDepth As Integer = 0

    Private Sub Initialize()

        If m_Initialized Then Exit Sub

        Dim assem As System.Reflection.Assembly

        ' GetCallingAssembly gives the assembly of the caller of Initialize, which is ShowData;
        ' its full name has the form "Name, Version=..., ..." and is passed to NextString with a
        ' comma before being kept as the source name.
        assem = Assembly.GetCallingAssembly
        m_Name = assem.FullName
        m_Name = clsStringUtil.NextString(m_Name, ",")
        m_DebugClass = New clsDebug
        m_Initialized = True

    End Sub

    Public Sub ShowExeption(ByVal exp As Exception)

        Try
            Dim ok As Boolean
            Dim stackframe As System.Diagnostics.StackFrame
            Dim caller As MethodBase

            ' Frame 1 is the method that called ShowExeption; its class and name go into the
            ' report.
            stackframe = New System.Diagnostics.StackFrame(1)
            ok = True

            caller = stackframe.GetMethod

            ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)
            If PWBOError IsNot Nothing Then
                Try
                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" & ControlChars.CrLf & ControlChars.CrLf & _
                    "METHOD: " & caller.ReflectedType.Name & "->" & caller.Name & ControlChars.CrLf & _
                    "ERROR : " & exp.ToString)
                Catch
                    ok = False
                End Try
            Else
                ok = False
            End If
            ' The message box is shown when there is no error handler or its Add call threw.
            If Not ok Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" & ControlChars.CrLf & ControlChars.CrLf & _
                      "METHOD: " & caller.ReflectedType.Name & "->" & caller.Name & ControlChars.CrLf & _
                      "ERROR : " & exp.ToString, MsgBoxStyle.Information)
            End If

        Catch
            'nothing
        End Try

    End Sub

    Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)

        Initialize()

        Dim logTyp As PACTwareEnumLogTyp

        Try
            If m_TracObj IsNot Nothing Then

                m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) & datastr)

            End If
        Catch
            m_TracObj = Nothing
        End Try

        If PWBOLog IsNot Nothing Then

            ' PROT_INFO and any unknown code are logged as debug, and the log receives the text
            ' without the depth indent.
            Select Case typ
                Case PROT_ERROR
                    logTyp = PACTwareEnumLogTyp.ID_LOG_ERROR
                Case PROT_TRACE
                    logTyp = PACTwareEnumLogTyp.ID_LOG_TRACE
                Case Else
                    logTyp = PACTwareEnumLogTyp.ID_LOG_DEBUG
            End Select
            PWBOLog.Add(m_DebugClass, logTyp, datastr)

        End If

    End Sub

    Public Sub TraceFDTIn(ByVal text As String)

        Try

            ShowData(PROT_TRACE, "+FDT->" & text)

            m_StackDepth += 1

        Catch

            'nothing

        End Try

    End Sub

    Public Sub TraceIn()

        Try

            Dim stackframe As System.Diagnostics.StackFrame
            Dim caller As MethodBase

            stackframe = New System.Diagnostics.StackFrame(1)

            caller = stackframe.GetMethod

            ShowData(PROT_TRACE, "+" & caller.ReflectedType.Name & "->" & caller.Name)

            ' The depth is raised after logging, so the entry line sits at the caller's depth and
            ' anything logged inside is one space deeper; for example, nested TraceIn calls at
            ' depth 0 and 1 print "+A->M" and " +B->N".
            m_StackDepth += 1

        Catch

            'nothing

        End Try

    End Sub

    Public Sub TraceOut(Optional ByVal debugtime As clsTimeMeasure = Nothing)

        Try

            Dim stackframe As System.Diagnostics.StackFrame
            Dim caller As MethodBase
            Dim str As String

            stackframe = New System.Diagnostics.StackFrame(1)
            ' The depth is lowered before logging so the exit line lines up with its entry line;
            ' an unpaired exit stops at zero instead of going negative.
            m_StackDepth -= 1
            If m_StackDepth < 0 Then m_StackDepth = 0

            caller = stackframe.GetMethod

            str = caller.ReflectedType.Name & "->" & caller.Name

            ' The measurement's ToString is appended in parentheses after the method name.
            If debugtime IsNot Nothing Then
                str &= " (" & debugtime.ToString & ")"
            End If

            ShowData(PROT_TRACE, "-" & str)

        Catch

            'nothing

        End Try

    End Sub

    Public Sub TraceFDTOut(ByVal text As String)

        Try

            m_StackDepth -= 1
            If m_StackDepth < 0 Then m_StackDepth = 0

            ShowData(PROT_TRACE, "-FDT->" & text)

        Catch

            'nothing

        End Try

    End Sub

End Module
