Imports PWID
Imports PWUtil3
'/summary/
'Implementation of IPACTwareProgress
'Calls a delegate for the actual actions
'Connection between execution state and UI state is done by the calling form (Main.vb) 
'and handled with BeginInvoke
'/summary/
Public Class clsProgressAction
    Inherits clsPWBase
    Implements IPACTwareWindowEvents
    Implements IPACTwareControlInformation

    Public Enum CALLBACK_TYPE
        START = 1 'Backgroundthread should start processing
        STOPVALID = 2 'check from progress ui during stopping if we can really stop. (might have to stop specific subproducts first)
    End Enum
    ''' <summary>
    ''' The return value only matters for STOPVALID, where it allows or refuses the unload. The
    ''' START result is ignored.
    ''' </summary>
    Public Delegate Function ActionCallback(ByVal state As CALLBACK_TYPE, ByVal data As Object) As Boolean
    Private m_UsePACTwareProgress As Boolean
    Private m_ActionCallback As ActionCallback
    Private m_Title As String
    Private m_Verbose As Boolean
    Private m_CallbackData As Object

    Public Sub New(ByVal callback As ActionCallback, ByVal data As Object, ByVal title As String, Optional ByVal usepactwareprogress As Boolean = True, Optional ByVal verbose As Boolean = True)
        m_UsePACTwareProgress = usepactwareprogress
        m_ActionCallback = callback
        m_CallbackData = data
        m_Title = title
        m_Verbose = verbose
    End Sub
    ''' <summary>
    ''' Always returns True after dropping the callback, its data and the UI references.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim rc As Boolean = False
        rc = True
        If rc Then
            m_ActionCallback = Nothing
            m_CallbackData = Nothing
            m_ProgressCtrl = Nothing
            m_PWWindow = Nothing
        End If
        Return rc
    End Function
    

#Region "IPACTwareWindowEvents implementation"
    Private m_PWWindow As IPACTwareWindow
#End Region

    Public ReadOnly Property WindowTitle() As Object
        Get
            Return m_Title
        End Get
    End Property
    Private m_ProgressCtrl As ctrlProgress = Nothing
    Public Sub OnProgressControlInitialised(ByVal ctrl As ctrlProgress)
        m_ProgressCtrl = ctrl
    End Sub
    Private m_CurrentVal As Long
    Public ReadOnly Property CurrentValue() As Long
        Get
            Return m_CurrentVal
        End Get
    End Property

    '/Summary/
    'Unload the window (used by form computer control code)
    '/Summary/
    Public Function UnloadWindow() As Boolean
        Dim rc As Boolean = False
        If Not m_PWWindow Is Nothing Then
            rc = m_PWWindow.Unload()
        Else
            rc = True
        End If
        Return rc
    End Function
    Public Function Start() As Boolean
        Dim bRet As Boolean = False
        If m_Verbose Then
            Dim sResult As String
            If m_UsePACTwareProgress Then
                sResult = PWPOUiKernel.ShowProgressWindow(Me, m_Title)
                If sResult <> "" Then
                    bRet = True
                End If
            Else
                ' This id must match the Case in GetUserInterfaceProgId, or the host gets no
                ' control name for the dialog.
                sResult = PWPOUiKernel.ShowModalWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, "######PROGRESSDIALOG#######")
                If sResult <> "" Then
                    bRet = True
                End If
            End If
        Else
            ' Without a display the callback runs through BeginInvoke. SetState then only records
            ' the value and returns True.
            Dim hDummy As System.IAsyncResult
            hDummy = PWPOGuiInvoke.BeginInvoke(m_ActionCallback, CALLBACK_TYPE.START, m_CallbackData)
            If Not hDummy Is Nothing Then
                bRet = True
            End If
        End If
        Return bRet
    End Function
    Private m_MaxVal As Long
    Public WriteOnly Property Max() As Long
        Set(ByVal Value As Long)
            m_MaxVal = Value
        End Set
    End Property
    Private m_Cancel As Boolean
    Public Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean
        m_CurrentVal = Value
        If m_Verbose Then
            Dim bCancel As Boolean
            If m_UsePACTwareProgress Then
                If Not m_PWWindow Is Nothing Then
                    ' Max must be set before the first call. "/" divides as Double, so Value 25
                    ' with Max 200 gives 12.5 percent, and a Max of zero gives no usable
                    ' percentage.
                    bCancel = Not m_PWWindow.OnProgress(Value / m_MaxVal * 100, statestr)
                    If bCancel Then
                        m_Cancel = True
                    End If
                Else
                    ' With no host window there is nowhere to report, so this counts as a cancel.
                    ' m_Cancel is never reset, so every later call also returns False.
                    m_Cancel = True
                End If
            Else
                If Not m_ProgressCtrl Is Nothing Then
                    bCancel = Not m_ProgressCtrl.OnProgress(Value / m_MaxVal * 100, statestr)
                    If bCancel Then
                        m_Cancel = True
                    End If
                Else
                    'Control is not yet initialized.
                    m_Cancel = True
                End If
            End If
        End If
        Return Not m_Cancel
    End Function
#Region "IPACTwareControlInformation implementation"
    ''' <summary>
    ''' Unknown types or ids give an empty string. An exception is shown to the user and also yields
    ''' an empty string.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Dim ret As String = ""
        Try
            TraceIn()
            'Depending on the value of abfType this is
            'either a changed dialog (pactChangedialog)
            'or a properties dialog (pactPropertydialog)

            'The value of abfInfo will contain the information
            'which dialog is to be shown.
            'For properties dialogs, abfInfo will contain the
            'type name of the data, for changed dialogs it will be the
            'id supplied in the ShowModalWindow of ShowProgressWindow
            'call.
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW
                    Select Case typinfo
                        Case "######SAVEDIALOG#######"
                            'here we show the particular dialog that
                            'tells the user which sub datatypes have changed
                            'and allows the user to decide which ones to save
                            ret = "ctrlChanged" 'Don't put the assembly in here. We must remain protection independent!!
                        Case "######PROGRESSDIALOG#######"
                            ret = "ctrlProgress"
                    End Select
            End Select
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
#End Region
    ''' <summary>
    ''' In verbose mode the task starts here, once the window exists, not in Start. This ensures
    ''' SetState has a window to report to.
    ''' </summary>
    Public Sub OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
        If Not IsDisposed Then
            m_PWWindow = wnd
            m_ActionCallback.Invoke(CALLBACK_TYPE.START, m_CallbackData)
        End If
    End Sub

    ''' <summary>
    ''' Dispose clears the callback, so OnLoad and UnloadValid do nothing after this.
    ''' </summary>
    Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload
        Dispose()
    End Sub

    ''' <summary>
    ''' After disposal this returns False, so the host may not unload. Otherwise the task's
    ''' STOPVALID answer decides.
    ''' </summary>
    Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
        Dim bRet As Boolean = False
        If Not IsDisposed Then
            bRet = m_ActionCallback.Invoke(clsProgressAction.CALLBACK_TYPE.STOPVALID, m_CallbackData)
        End If
        Return bRet
    End Function

End Class
