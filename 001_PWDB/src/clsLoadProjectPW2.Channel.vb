Option Strict Off
Option Explicit On

Partial Friend Class clsLoadProjectPW2

    ''' <summary>
    ''' Loads the node just created under nodeid, so that its device creates the channel nodes that
    ''' later rows link to by channel number (ProjParent.Childs.Item(N)).
    ''' </summary>
    Private Sub CreateChannelNodes(ByVal nodeid As String)
        Dim node As PWID.IPACTwareProjectNode

        node = PWBO.Project.GetProjectNode(nodeid)
        If Not node Is Nothing Then node.ForceLoad()
    End Sub

End Class
