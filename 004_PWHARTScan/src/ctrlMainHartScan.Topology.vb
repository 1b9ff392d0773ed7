' Builds and refreshes a tree of communication DTMs, their channels and scanned devices, and
' localizes the control's texts. AddRootProject must run first, because AddCommDtmNode reads the
' root at Nodes(0). UpdateCommDtm adds channel nodes, UpdateChannel rebuilds the device nodes
' under a channel or CommDTM node, and UpdateDevice refreshes a device's icon. Each node's Tag
' holds its business object and the object's Node points back at the node; RemoveNode breaks this
' two-way link. Node icons are 16x16 bitmaps with overlays from imgMenu, added to imgTree.
' Selecting a node fills the device info and the DTM combo.
Option Strict Off
Option Explicit On

Partial Public Class ctrlMainHartScan
	Inherits ctrlPWBase
	
	' Set language for controls
    Private Sub SetLanguage()
		
		' Every caption, tooltip, column header and tab text comes from
		' clsLanguageMessages.GetMessage by enum key, so calling this again after a language
		' change re-labels the whole control; SetParameters is called last, after all texts are
		' set.
		Dim sCurrentSection As String = TypeName(Me)
		
		' Configuration tab
		chkAddFound.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAutoAddFound)
		chkAutoScan.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAutoScan)
		chkCloseWindow.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAutoCloseWindow)
		chkConnectAfter.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAutoConnectAfter)
		chkConnectBefore.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAutoConnectBefore)
		chkUpload.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAutoUpload)
		chkMinimize.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigMinimizeWindow)
		chkSaveAs.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigSaveAs)
		chkAdditionalScan.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ConfigAdditionalScan)
		
		
		' Buttons
		btnLoadXml.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonLoadXml)
		btnClearXml.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonClearXml)
		
		' Title
		lblTitle.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleMain)
		
		' Group captions
		grpCommDtm.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupScan)
		grpFoundDevices.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupFound)
		grpProject.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupSave)
		grpAdvanced.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupAdditional)
		grpAbout.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupAbout)
		grpLog.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupLog)
		
		' Buttons
		btnApply.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonApplyScan)
		btnStart.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonStartScan)
		btnStop.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonStopScan)
		btnCancel.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonCancel)
		btnMatch.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonMatch)
		btnClearLog.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonClearLog)
		
		' Tooltips
		ToolTip.SetToolTip(btnHelp, clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonTooltipHelp))
		ToolTip.SetToolTip(btnApply, clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonTooltipApplyScan))
		ToolTip.SetToolTip(btnStart, clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonTooltipStartScan))
		ToolTip.SetToolTip(btnStop, clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonTooltipStopScan))
		ToolTip.SetToolTip(btnMatch, clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.ButtonTooltipMatch))
		
		' ABOUT text
		txtAboutText.Text = ""
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleMain))
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleVersion))
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleDescription))
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText(ControlChars.NewLine)
		txtAboutText.AppendText("  " & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleCopyrights))
		
		' column header
		chOnlineScanData.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.HeaderOnlineScanData)
		chDTMInfo.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.HeaderDtmInfo)
		chScanInfo.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.HeaderScanInfo)
		chComments.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.HeaderComments)
		
		' tabs
		tabTopology.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TabTopology)
		tabSettings.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TabSettings)
		tabAdvanced.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TabAdvanced)
		tabAbout.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TabAbout)
		' The log tab reuses the TitleGroupLog key, so it always shows the same text as the log
		' group caption.
		tabLog.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleGroupLog)
		
		lblWaitingText.Text = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.CancelWait)
		SetParameters()
		
	End Sub
	
	' get node using id
	Private Function GetNodeById(ByVal node As TreeNode, ByVal id As Object) As TreeNode
		' Depth-first search that checks a node before its children; with node Nothing it starts
		' from the tree's top-level nodes. The match uses reference identity (Is) on Tag, so id
		' must be the very object stored in Tag; returns Nothing when no node matches.
		Dim cNode As TreeNode
		Dim ccnNodes As TreeNodeCollection
		ccnNodes = If(node IsNot Nothing, node.Nodes, trTopology.Nodes)
		If node IsNot Nothing AndAlso node.Tag Is id Then Return node
		For Each cNode In ccnNodes
			' node is ByVal, so reusing it for the child result does not touch the caller's
			' variable.
			node = GetNodeById(cNode, id)
			If node IsNot Nothing Then Return node
		Next
		Return Nothing
	End Function
	''' <summary>
	''' Clears the whole tree, so every CommDTM, channel and device node is dropped, and adds the
	''' single "Project" root with image 2.
	''' </summary>
	Private Sub AddRootProject()
		Dim nRoot As TreeNode
		trTopology.Nodes.Clear()
		nRoot = trTopology.Nodes.Add("Project")
		nRoot.ImageIndex = 2
		nRoot.SelectedImageIndex = 2
		
	End Sub
	
	''' <summary>
	''' getCommDtmNode, getChannel and getDevice each return their argument unchanged.
	''' </summary>
	Private Function getCommDtmNode(ByRef oCommDtm As clsCommDtm) As clsCommDtm
		getCommDtmNode = oCommDtm
	End Function
	
	Private Function getChannel(ByVal oChannel As Object) As Object
		getChannel = oChannel
	End Function
	
	Private Function getDevice(ByRef oDevice As clsDevice) As clsDevice
		getDevice = oDevice
	End Function
	
	Private Sub AddCommDtmNode(ByRef oCommDtm As clsCommDtm)
		Dim nRoot As TreeNode
		Dim nCommDtm As TreeNode
		
		' add CommDTM
		nRoot = trTopology.Nodes(0)
		' A CommDTM with an empty name gets no node, but the Start button state below is still
		' updated.
		If oCommDtm.Name <> "" Then
			nCommDtm = nRoot.Nodes.Add(oCommDtm.Name)
			nCommDtm.Tag = oCommDtm
			nRoot.Expand()
			
			' The back-reference lets UpdateCommDtm and RemoveNode find this node from the object.
			oCommDtm.Node = nCommDtm
			If (Not oCommDtm.Icon Is Nothing) Then
				' The icon is appended, so its index is Count - 1; for example, with 5 images it
				' lands at 4. Index 0 marks "no own image yet", which ApplyCommDtmNodeState uses
				' to decide between adding and overwriting.
				imgTree.Images.Add(oCommDtm.Icon)
				nCommDtm.ImageIndex = imgTree.Images.Count - 1
				nCommDtm.SelectedImageIndex = imgTree.Images.Count - 1
			Else
				nCommDtm.ImageIndex = 0
				nCommDtm.SelectedImageIndex = 0
			End If
		End If
		
		' Start is disabled only when no scan is running, no CommDTM is online and auto-connect
		' before scan is off; for example, NoOnlineCommDTMs True with AutoConnect False disables
		' it, and AutoConnect True enables it. While a scan runs the button is left as is.
		If Not m_oBusinessObject.IsScanStarted Then
			If m_oBusinessObject.NoOnlineCommDTMs And Not m_oBusinessObject.Config_AutoConnectBeforeScan Then
				btnStart.Enabled = False
			Else
				btnStart.Enabled = True
			End If
		End If
	End Sub
	
	''' <summary>
	''' Replaces each pixel's RGB with 255 times its HSL brightness and keeps alpha; for example,
	''' pure red (255,0,0) has brightness 0.5, and Convert.ToInt16(127.5) rounds to even, giving
	''' gray 128. Pixels change in place through GetPixel/SetPixel.
	''' </summary>
	Private Sub MakeGray(ByRef bmp As System.Drawing.Bitmap)
		
		Dim i, x, y As Integer
		Dim clr As System.Drawing.Color
		Dim luminance As Single
		
		For x = 0 To bmp.Width - 1
			For y = 0 To bmp.Height - 1
				' Get the color of the pixel
				clr = bmp.GetPixel(x, y)
				
				' Get the brightness of the pixel
				luminance = clr.GetBrightness()
				
				' Convert the pixel to gray
				i = Convert.ToInt16(255 * luminance)
				clr = System.Drawing.Color.FromArgb(clr.A, i, i, i)
				
				' Set the gray pixel
				bmp.SetPixel(x, y, clr)
			Next
		Next
		
	End Sub
	
	''' <summary>
	''' Composes a 16x16 node image: the CommDTM icon (or imgTree image 0), grayed when not
	''' instantiated, plus one imgMenu overlay, 2 when online and 0 when disabled.
	''' </summary>
	Private Sub ApplyCommDtmNodeState(ByVal oNode As TreeNode, ByVal oCommDtm As clsCommDtm)
		Dim Icon As Bitmap
		Dim IconGray As Bitmap
		Dim gr As Graphics
		
		' color icon
		If (Not oCommDtm.Icon Is Nothing) Then
			Icon = oCommDtm.Icon.ToBitmap
		Else
			Icon = imgTree.Images.Item(0)
		End If
		
		' The base icon is scaled to 16x16 whatever its source size.
		IconGray = New Bitmap(16, 16)
		gr = Graphics.FromImage(IconGray)
		gr.DrawImage(Icon, 0, 0, 16, 16)
		
		' gray icon for uninstantiated DTMs
		If Not oCommDtm.Instantiated Then
			MakeGray(IconGray)
		End If
		
		Dim iConDisplay As Integer
		iConDisplay = -1
		' online?
		If oCommDtm.Online Then
			iConDisplay = 2
		End If
		
		' disabled?
		If oCommDtm.Disabled Then
			iConDisplay = 0
		End If
		
		If iConDisplay > -1 Then
			imgMenu.Draw(gr, 0, 0, iConDisplay)
		End If
		
		' add new image
		If oNode.ImageIndex = 0 Then
			imgTree.Images.Add(IconGray)
			oNode.ImageIndex = imgTree.Images.Count - 1
			oNode.SelectedImageIndex = imgTree.Images.Count - 1
		Else
			imgTree.Images.Item(oNode.ImageIndex) = IconGray
		End If
		
		' clear
		gr.Dispose()
		gr = Nothing
		
		Icon.Dispose()
		Icon = Nothing
		IconGray = Nothing
	End Sub
	
	''' <summary>
	''' Draws overlays in two passes: first Poor (4) or NoFound (5), then online (2), replaced by
	''' BestUnknown (6) or BestByDevRevLev (7). For example, an online NoFound device gets 5, then 2
	''' drawn over it.
	''' </summary>
	Private Sub ApplyDeviceNodeState(ByVal oNode As TreeNode, ByVal Icon As Bitmap, ByVal oDevice As clsDevice)
		Dim IconGray As Bitmap
		
		Dim gr As Graphics
		Dim iConDisplay As Integer
		
		IconGray = New Bitmap(16, 16)
		gr = Graphics.FromImage(IconGray)
		gr.DrawImage(Icon, 0, 0, 16, 16)
		
		iConDisplay = -1
		
		' Matching NoFound or Poor
		If (oDevice.MatchingQuality = enumMatchingQuality.Poor) Then
			iConDisplay = 4
		End If
		If (oDevice.MatchingQuality = enumMatchingQuality.NoFound) Then
			iConDisplay = 5
		End If
		
		If iConDisplay > -1 Then
			imgMenu.Draw(gr, 0, 0, iConDisplay)
		End If
		
		' online?
		If oDevice.Online Then
			iConDisplay = 2
		End If
		' BestMatching Unknown / best
		If (oDevice.MatchingQuality = enumMatchingQuality.BestUnknown) Then
			iConDisplay = 6
		End If
		If (oDevice.MatchingQuality = enumMatchingQuality.BestByDevRevLev) Then
			iConDisplay = 7
		End If
		
		If iConDisplay > -1 Then
			imgMenu.Draw(gr, 0, 0, iConDisplay)
		End If
		
		' add new image
		imgTree.Images.Item(oNode.ImageIndex) = IconGray
		
		' clear
		gr.Dispose()
		gr = Nothing
		
		Icon = Nothing
		IconGray = Nothing
	End Sub
	
	Private Sub UpdateCommDtm(ByRef oCommDtm As clsCommDtm)
		Dim i As Integer
		Dim oChannel As clsChannel
		Dim nParent As TreeNode
		Dim nChannel As TreeNode
		Dim nCommDtm As TreeNode
		' Nothing happens to the tree unless the CommDTM already has a node from AddCommDtmNode.
		nCommDtm = oCommDtm.Node
		If nCommDtm IsNot Nothing Then
		If oCommDtm.Name IsNot Nothing Then
			nCommDtm.Text = oCommDtm.Name
		Else
			nCommDtm.Text = ""
		End If
		ApplyCommDtmNodeState(nCommDtm, oCommDtm)
		' Channel nodes are made only for more than one channel; a single-channel CommDTM gets its
		' devices directly under its own node through UpdateChannel.
		If oCommDtm.Channels IsNot Nothing AndAlso oCommDtm.Channels.Count > 1 Then
			nParent = nCommDtm
			For i = 0 To oCommDtm.Channels.Count - 1
				' Channels are keyed by the string of a zero-based index, "0", "1" and so on.
				oChannel = oCommDtm.Channels(CStr(i))
				
				' The Contains check makes repeated calls add only channels not yet under this
				' CommDTM node.
				If Not nParent.Nodes.Contains(oChannel.Node) Then
					' The text is the number in brackets then the name; for example, number 1 and
					' name "Primary" give "[1] Primary".
					nChannel = nParent.Nodes.Add("[" & oChannel.Number & "] " & oChannel.Name & "")
					nCommDtm.Expand()
					oChannel.Node = nChannel
					nChannel.ImageIndex = 1
					nChannel.SelectedImageIndex = 1
					
					nChannel.Tag = oChannel
				End If
			Next
		End If
		End If
		
		' Same Start button rule as in AddCommDtmNode, applied even when the CommDTM has no node.
		If Not m_oBusinessObject.IsScanStarted Then
			If m_oBusinessObject.NoOnlineCommDTMs And Not m_oBusinessObject.Config_AutoConnectBeforeScan Then
				btnStart.Enabled = False
			Else
				btnStart.Enabled = True
			End If
		End If
	End Sub
	
	Private Sub trTopology_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles trTopology.MouseUp
		Dim Button As System.Windows.Forms.MouseButtons = eventArgs.Button
		
		Dim nParent As TreeNode
		Dim nExtend As clsNodeExt
		Dim mTree As clsMenu

		Dim Loc As New Point(eventArgs.X, eventArgs.Y)
		Dim pt As Point = Loc

		
		' Right-clicks are ignored while a scan runs. A right-click does not select a TreeView
		' node, so the node under the pointer is selected here, which also raises AfterSelect.
		If Button = System.Windows.Forms.MouseButtons.Right And Not m_oBusinessObject.IsScanStarted Then
			' select node (in fact with right mouse button pressed the selection was not done)
			nParent = trTopology.GetNodeAt(pt)
			If nParent IsNot Nothing Then
				trTopology.SelectedNode = nParent
				' Tag is narrowed to clsNodeExt without a cast under Option Strict Off; the root's
				' Tag is Nothing, so it shows no menu.
				nExtend = nParent.Tag
				If nExtend IsNot Nothing Then
					mTree = nExtend.GetMenu
					If mTree IsNot Nothing Then
						clsMenues.ShowPopupMenu(mTree)
					End If
				End If
			End If
		End If
	End Sub
	
	
	Private Sub trTopology_AfterSelect(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles trTopology.AfterSelect
		Dim Node As TreeNode = eventArgs.Node
		
		Dim oDevice As clsDevice
		
		
		
		If Node IsNot Nothing Then
			
			picIcon.Image = Nothing

			' Only device nodes enable the DTM combo and the Match button and set m_CurrentDevice;
			' any other node clears both panels.
			If TypeOf Node.Tag Is clsDevice Then
				' when a device is selected
				cbxDTMs.Enabled = True
				btnMatch.Enabled = True

				oDevice = Node.Tag
				m_CurrentDevice = oDevice
				
				DisplayDeviceInfo(oDevice)
				DisplayDtms(oDevice)
			Else
				cbxDTMs.Enabled = False
				btnMatch.Enabled = False

				m_CurrentDevice = Nothing
				ClearDeviceInfo()
				ClearDtmsList()
			End If
		Else
			m_CurrentDevice = Nothing
		End If
		
	End Sub
	
	
	Private Sub RemoveNode(ByRef oNodeExt As clsNodeExt)
		Dim nParent As TreeNode
		Dim nNode As TreeNode
		
		' remove
		nNode = oNodeExt.Node
		oNodeExt.Node = Nothing
		nNode.Tag = Nothing
		nParent = nNode.Parent
		nParent.Nodes.Remove(nNode)
		
		nNode = Nothing
		nParent = Nothing
	End Sub
	Private Sub UpdateDevice(ByRef oDevice As clsDevice)
		Dim iImg As System.Drawing.Image = Nothing
		
		
		Dim nRoot As TreeNode
		
		nRoot = oDevice.Node
		If oDevice.MostCorrectDTM IsNot Nothing Then
			' Any failure turning the DTM icon into a bitmap is swallowed and leaves iImg Nothing,
			' so the default image 0 is used below.
			Try
				iImg = New Bitmap(CType(oDevice.MostCorrectDTM.Icon, System.Drawing.Icon).ToBitmap)
			Catch 'handle any exceptions
			End Try
			nRoot.Text = oDevice.MostCorrectDTM.FullName
		End If
		If (iImg Is Nothing) Then
			iImg = imgTree.Images.Item(0)
		End If
		' iIconIndex stays -1 unless an image was appended for an existing node; each call appends
		' a new image.
		oDevice.iIconIndex = -1
		If (iImg IsNot Nothing And nRoot IsNot Nothing) Then
			imgTree.Images.Add(iImg)
			nRoot.ImageIndex = imgTree.Images.Count - 1
			nRoot.SelectedImageIndex = imgTree.Images.Count - 1
			oDevice.iIconIndex = imgTree.Images.Count - 1
		End If
		ApplyDeviceNodeState(nRoot, iImg, oDevice)
	End Sub
	Private Sub UpdateChannel(ByRef oChannel As Object)
		Dim colDeviceNames As Collection
		Dim oDeviceName As clsDeviceNames
		Dim nDeviceName As TreeNode
		Dim nRoot As TreeNode
		Dim iImg As System.Drawing.Image
		Try
			
			
			' oChannel is an Object, either a clsChannel or a clsCommDtm with one channel; .Node
			' is resolved at run time under Option Strict Off.
			nRoot = oChannel.Node
			
			If Not nRoot Is Nothing Then
				' Clearing first makes each call rebuild the device list instead of adding to it.
				nRoot.Nodes.Clear()
				
				If TypeOf oChannel Is clsChannel Then
					colDeviceNames = m_oBusinessObject.GetChannelDevices(oChannel)
				Else
					Dim oCommDtm As clsCommDtm
					Try
						oCommDtm = oChannel
					Catch
					End Try
					If Not oCommDtm Is Nothing Then
						' For a CommDTM its only channel, key "0", supplies the devices.
						colDeviceNames = m_oBusinessObject.GetChannelDevices(oCommDtm.Channels.Item(CStr(0)))
					End If
				End If
				If Not colDeviceNames Is Nothing Then
					For Each oDeviceName In colDeviceNames
						iImg = Nothing
						If (Not (oDeviceName.Device.MostCorrectDTM) Is Nothing) Then
							Try
								iImg = New Bitmap(CType(oDeviceName.Device.MostCorrectDTM.Icon, System.Drawing.Icon).ToBitmap())
							Catch 'handle any exceptions
							End Try
							' Devices with a suggested DTM are labeled with its FullName; the rest
							' use their scanned name.
							nDeviceName = nRoot.Nodes.Add(oDeviceName.Device.MostCorrectDTM.FullName)
						Else
							nDeviceName = nRoot.Nodes.Add(CStr(oDeviceName.Name))
						End If
						If (iImg Is Nothing) Then
							iImg = imgTree.Images.Item(0)
						End If
						oDeviceName.Device.iIconIndex = -1
						If (iImg IsNot Nothing And nDeviceName IsNot Nothing) Then
							imgTree.Images.Add(iImg)
							nDeviceName.ImageIndex = imgTree.Images.Count - 1
							nDeviceName.SelectedImageIndex = imgTree.Images.Count - 1
							oDeviceName.Device.iIconIndex = imgTree.Images.Count - 1
						End If
						' Each device node is linked both ways, as AfterSelect and UpdateDevice
						' expect.
						oDeviceName.Device.Node = nDeviceName
						nDeviceName.Tag = oDeviceName.Device
					Next
				End If
				nRoot.Expand()
			End If
		Catch e As System.Exception
			e = Nothing
		End Try
	End Sub
	Private Sub ClearDtmsList()
		
		cbxDTMs.Items.Clear()
	End Sub
	Private Sub ClearDeviceInfo()
		Dim itmItem As ListViewItem
		' clean Scan-Devices values
		Try
			' Each row gets image 3 and loses its value sub-items, keeping its column 0 label; the
			' inner Try skips a row that lacks them without stopping the loop.
			For Each itmItem In lstInfo.Items
				Try
					itmItem.ImageIndex = 3
					itmItem.SubItems.RemoveAt(1)
				Catch
				End Try
			Next itmItem
			' clean DTM values
			For Each itmItem In lstDTMInfo.Items
				Try
					itmItem.ImageIndex = 3
					' Sub-items are removed from the highest index down, so earlier removals do
					' not shift the later indexes.
					itmItem.SubItems.RemoveAt(3)
					itmItem.SubItems.RemoveAt(2)
					itmItem.SubItems.RemoveAt(1)
				Catch
				End Try
			Next itmItem
		Catch
		End Try
	End Sub
	''' <summary>
	''' Returns a new 16x16 image with the icon, or a blank transparent one if Icon is Nothing, plus
	''' one matching overlay: Poor 4, NoFound 5, BestUnknown 6, BestByDevRevLev 7, other qualities
	''' none. Unlike ApplyDeviceNodeState, it draws no online overlay.
	''' </summary>
	Private Function ApplyMatchingState(ByVal Icon As Bitmap, ByVal oDevice As clsDevice) As System.Drawing.Image
		
		Dim IconMod As Bitmap
		Dim gr As Graphics
		Dim iConDisplay As Integer
		
		IconMod = New Bitmap(16, 16)
		gr = Graphics.FromImage(IconMod)
		If Icon IsNot Nothing Then
			gr.DrawImage(Icon, 0, 0, 16, 16)
		End If
		
		
		
		iConDisplay = -1
		' Matching NoFound or Poor
		If oDevice.MatchingQuality = enumMatchingQuality.Poor Then
			iConDisplay = 4
		End If
		
		If oDevice.MatchingQuality = enumMatchingQuality.NoFound Then
			iConDisplay = 5
		End If
		
		' BestMatching Unknown / best
		If oDevice.MatchingQuality = enumMatchingQuality.BestUnknown Then
			' green flag
			iConDisplay = 6
		End If
		
		If oDevice.MatchingQuality = enumMatchingQuality.BestByDevRevLev Then
			' green flag
			iConDisplay = 7
		End If
		
		
		If (iConDisplay > -1) Then
			imgMenu.Draw(gr, 0, 0, iConDisplay)
		End If
		
		
		' clear
		gr.Dispose()
		gr = Nothing
		Icon = Nothing
		
		
		ApplyMatchingState = IconMod
		
	End Function
	Private Sub DisplayDtms(ByRef oDevice As clsDevice)
		
		Dim oDTM As clsDtm
		Dim i As Integer
		
		
		If Not oDevice Is Nothing Then
			' clear
			cbxDTMs.Items.Clear()
			
			' first display instantiated/compatible dtms
			For i = 1 To oDevice.RelatedDTMs.Count
				Try
					oDTM = oDevice.RelatedDTMs(i)
				Catch
					' ignore any mistake
				End Try
				If Not oDTM Is Nothing Then
					cbxDTMs.Items.Insert(i - 1, oDTM)
				End If
			Next
			' and then those which are not compatible go after compatible
			For i = 1 To oDevice.BadRelatedDTMs.Count
				Try
					oDTM = oDevice.BadRelatedDTMs(i)
				Catch
					' ignore any mistake
				End Try
				If Not oDTM Is Nothing Then
					cbxDTMs.Items.Insert(i + oDevice.RelatedDTMs.Count - 1, oDTM)
				End If
			Next
			
			If Not oDevice.MostCorrectDTM Is Nothing Then
				' select best matched to device SN/DevRev usefull when called from Selct Dtm to force again Suggested one
				
				m_bIgnoreSelectedDtmChanges = True
				cbxDTMs.SelectedItem = oDevice.MostCorrectDTM
				m_bIgnoreSelectedDtmChanges = False
				
				' The picture shows the suggested DTM's icon with its matching overlay, or the
				' overlay alone when there is no DTM or icon.
				picIcon.Image = ApplyMatchingState(If(oDevice.MostCorrectDTM.Icon Is Nothing, Nothing, oDevice.MostCorrectDTM.Icon.ToBitmap()), oDevice)
				
			Else
				picIcon.Image = ApplyMatchingState(Nothing, oDevice)
			End If
		End If
		
	End Sub
End Class
