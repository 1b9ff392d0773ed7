' Receives DTM notifications and routes each one to the project node that owns the calling DTM.
' Every handler that does work first scans the global project's node collection. It takes the
' first clsProjectNode whose Dtm is COM-equal to the caller. It then acts on that node: it flags
' the node as changed, decides or asks whether to connect, or forwards protocol text to the global
' log. Exceptions in these handlers go to ShowExeption rather than back to the DTM. The other
' interface members have empty bodies and return their type's default value.
Option Explicit On

Imports PWID.PWFC
Imports PWID.PWFinProj
Imports PWID.PWInternalInterface

Public Class clsPACTwareEvent
    Implements PACTwareDTM.PACTwareEvent
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The busy notification is accepted and ignored.
    ''' </summary>
    Public Sub Busy(ByVal dtm As PACTwareDTM.PACTwareConfigDTM) Implements PACTwareDTM.PACTwareEvent.Busy
    End Sub

    ''' <summary>
    ''' Flags only the first node whose DTM matches; if no node matches, the call has no effect.
    ''' </summary>
    Public Sub Change(ByVal dtm As PACTwareDTM.PACTwareConfigDTM) Implements PACTwareDTM.PACTwareEvent.Change
        Try
            Dim i As Integer
            Dim coll As PWID.IPACTwareProjectNodeCollection
            Dim node As clsProjectNode

            TraceIn()

            coll = modGlobalVariables.PWBO.Project.Collection
            ' Items are read by index from 1 to Count. The TypeOf test skips any node that is not
            ' a clsProjectNode, because only that class exposes Dtm.
            For i = 1 To coll.Count
                If TypeOf coll.Item(i) Is clsProjectNode Then
                    node = coll.Item(i)
                    If modPWIDL.IsCOMEqual(dtm, node.Dtm) Then
                        node.SetChangeFlag(True)
                        Exit For
                    End If
                End If
            Next i
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try

    End Sub

    ''' <summary>
    ''' The result is False when no node matches, when the user answers No or Cancel, or when an
    ''' exception occurs, because the False assignment comes before the Try.
    ''' </summary>
    Public Function ConnectRequest(ByVal dtm As PACTwareDTM.PACTwareConfigDTM) As Boolean Implements PACTwareDTM.PACTwareEvent.ConnectRequest
        ConnectRequest = False
        Dim i As Integer
        Dim coll As PWID.IPACTwareProjectNodeCollection
        Dim node As clsProjectNode
        Dim pnode As PWID.IPACTwareProjectNode

        Try
            TraceIn()
            pnode = Nothing


            pnode = Nothing
            coll = modGlobalVariables.PWBO.Project.Collection
            For i = 1 To coll.Count
                If TypeOf coll.Item(i) Is clsProjectNode Then
                    node = coll.Item(i)
                    If modPWIDL.IsCOMEqual(dtm, node.Dtm) Then
                        pnode = node
                        Exit For
                    End If
                End If
            Next i
            If Not pnode Is Nothing Then

                ' A node in any state other than no-connection or unknown counts as connected, so
                ' True is returned without asking. For example, ID_OSTATE_UNKNOWN leads to the
                ' Yes/No/Cancel dialog.
                If Not (pnode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION) And Not (pnode.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN) Then
                    ConnectRequest = True
                Else

                    Dim MStrCap As String
                    Dim MLngRetVal As Long
                    Dim MTypeMessage As PACTwareEnumMessageTypes
                    Dim MState As Short
                    MState = MSG_NO_CONNECTION
                    MTypeMessage = PWID.PACTwareEnumMessageTypes.ID_MSG_YESNOCANCEL

                    MStrCap = pnode.Caption
                    MLngRetVal = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES
                    ' The dialog result replaces the preset Yes value, and the node caption is
                    ' passed in for the message text.
                    MLngRetVal = ShowMessage(MState, MTypeMessage, 0, MStrCap)

                    If MLngRetVal = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                        ' Only a Yes answer attempts the connection, and the result of ConnectNode
                        ' for the node's ID becomes the result of ConnectRequest.
                        ConnectRequest = modGlobalVariables.PWBO.Project.ConnectNode(pnode.ID, False)
                    End If
                End If
            End If

            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    ''' <summary>
    ''' This function and the two other empty window functions return False; the StateChanged
    ''' function at the end returns 0.
    ''' </summary>
    Public Function IsWindowLoaded(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal typid As Object) As Boolean Implements PACTwareDTM.PACTwareEvent.IsWindowLoaded
    End Function

    ''' <summary>
    ''' Forwards DTM protocol output to the global log against the matching node.
    ''' </summary>
    Public Sub Protocoll(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal typ As Integer, ByVal data As String) Implements PACTwareDTM.PACTwareEvent.Protocoll


        Try
            Dim i As Integer
            Dim coll As PWID.IPACTwareProjectNodeCollection
            Dim node As clsProjectNode
            Dim pnode As PWID.IPACTwareProjectNode
            Dim msg As PWID.PACTwareEnumLogTyp


            pnode = Nothing
            TraceIn()
            pnode = Nothing
            coll = modGlobalVariables.PWBO.Project.Collection
            For i = 1 To coll.Count
                If TypeOf coll.Item(i) Is clsProjectNode Then
                    node = coll.Item(i)
                    If modPWIDL.IsCOMEqual(dtm, node.Dtm) Then
                        pnode = node
                        Exit For
                    End If
                End If
            Next i

            If Not pnode Is Nothing Then
                ' Nothing is logged when no log object has been set up.
                If Not modGlobalVariables.PWBOLog Is Nothing Then
                    ' Serial data in either direction is logged as COM traffic, general info as
                    ' debug, and errors as errors; data is passed through unchanged.
                    Select Case typ
                        Case PACTwareDTM.PACTwareProtocolTypes.eSerialReceivedDatas, PACTwareDTM.PACTwareProtocolTypes.eSerialTransmittedDatas
                            msg = PWID.PACTwareEnumLogTyp.ID_LOG_COM
                        Case PACTwareDTM.PACTwareProtocolTypes.eGeneralInfo
                            msg = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG
                        Case PACTwareDTM.PACTwareProtocolTypes.eError
                            msg = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR
                    End Select
                    modGlobalVariables.PWBOLog.Add(pnode, msg, data)
                End If
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Function RemoveWindow(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal typid As Object) As Boolean Implements PACTwareDTM.PACTwareEvent.RemoveWindow
    End Function

    Public Function ShowWindow(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal typid As Object) As Boolean Implements PACTwareDTM.PACTwareEvent.ShowWindow
    End Function


    Public Function StateChanged(ByVal dtm As PACTwareDTM.PACTwareConfigDTM, ByVal newstate As Integer) As Integer Implements PACTwareDTM.PACTwareEvent.StateChanged

    End Function
End Class
