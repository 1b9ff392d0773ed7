' Shows a scanned HART device's online data and compares it with the DTM chosen for it in two list
' views, and connects the control to PACTware. SetParameters rebuilds the row labels whenever
' lstInfo's visibility changes, and DisplayDeviceInfo then appends sub-items to those rows by
' fixed index, so the row order there and the indexes used here must stay in step. Picking an
' entry in cbxDTMs makes it the device's MostCorrectDTM, updates the tree node's text and icon,
' and redraws both lists. IPACTwareControl_Initialise stores the PACTware sink and hands the
' control's asynchronizers to the business object, and IPACTwareControl_Unload releases them, but
' only when no scan is running.
Imports Jigfdt
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports PWID
Imports PWDotNetMagic
Imports AsynchronizerLibrary

Partial Public Class ctrlMainHartScan
    Inherits ctrlPWBase

#Region "members"
    Private m_iNumErrors As Integer = 0
    ''' <summary>
    ''' When True, changing the combo selection still switches MostCorrectDTM and the display but
    ''' leaves the device's MatchingQuality untouched.
    ''' </summary>
    Private m_bIgnoreSelectedDtmChanges As Boolean = False
#End Region

#Region "methods"

    ''' <summary>
    ''' Does nothing when the device is Nothing. The lstDTMInfo rows are 0 manufacturer, 1 device
    ''' type, 2 sub-device type, 3 name, 4 vendor, 5 description and 6 version, following
    ''' SetParameters.
    ''' </summary>
    Private Sub DisplayDeviceInfo(ByRef oDevice As clsDevice)
        Dim oDtm As clsDtm

        If Not (oDevice Is Nothing) Then
            With oDevice
                ' DisplaySubItem and DisplayDtmSubItem only append sub-items, so the rows need
                ' resetting before each redraw or the columns would stack.
                ClearDeviceInfo()
                DisplaySubItem(0, .FdtScan_Tag)
                DisplaySubItem(1, .FdtScan_ShortAddress)
                DisplaySubItem(2, .OnlineScan_DeviceType)
                DisplaySubItem(3, .OnlineScan_ManufacturerId)
                DisplaySubItem(4, .OnlineScan_HardwareRevision)
                DisplaySubItem(5, .OnlineScan_SoftwareRevision)
                DisplaySubItem(6, .OnlineScan_UniversalCommandRevision)
                DisplaySubItem(7, .OnlineScan_DeviceRevisionLevel)


                oDtm = CType(.MostCorrectDTM, clsDtm)

                If Not (oDtm Is Nothing) Then
                    DisplayDtmSubItem(0, oDtm.ManufacturerId, .OnlineScan_ManufacturerId)
                    DisplayDtmSubItem(1, oDtm.DeviceType, .OnlineScan_DeviceType)
                    ' With no sub-device type from the scan, the DTM's sub-device type is checked
                    ' against the device revision level instead: a match gets its own comment,
                    ' otherwise " " marks the row as not compared.
                    If .OnlineScan_SubDeviceType = "" Then
                        If oDtm.SubDeviceType = .OnlineScan_DeviceRevisionLevel Then
                            DisplayDtmSubItem(2, oDtm.SubDeviceType, .OnlineScan_DeviceRevisionLevel, clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoMatchCommentDevRevLev))
                        Else
                            DisplayDtmSubItem(2, oDtm.SubDeviceType, " ")
                        End If
                    Else
                        DisplayDtmSubItem(2, oDtm.SubDeviceType, .OnlineScan_SubDeviceType)
                    End If

                    DisplayDtmSubItem(3, oDtm.Name, " ")
                    DisplayDtmSubItem(4, oDtm.Vendor, " ")
                    ' The indexes are explicit, so writing version before description still lands
                    ' each value on its own row.
                    DisplayDtmSubItem(6, oDtm.Version, " ")
                    DisplayDtmSubItem(5, oDtm.Description, " ")
                Else
                    ' Without a DTM, the empty DTM value makes DisplayDtmSubItem report "DTM not
                    ' found" while the scanned values still appear.
                    DisplayDtmSubItem(0, "", .OnlineScan_ManufacturerId)
                    DisplayDtmSubItem(1, "", .OnlineScan_DeviceType)
                    If .OnlineScan_SubDeviceType = "" Then
                        DisplayDtmSubItem(2, "", " ")
                    Else
                        DisplayDtmSubItem(2, "", .OnlineScan_SubDeviceType)
                    End If

                    DisplayDtmSubItem(3, "", " ")
                    DisplayDtmSubItem(4, "", " ")
                    DisplayDtmSubItem(6, "", " ")
                    DisplayDtmSubItem(5, "", " ")
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Scales the image into a new 16x16 bitmap and puts it into imgTree at iPos, so every node
    ''' using that image index changes without touching the nodes. Only the Graphics object is
    ''' disposed, because the image list now holds the bitmap.
    ''' </summary>
    Private Sub ReplaceIcon(ByVal iPos As Integer, ByVal bmpOrig As Bitmap)
        Dim bmp As Bitmap
        Dim thumb As Graphics

        bmp = New Bitmap(16, 16)
        thumb = Graphics.FromImage(bmp)
        thumb.DrawImage(bmpOrig, 0, 0, 16, 16)

        imgTree.Images(iPos) = bmp

        thumb.Dispose()
        thumb = Nothing
        bmp = Nothing
    End Sub
    ''' <summary>
    ''' The combo lists RelatedDTMs first and BadRelatedDTMs after them. Example: with 3 related
    ''' DTMs, SelectedIndex 4 gives iIndex 5, which is past 3, so BadRelatedDTMs item 2 is taken and
    ''' the quality becomes Poor. A related DTM gives Best.
    ''' </summary>
    Private Sub cbxDTMs_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles cbxDTMs.SelectedIndexChanged
        Dim iIndex As Integer
        Dim oDtm As clsDtm
        Dim oNode As TreeNode

        ' The DTM collections are addressed from 1, so SelectedIndex 0 maps to item 1.
        iIndex = cbxDTMs.SelectedIndex + 1

        If Not m_CurrentDevice Is Nothing Then

            If iIndex <= m_CurrentDevice.RelatedDTMs.Count Then
                oDtm = CType(m_CurrentDevice.RelatedDTMs.Item(iIndex), clsDtm)
                m_CurrentDevice.MostCorrectDTM = oDtm
                If Not (m_bIgnoreSelectedDtmChanges) Then
                    m_CurrentDevice.MatchingQuality = enumMatchingQuality.Best
                End If
                ' A DTM without an icon passes Nothing on to ApplyMatchingState.
                picIcon.Image = ApplyMatchingState(If(oDtm.Icon Is Nothing, Nothing, oDtm.Icon.ToBitmap), m_CurrentDevice)
            Else
                iIndex = iIndex - m_CurrentDevice.RelatedDTMs.Count
                oDtm = CType(m_CurrentDevice.BadRelatedDTMs.Item(iIndex), clsDtm)
                m_CurrentDevice.MostCorrectDTM = oDtm
                If Not (m_bIgnoreSelectedDtmChanges) Then
                    m_CurrentDevice.MatchingQuality = enumMatchingQuality.Poor
                End If
                picIcon.Image = ApplyMatchingState(If(oDtm.Icon Is Nothing, Nothing, oDtm.Icon.ToBitmap), m_CurrentDevice)
            End If

            ' The node text always follows the new DTM. Its icon is replaced only when the DTM has
            ' one, so otherwise the previous image stays.
            oNode = CType(m_CurrentDevice.Node, TreeNode)
            If Not (oNode Is Nothing) Then
                oNode.Text = oDtm.FullName
                If Not (oDtm.Icon Is Nothing) Then
                    ReplaceIcon(m_CurrentDevice.iIconIndex, oDtm.Icon.ToBitmap)
                    ApplyDeviceNodeState(oNode, oDtm.Icon.ToBitmap, m_CurrentDevice)
                End If
            End If

            DisplayDeviceInfo(m_CurrentDevice)

        End If

    End Sub
    ''' <summary>
    ''' Adds the value as the next column of the row. An index past the existing rows throws from
    ''' the indexer, and the exception is swallowed, so the call then does nothing.
    ''' </summary>
    Private Sub DisplaySubItem(ByVal index As Integer, ByVal sOnlineScan As String)
        Dim item As ListViewItem

        Try
            item = lstInfo.Items(index)

            If Not (item Is Nothing) Then
                item.SubItems.Add(sOnlineScan)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds three columns to the row: the DTM value, the scanned value and a comment. Image 0 means
    ''' match, 1 mismatch and 2 not compared. A match is either an equal value or a scanned value
    ''' that starts with the DTM value followed by two spaces and "(". For example, DTM "17" matches
    ''' scan "17  (x)".
    ''' </summary>
    Private Sub DisplayDtmSubItem(ByVal index As Integer, ByVal sDtmData As String, ByVal sScanData As String, Optional ByVal Comments As String = "")
        Dim item As ListViewItem
        Dim sComments As String = ""

        Try
            item = lstDTMInfo.Items(index)

            If Not (item Is Nothing) Then

                If sScanData.StartsWith(sDtmData & "  (") Or sScanData = sDtmData Then
                    item.ImageIndex = 0
                    If Comments = "" Then
                        sComments = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoMatchCommentOk)
                    Else
                        sComments = Comments
                    End If

                Else
                    item.ImageIndex = 1
                    sComments = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoMatchCommentFail)
                End If

                ' These checks run after the match test and override it in order. For example,
                ' when both values are empty they count as equal and get image 0, then the comment
                ' becomes "DTM not found" with ", " and "device not found" appended.
                If sScanData = " " Then
                    item.ImageIndex = 2
                    sComments = ""
                End If

                If sDtmData = "" Then
                    sComments = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoMatchCommentDtmNotFound)
                End If

                If sScanData = "" Then
                    If Not (sComments = "") Then
                        sComments = sComments & ", "
                    End If
                    sComments = sComments & clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoMatchCommentDevNotFound)
                End If

                item.SubItems.Add(sDtmData)
                item.SubItems.Add(sScanData)
                item.SubItems.Add(sComments)

            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilding on every visibility change wipes any sub-items, so the device info has to be
    ''' displayed again afterwards.
    ''' </summary>
    Private Sub lstInfo_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles lstInfo.VisibleChanged
        SetParameters()
    End Sub
    ''' <summary>
    ''' The order of the Add calls fixes the row indexes used by DisplayDeviceInfo. Every row starts
    ''' with image 3. The lstInfo labels are fixed English text, while the lstDTMInfo labels come
    ''' from clsLanguageMessages.
    ''' </summary>
    Private Sub SetParameters()
        Dim item As ListViewItem

        lstInfo.Items.Clear()
        item = lstInfo.Items.Add("Tag")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Short Address")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Device Type")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Manufacturer Id")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Hardware Rev.")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Software Rev.")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Command Rev.")
        item.ImageIndex = 3
        item = lstInfo.Items.Add("Device Rev. Level")
        item.ImageIndex = 3

        lstDTMInfo.Items.Clear()
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoManufacturerId))
        item.ImageIndex = 3
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoDeviceType))
        item.ImageIndex = 3
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoSubDeviceType))
        item.ImageIndex = 3
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoName))
        item.ImageIndex = 3
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoVendor))
        item.ImageIndex = 3
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoDescription))
        item.ImageIndex = 3
        item = lstDTMInfo.Items.Add(clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.DTMInfoVersion))
        item.ImageIndex = 3

    End Sub

