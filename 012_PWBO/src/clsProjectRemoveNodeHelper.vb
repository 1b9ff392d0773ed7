' Deletes a set of project nodes together with their descendants, one node at a time, under a
' progress window. Start builds a helper whose constructor gathers the nodes into m_Col; the
' progress action then calls RemoveNodeCallback. Each RemoveNextNode asks the project for
' permission and hands the node to its device's DeleteNode. The device answers through
' OnDeleteNode, which posts NodeDestroyed to the GUI thread, and NodeDestroyed either starts the
' next node or ends the run. m_CurrentNode, m_Active, m_Cancel and m_Success carry the state
' between these steps, and Start returns m_Success.
Option Strict Off
Option Explicit On
Imports PWID
Imports PWUtil3
Friend Class clsProjectRemoveNodeHelper
    Inherits clsPWBase
    Implements IPACTwareDeviceEvents2


    '****************************************************************** 
    '                   Die Objekte:
    '****************************************************************** 
    Private m_Progress As clsProgressAction
    ''' <summary>
    ''' True from the first callback until the run ends; a stop request asks the user only while
    ''' this is set.
    ''' </summary>
    Private m_Active As Boolean = False
    Private m_Col As PWUtil3.clsCollection '- of PACTwareProjectNode
    Private m_RefId As String
    Private m_DeletePermanent As Boolean
    Private m_CurrentNode As PWID.IPACTwareProjectNode
    Private m_Success As Boolean
    ''' <summary>
    ''' Set when the user answers No at the stop prompt; the next NodeDestroyed then ends the run
    ''' instead of continuing.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' Bound in the constructor so OnDeleteNode can post NodeDestroyed through
    ''' PWPOGuiInvoke.BeginInvoke.
    ''' </summary>
    Private m_NodeDestroyedDlgt As DelegateNodeDestroyed = Nothing

    Private Delegate Sub DelegateNodeDestroyed(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean, ByVal verbose As Boolean)

    Private Function RemoveNode() As Boolean
        Dim ret As Boolean = False

        m_Progress = New clsProgressAction(AddressOf RemoveNodeCallback, Nothing, MainLanguage.GetString(TypeName(Me), "RemoveNode", "Gerätetreiber löschen"), True, True)
        ' If Start reports False, the result is False whatever m_Success holds.
        If m_Progress.Start() Then
            'warten bis fertig:
            ret = m_Success
        End If

        Return ret
    End Function

    Private Sub AddToDeleteCol(ByVal node As PWID.IPACTwareProjectNode)

        For i As Long = 1 To node.Childs.Count
            Dim obj As PWID.IPACTwareProjectNode = node.Childs.Item(i)
            ' Each child still known to the project is inserted before position 1, so descendants
            ' come ahead of their ancestors. For A with children B and C, and B with child D,
            ' m_Col goes [A], [B, A], [D, B, A], [C, D, B, A]. Recursion follows only a successful
            ' Add, so a node already collected is not descended again.
            If Not PWBO.Project.GetProjectNode(CType(obj, PWID.IPACTwareDescriptor).id) Is Nothing AndAlso m_Col.Add(obj, CType(obj, PWID.IPACTwareDescriptor).id, 1) Then
                AddToDeleteCol(obj)
            End If
        Next i

    End Sub

    Private Sub NodeDestroyed(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean, ByVal verbose As Boolean)
        If Not IsDisposed Then
            Dim cont As Boolean = True

            'Checken ob der Callback zum aktuellen Kanal gehört:
            If node Is m_CurrentNode Then

                Dim aDevice As IPACTwareDevice2
                ' The sink is removed first, so no further device events for this node reach the
                ' helper.
                aDevice = CType(CType(m_CurrentNode, IPACTwareProjectNodeInt).DeviceObject, IPACTwareDevice2)
                If Not aDevice Is Nothing Then
                    aDevice.RemoveEventSink(CType(Me, IPACTwareDeviceEvents2))
                End If

                If cont = True Then
                    If m_Col.Count = 0 Then
                        cont = False
                    End If
                End If

                ' When the device reports a failure, the user may choose Yes to drop the node from
                ' the project anyway; errors from that project call are ignored, and the node then
                ' counts as removed.
                If verbose And success = False Then
                    '#### HILFE ####
                    Select Case ShowMessage(200, PACTwareEnumMessageTypes.ID_MSG_YESNO, 0, m_CurrentNode.Caption)
                        Case Windows.Forms.DialogResult.Yes
                            Try
                                CType(PWBO.Project, clsProject).NodeDestroyed(m_CurrentNode, True)
                            Catch
                            End Try
                            success = True
                    End Select
                End If

                ' A cancel with no nodes left still ends with the earlier m_Success: with m_Col
                ' empty, cont is False, so only a failure marks the run as failed, while a cancel
                ' with nodes still queued does too.
                If cont = True And success = True And m_Cancel = False Then
                    RemoveNextNode()
                Else
                    If success = False Or (m_Cancel = True And cont = True) Then
                        m_Success = False
                    End If
                    m_CurrentNode = Nothing
                    m_Active = False
                    m_Progress.UnloadWindow()
                End If
            End If
        End If
    End Sub

    Private Function RemoveNodeCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        Dim ret As Boolean = False

        Try
            TraceIn()

            ' During a run the user is asked. No allows the stop and sets m_Cancel. Cancel marks
            ' the current node destroyed and ends the run through NodeDestroyed with failure. Yes
            ' leaves the result False. Outside a run the stop is allowed.
            If state = clsProgressAction.CALLBACK_TYPE.STOPVALID Then
                If m_Active = True Then
                    '#### HILFE ####
                    Select Case ShowMessage(207, PACTwareEnumMessageTypes.ID_MSG_YESNOCANCEL, 0, "")
                        Case Windows.Forms.DialogResult.No
                            ret = True
                            m_Cancel = True
                        Case Windows.Forms.DialogResult.Cancel
                            If Not m_CurrentNode Is Nothing Then
                                'erkannte Chan müssen nicht als removed
                                'gekennzeichnet werden:
                                CType(PWBO.Project, clsProject).NodeDestroyed(m_CurrentNode, True)
                                NodeDestroyed(m_CurrentNode, False, False)
                            End If
                    End Select
                Else
                    ret = True
                End If
                Return ret
            Else
                m_Active = True
                'ProgressAktive
                m_Progress.Max = m_Col.Count + 2
                m_Progress.SetState(1, "")
                ret = RemoveNextNode()
            End If

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return ret
    End Function

    Private Function RemoveNextNode() As Boolean
        Dim aProjNodeInt As PWID.IPACTwareProjectNodeInt
        Dim ret As Boolean = False

        If m_Col.Count > 0 Then
            m_CurrentNode = m_Col.Item(1)
            m_Col.Remove(1)
            aProjNodeInt = CType(m_CurrentNode, IPACTwareProjectNodeInt)
            If Not aProjNodeInt Is Nothing Then
                ' Only a node the project accepts is subscribed to and handed to its device; the
                ' outcome of the deletion arrives later through OnDeleteNode.
                ret = CType(PWBO.Project, clsProject).RemoveProjectNodeValid(m_RefId, aProjNodeInt)
                If ret = True Then
                    CType(aProjNodeInt.DeviceObject, IPACTwareDevice2).AddEventSink(CType(Me, IPACTwareDeviceEvents2))
                    m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)
                    ret = aProjNodeInt.DeviceObject.DeleteNode(aProjNodeInt, m_DeletePermanent)
                End If
            Else
                m_CurrentNode = Nothing
            End If

        Else
            m_CurrentNode = Nothing
        End If

        ' A refusal, a False from DeleteNode or an empty queue ends the run at once: the sink is
        ' removed, m_Success becomes False and the window closes. An empty m_Col on the first call
        ' therefore reports failure.
        If ret = False Then
            If Not m_CurrentNode Is Nothing Then
                CType(CType(m_CurrentNode, IPACTwareProjectNodeInt).DeviceObject, IPACTwareDevice2).RemoveEventSink(CType(Me, IPACTwareDeviceEvents2))
                m_CurrentNode = Nothing
            End If
            m_Success = False
            m_Active = False
            m_Progress.UnloadWindow()
        Else
            ' Provisional; NodeDestroyed may still set it to False.
            m_Success = True
        End If

        Return ret
    End Function

    Public Sub OnDeleteNode(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnDeleteNode
        Try
            TraceIn()

            If Not IsDisposed Then
                ' Events for other nodes are ignored by comparing descriptor ids; NodeDestroyed
                ' then runs on the GUI thread with verbose True.
                If CType(node, PWID.IPACTwareDescriptor).id = CType(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                    PWPOGuiInvoke.BeginInvoke(m_NodeDestroyedDlgt, New Object() {node, success, True})
                End If
            End If
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnMoveNode(ByVal node As PWID.IPACTwareProjectNode, ByVal newparentnode As PWID.IPACTwareProjectNode, ByVal oldparentnode As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnMoveNode
    End Sub

    Public Sub OnCreateNode(ByVal parent As PWID.IPACTwareProjectNode, ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnCreateNode
    End Sub

    Public Sub OnGetCatalogueNodes(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnGetCatalogueNodes
    End Sub
    Friend Shared Function Start(ByVal nodecol As PWUtil3.clsCollection, ByVal refid As String, ByVal deletepermanent As Boolean) As Boolean
        Dim HelperObj As clsProjectRemoveNodeHelper
        Dim bRet As Boolean = False

        HelperObj = Nothing
        HelperObj = New clsProjectRemoveNodeHelper(nodecol, refid, deletepermanent)
        bRet = HelperObj.RemoveNode()
        ' Disposed as soon as RemoveNode returns, which releases the progress action.
        HelperObj.Dispose()

        Return bRet
    End Function

    Private Sub New(ByVal nodecol As PWUtil3.clsCollection, ByVal refid As String, ByVal deletepermanent As Boolean)
        m_RefId = refid
        ' The caller's nodes are copied into a fresh collection keyed by id before descendants are
        ' inserted ahead of them, so the caller's collection is left unchanged.
        m_Col = New PWUtil3.clsCollection
        For i As Integer = 1 To nodecol.Count
            m_Col.Add(nodecol.Item(i), CType(nodecol.Item(i), PWID.IPACTwareDescriptor).id)
        Next
        For i As Integer = 1 To nodecol.Count
            AddToDeleteCol(CType(nodecol.Item(i), PWID.IPACTwareProjectNode))
        Next
        m_DeletePermanent = deletepermanent
        m_NodeDestroyedDlgt = AddressOf Me.NodeDestroyed
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ret As Boolean
        Dim disposed As Boolean = False

        ' Only an explicit dispose releases the progress action; the references are cleared in
        ' both cases and True is returned.
        If disposing Then
            Try
                If Not m_Progress Is Nothing Then
                    m_Progress.Dispose()
                End If
                disposed = True
            Catch e As Exception
                ShowExeption(e)
            End Try
        Else
            disposed = True
        End If

        'set ref to nothing for garbage:
        disposed = True
        If disposed Then
            m_Col = Nothing
            m_Progress = Nothing
            m_CurrentNode = Nothing
            m_NodeDestroyedDlgt = Nothing
        End If

        ret = disposed

        Return ret
    End Function
End Class
