' Shows a clsMenu as a DotNetMagic popup at the mouse cursor. TranslateMenu builds one MenuCommand
' per item and stores the item in the command's Tag. OnClick reads the item back from the Tag and
' runs its callback, while ShowPopupMenu returns the command that was picked.
Imports Crownwood.DotNetMagic.Menus
Imports System.Drawing
Public Class clsMenues

    Public Shared Function ShowPopupMenu(ByVal oMenu As clsMenu) As Crownwood.DotNetMagic.Menus.MenuCommand
        Dim pm As PopupMenu
        Dim tmc As MenuCommand
        pm = TranslateMenu(oMenu)
        ' The returned command is Nothing when the popup closes without a choice.
        tmc = pm.TrackPopup(System.Windows.Forms.Cursor.Position)
        ShowPopupMenu = tmc
    End Function

    Private Shared Function TranslateMenu(ByVal oMenu As clsMenu) As PopupMenu
        Dim cnt As Integer
        Dim pm As New PopupMenu
        Dim item As clsMenuItem
        Dim onClickEvent As System.EventHandler
        Dim mc As MenuCommand
        If Not oMenu Is Nothing Then
            ' Positions are 1-based because clsMenu.Item forwards to a VB Collection.
            For cnt = 1 To oMenu.Count
                item = oMenu.Item(cnt)
                onClickEvent = New EventHandler(AddressOf OnClick)
                mc = New MenuCommand(item.Caption, onClickEvent)
                ' The Tag is the only link from a command back to its item, and OnClick relies on
                ' it.
                mc.Tag = item
                mc.Enabled = item.Enabled
                mc.Checked = item.Checked
                If Not item.Icon Is Nothing Then
                    ' Each command with an icon gets its own single-image list, so its image index
                    ' is always 0.
                    mc.ImageList = New System.Windows.Forms.ImageList
                    mc.ImageList.Images.Add(item.Icon)
                    mc.ImageIndex = 0
                End If
                pm.MenuCommands.Add(mc)
            Next
        End If
        ' With ShowInfrequent off, every command is shown at once.
        pm.ShowInfrequent = False
        TranslateMenu = pm
    End Function

    Private Shared Sub OnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim oMi As clsMenuItem
        Dim oMc As MenuCommand
        oMc = DirectCast(sender, MenuCommand)
        oMi = DirectCast(oMc.Tag, clsMenuItem)
        ' A command whose Tag holds no clsMenuItem is ignored.
        If Not oMi Is Nothing Then oMi.InvokeCallback()
    End Sub
End Class