#End Region

#Region "PACTware"

    ''' <summary>
    ''' User Control icon. Is loaded from resource file.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon
        Get
            ' MyBase.GetType still returns the runtime type, so the embedded resource is looked up
            ' in that type's namespace. Each read builds a new Icon.
            Return New System.Drawing.Icon(MyBase.GetType(), "HartScan.ICO")
        End Get
    End Property
    ''' <summary>
    ''' Initialise User Control and PACTware connection. No function without this call!
    ''' </summary>
    ''' <returns>True if successful initialised</returns>
    Public Overrides Function IPACTwareControl_Initialise( _
                  ByVal eventsink As PWID.IPACTwareControlEvents, _
                  ByVal srcobj As PWID.IPACTwareDescriptor, _
                  ByVal typ As PWID.PACTwareEnumUserinterfaceType, _
                  ByVal typinfo As String _
                  ) As Boolean

        ' The same sink object serves both as the event interface and as the window interface.
        m_PWEvent = eventsink
        m_PWWindow = eventsink
        m_bWindowClosing = False
        m_Source = srcobj

        ' we set main window ID to addin ID for later request from PACTware
        m_Source.MainWndId = CType(m_PWWindow, PWID.IPACTwareDescriptor).id
        m_PWWindow.Caption = clsLanguageMessages.GetMessage(clsLanguageMessages.enumMessages.TitleMain)
        m_bMinimized = False
        m_Control = Me

        m_oBusinessObject = PWAddin.BusinessObject

        ' These asynchronizers belong to this control, which is why Unload sets them back to
        ' Nothing.
        m_oBusinessObject.Asyncronizer = Me.ctrlFdtScanAsync
        m_oBusinessObject.OnlineAsyncronizer = Me.ctrlOnlineAsyncronizer

        AddRootProject()

        LoadConfiguration()

        ' The scan may already be running from an earlier window, so the buttons follow the
        ' business object's state rather than assuming it is idle.
        If Not PWAddin.BusinessObject.IsScanStarted Then
            btnStart.Enabled = True
            btnStop.Enabled = False
        Else
            btnStart.Enabled = False
            btnStop.Enabled = True
        End If

        SetHelp()
        Return True
    End Function
    ''' <summary>
    ''' Unload User Control and disconnect from PACTware.
    ''' Free all resources.
    ''' </summary>
    ''' <returns>True if successful unloaded</returns>
    Public Overrides Function IPACTwareControl_Unload() As Boolean

        ' Returning False while a scan runs refuses the unload and leaves every reference in
        ' place.
        If m_oBusinessObject.IsScanStarted Then
            Return False
        Else
            m_PWEvent.OnUnload()
            m_bWindowClosing = True
            picOnlineIndicator.Visible = False
            'stop connect to device polling
            tmrOnlineIndicator.Stop()
            tmrOnlineIndicator.Close()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_oBusinessObject.FirstStart = False
            m_Source = Nothing
            m_Control = Nothing
            m_oBusinessObject.Asyncronizer = Nothing
            m_oBusinessObject.OnlineAsyncronizer = Nothing
            ' The business object is notified and cleared before this control drops its reference
            ' to it.
            m_oBusinessObject.ClearCommDTMs()
            m_oBusinessObject = Nothing
            Return True
        End If
    End Function

#End Region

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent, because the controls whose text it sets must already
        ' exist.
        SetLanguage()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are disposed only on an explicit Dispose, not when the finalizer calls this.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
