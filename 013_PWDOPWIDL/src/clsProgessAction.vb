' Runs a caller-supplied action while a progress window is shown and lets the action report
' progress. Start asks the UI kernel to open a progress window with this object as its event sink.
' When the window loads, OnLoad stores it and runs the callback with START; it unloads the window
' once the callback returns. While it runs, the action calls SetState to move the bar and learn
' whether to continue. UnloadValid asks the callback, with STOPVALID, whether the window may
' close.
Option Explicit On

Imports PWID.PWFC
Imports PWID.PWFinProj
Imports PWID.PWInternalInterface

Public Class clsProgessAction
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareWindowEvents

    Public Enum CALLBACK_TYPE
        START = 1
        STOPVALID = 2
    End Enum

    Public Delegate Function ActionCallback(ByVal state As CALLBACK_TYPE, _
                                            ByVal data As Object) _
                             As Boolean
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_MaxVal As Long
    Private m_Cancel As Boolean
    Private m_ActionCallback As ActionCallback
    Private m_CallbackData As Object
    Private m_Title As String

    Public Function Start() As Boolean
        Start = False
        ' Start succeeds only when ShowProgressWindow returns a non-empty string.
        If modGlobalVariables.PWPOUiKernel.ShowProgressWindow(Me, m_Title) <> "" Then
            Start = True
        End If
    End Function

    Public WriteOnly Property Max() As Long
        Set(ByVal Value As Long)
            m_MaxVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Percent is Value divided by Max, times 100; for example, Value 25 with Max 200 gives 12.5.
    ''' Once cancelled, the object stays cancelled and returns False.
    ''' </summary>
    Public Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean

        If m_Cancel Then
            SetState = False
            Exit Function
        End If
        If Not m_PWWindow Is Nothing Then
            m_Cancel = Not m_PWWindow.OnProgress(CSng(Value / CDbl(m_MaxVal) * 100), statestr)
        Else
            ' Reporting before a window has loaded counts as a cancel.
            m_Cancel = True
        End If

        ' Lets the window process pending input, such as a cancel, during the action's work.
        System.Windows.Forms.Application.DoEvents()
        SetState = Not m_Cancel
    End Function

    Public Sub OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
        m_PWWindow = wnd
        ' The callback runs synchronously here; its return value is ignored, and the window is
        ' closed afterwards.
        m_ActionCallback.Invoke(CALLBACK_TYPE.START, m_CallbackData)

        m_PWWindow.Unload()

    End Sub

    Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload
        'Do nothing here
    End Sub

    Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
        UnloadValid = m_ActionCallback.Invoke(CALLBACK_TYPE.STOPVALID, m_CallbackData)
    End Function


    Public Sub New(ByVal callback As ActionCallback, ByVal data As Object, ByVal title As String)
        m_ActionCallback = callback
        m_CallbackData = data
        m_Title = title
    End Sub
End Class
