' Base for project loaders: LoadProject clears the cancel flag and stores the event sink and
' reference id, then calls the subclass's OpenProjectDatabase. That method reports through
' OnProgress, which returns False once SetCancel has run.
Option Strict On
Option Explicit On

Friend MustInherit Class clsLoadProject
	Inherits PWUtil3.clsPWBase

    Private m_LoadActionEvent As PWID.IPACTwareAsyncActionEvents
	Private m_LoadActionRefId As String
	Private m_Cancel As Boolean
	Private m_PWDB As clsPWDB
	
    ''' <summary>
    ''' A non-empty message gets the rounded percentage appended, e.g. 37.6 and "Loading" give
    ''' "Loading (38%)". An empty message is sent unchanged.
    ''' </summary>
    Protected Function OnProgress(ByVal prg As Single, ByVal msg As String) As Boolean
        Dim Msg2 As String

        Msg2 = msg
        If msg2 <> "" Then
            msg2 = msg2 & " (" & CInt(prg).ToString() & "%)"
        End If
        m_LoadActionEvent.OnMessage(m_LoadActionRefId, msg2)
        OnProgress = Not m_Cancel

    End Function

    Protected ReadOnly Property PWDB As clsPWDB
        Get
            PWDB = m_PWDB
        End Get

    End Property

    Protected MustOverride Function OpenProjectDatabase(ByVal filename As String) As Boolean
	
    Friend Function LoadProject(ByVal name As String, ByVal loadactionevent As PWID.IPACTwareAsyncActionEvents, ByVal loadactionrefid As String) As Boolean

        m_Cancel = False
        m_LoadActionEvent = loadactionevent
        m_LoadActionRefId = loadactionrefid
        LoadProject = OpenProjectDatabase(name)

    End Function

    Friend Sub SetCancel()
        m_Cancel = True

    End Sub


    Public Sub New(ByVal pwdb As PWID.IPACTwareDatabase)

        ' CType throws if the database object is not a clsPWDB.
        m_PWDB = CType(pwdb, clsPWDB)

    End Sub


End Class
