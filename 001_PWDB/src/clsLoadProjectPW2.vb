' Imports a project from a Jet database by reading its PARAMETER and DATA tables and starting a
' new project. For each PARAMETER row below tree level 1, it searches the catalogue for a node
' with the same vendor and either the same device type or a name equal to DEVICENAME. On a match
' it writes the row's properties and DATA values into a ResX blob. It then hands that blob to the
' catalogue node's device object, which creates the project node under the resolved parent.
' SourceIds maps each source row ID to its new GUID, so later rows can find their parent node.
' Progress advances once per row and once per database callback, and every callback gets
' OnLoadData after the connection is closed.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data.OleDb

Partial Friend Class clsLoadProjectPW2
	Inherits clsLoadProject

    ''' <summary>
    ''' These names become resource keys inside the node blob, so they must match what
    ''' CreateNodeFromBlob reads.
    ''' </summary>
    Private Const CPROJ_HEAD As String = "PACTwareProject"
    Private Const CPROJ_MAIN As String = "PACTware"
    Private Const CPROJ_VERSION As String = "Version"
    Private Const CPROJ_CREATORVERSION As String = "CreatorVersion"
    Private Const CPROJ_CREATOR As String = "Creator"
    Private Const CPROJ_CREATORID As String = "CreatorId"
    Private Const CPROJ_NODES As String = "ProjectNodes"
    Private Const CPROJ_NODE As String = "ProjectNode"
    Private Const CPROJ_NODEID As String = "NodeId"
    Private Const CPROJ_NODETYPE As String = "NodeTypeId"
    Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
    Private Const CPROJ_PARENTNODE As String = "ParentNode"

    Private Const CPROJ_DATAELEMENT As String = "NodeData"
    Private Const CPROJ_DATAATTRIBUTE As String = "Data"


    Private Const CNODE_VERSION As String = "Version"
    Private Const CNODE_VENDOR As String = "Vendor"
    Private Const CNODE_ID As String = "Id"
    Private Const CNODE_NICNAME As String = "Nicname"
    Private Const CNODE_DATAID As String = "DataId"
    Private Const CNODE_DATA As String = "Data"
    Private Const CNODE_PAR_NAME As String = "ParName"
    Private Const CNODE_PAR_DATATYPE As String = "ParDataType"
    Private Const CNODE_PAR_DATA As String = "ParData"
    Private Const CNODE_CHANNEL As String = "Channel"
    Private Const CNODE_CLASSNAME As String = "Classname"
    Private Const CNODE_TYPE As String = "NodeType"
    Private Const CNODE_NAME As String = "Name"
    Private Const CNODE_SINGLECHANNEL As String = "SingleChannel"
    Private Const CNODE_PROTOCOLL As String = "Protocoll"
    Private Const CNODE_PROTOCOLLID As String = "ProtocollId"

    Private Const CNODETYPE_NODE As String = "NODE"
    Private Const CNODETYPE_CHANNEL As String = "CHANNEL"

    Private Const CNODE_DTM_DATA As String = "DtmData"
	
    Public Sub New(ByVal pwdb As PWID.IPACTwareDatabase)
        MyBase.New(pwdb)
    End Sub

    ''' <summary>
    ''' Returns the NewProject result when no row matches a catalogue entry, and True once any row
    ''' has matched.
    ''' </summary>
    Protected Overrides Function OpenProjectDatabase(ByVal filename As String) As Boolean

        Dim pht As PWID.IPACTwareCatalogueNodeCollection
        Dim ph As PWID.IPACTwareCatalogueNode
        Dim cbk As PWID.IPACTwareDatabaseEvents
        Dim obgType As String
        Dim i As Integer
        Dim DB As Byte()
        Dim parRow As System.Data.DataRow
        Dim datRow As System.Data.DataRow
        Dim drs() As System.Data.DataRow
        Dim datset As System.Data.DataSet
        Dim btpar As System.IO.MemoryStream
        Dim conn As System.Data.OleDb.OleDbConnection
        Dim VendorId As String
        Dim ByteData As Byte
        Dim DoubleData As Double
        Dim value As Integer
        Dim max As Single
        Dim cc As Integer
        Dim maxi As Long
        Dim CurrentParentId As String
        Dim ParentObject As PWID.IPACTwareDescriptor
        Dim SourceIds As PWUtil3.clsCollection
        Dim ParentFound As Boolean
        Dim NewId As String
        Dim prg As Single
        Dim rc As Boolean
        Dim StatusChannelNr As Integer
        Dim br As System.IO.BinaryReader
        Dim typ As String
        Dim si As Short
        Dim parameterdata As Single
        Dim vendor As String
        Dim btdata As System.IO.MemoryStream
        Dim tpar As DataTable
        Dim tdat As DataTable
        Dim npar As OleDb.OleDbDataAdapter
        Dim ndat As OleDb.OleDbDataAdapter
        Dim XmlHelper As New PWUtil3.clsXml
        Dim ObjectCol As New Collection
        Dim data As String

        btpar = New System.IO.MemoryStream()

        ' The progress message names the file being loaded; every OnProgress call below reuses it.
        typ = MainLanguage.GetString("clsLoadProject", "LoadDatafile", "Lade Projektdatei") & " <" & filename & ">"
        SourceIds = New PWUtil3.clsCollection
        prg = 1
        OnProgress(prg, typ)


        ' The connection string builder fails where OLE DB is missing, before a connection is made
        ' whose finalizer would fail too.
        conn = New System.Data.OleDb.OleDbConnection(New OleDb.OleDbConnectionStringBuilder("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filename & ";").ConnectionString)
        ' Ascending TREELEVEL order means that, when parents sit at lower levels, SourceIds
        ' already holds a parent's new id when its child row is reached.
        npar = New oleDb.OleDbDataAdapter("SELECT * FROM PARAMETER ORDER BY TREELEVEL ASC", conn)
        ndat = New oleDb.OleDbDataAdapter("SELECT * FROM DATA ORDER BY P_ID ASC", conn)
        conn.Open()
        Try
        prg = prg + 1
        OnProgress(prg, typ)
        datset = New DataSet
        npar.Fill(datset, "PARAMETER")
        ndat.Fill(datset, "DATA")
        tdat = datset.Tables("DATA")
        tpar = datset.Tables("PARAMETER")

        ' Splits the remaining progress evenly over one initial step plus every row and callback.
        ' For example, 10 rows and 2 callbacks give maxi 13 and max (100-2)/13 ≈ 7.54, so 2 + 13 ×
        ' 7.54 reaches 100.
        maxi = tpar.Rows.Count + 1 + PWDB.CallbackCol.Count
        max = (100 - prg) / maxi
        prg = prg + max
        OnProgress(prg, typ)

        ' Starts an empty project for the file before any node is created from the catalogue.
        rc = DirectCast(PWBO, PWID.IPACTwareAction).NewProject(filename, CType(1, PWID.PACTwareEnumSaveMode))

        pht = PWBO.Catalogue

        Dim firstrow As Boolean
        Dim statuscharacteristic As String
        Dim StatusStringfound As Boolean


        firstrow = True
        For Each parRow In tpar.Rows
            ' Only the first row is probed for a DEVICENAME column. If reading it throws, message
            ' 701 is shown and the loop ends with no nodes created.
            If firstrow Then
                firstrow = False
                Try
                    vendor = parRow("DEVICENAME")
                Catch
                    ShowMessage(701, CType(64, PWID.PACTwareEnumMessageTypes), 0, "")
                    Exit For
                End Try
            End If
            prg = prg + max
            OnProgress(prg, typ)

            ' Rows at level 1 or above get no node; a PARENTID of 1 is treated as the project root
            ' below.
            If parRow("TREELEVEL") > 1 Then
                StatusStringfound = False
                ' The catalogue is indexed from 1. Vendor, device type and name are compared
                ' case-insensitively.
                For i = 1 To pht.Count()
                    ph = pht.Item(i)
                    statuscharacteristic = UCase(parRow("DEVICENAME"))
                    VendorId = UCase(parRow("DEVICEVENDOR"))
                    obgType = UCase(parRow("NAME"))
                    If VendorId = (UCase(ph.Vendor)) Then
                        ' First match kind: same vendor and same device type. Its parameters are
                        ' stored as typed values.
                        If obgType = UCase(ph.DeviceTypeId) Then
                            StatusStringfound = True
                            btdata = New System.IO.MemoryStream()
                            Dim wr As System.Resources.ResXResourceWriter = New System.Resources.ResXResourceWriter(btdata)
                            NewId = PWUtil3.clsGuid.GetGuid()
                            ' Str gives positive numbers a leading space, and PARENTID is
                            ' formatted with Str at lookup too, so the keys agree.
                            SourceIds.Add(NewId, Str(parRow("ID")), Nothing, Nothing)
                            wr.AddResource(CPROJ_VERSION, "1")
                            wr.AddResource(CNODE_VENDOR, ph.Vendor)
                            wr.AddResource(CNODE_ID, NewId)
                            wr.AddResource(CNODE_NICNAME, parRow("NAME"))
                            ' The row's DATA entries are selected by P_ID, and Trim drops Str's
                            ' leading space inside the filter expression.
                            drs = tdat.Select("P_ID = " & Trim(Str(parRow("ID"))))

                            For Each datRow In drs
                                data = datRow.Item("DATA")
                                ' Numeric types rebuild bytes from character codes, pad with zero
                                ' characters to the needed width, and read them little-endian.
                                ' Every value is stored under "ParData" plus the parameter NAME.
                                Select Case datRow.Item("DATATYPE")
                                    ' Two characters become an Int16. For example, character codes
                                    ' 0x34 and 0x12 read as 0x1234 = 4660.
                                    Case 2
                                        ReDim DB(2)
                                        data = Left(data & Chr(0) & Chr(0), 2)
                                        For cc = 1 To 2
                                            DB(cc - 1) = Asc(Mid(data, cc, 1))
                                        Next cc
                                        btpar = New System.IO.MemoryStream(DB)
                                        br = New System.IO.BinaryReader(btpar)
                                        si = br.ReadInt16()
                                        wr.AddResource(CNODE_PAR_DATA + datRow("NAME"), si)
                                        btpar = Nothing
                                        br = Nothing

                                    ' Four characters become an Int32; a shorter string is padded
                                    ' with zero bytes, so "A" alone reads as 65.
                                    Case 3
                                        data = Left(data & Chr(0) & Chr(0) & Chr(0) & Chr(0), 4)
                                        ReDim DB(4)
                                        For cc = 1 To 4
                                            DB(cc - 1) = Asc(Mid(data, cc, 1))
                                        Next cc
                                        btpar = New System.IO.MemoryStream(DB)
                                        br = New System.IO.BinaryReader(btpar)
                                        value = br.ReadInt32()
                                        wr.AddResource(CNODE_PAR_DATA + datRow("NAME"), value)
                                        btpar = Nothing
                                        br = Nothing

                                    ' Eight characters become a Double, read from the padded
                                    ' bytes.
                                    Case 5
                                        data = Left(data & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0), 8)
                                        ReDim DB(8)
                                        For cc = 1 To 8
                                            DB(cc - 1) = Asc(Mid(data, cc, 1))
                                        Next cc
                                        btpar = New System.IO.MemoryStream(DB)
                                        br = New System.IO.BinaryReader(btpar)
                                        DoubleData = br.ReadDouble()
                                        wr.AddResource(CNODE_PAR_DATA + datRow("NAME"), DoubleData)
                                        btpar = Nothing
                                        br = Nothing

                                    ' Only the first character's code is kept, as a single Byte.
                                    Case 17
                                        ByteData = Asc(data)
                                        wr.AddResource(CNODE_PAR_DATA + datRow("NAME"), ByteData)
                                    ' Four characters become a Single, read the same way as the
                                    ' Int32 case.
                                    Case 4
                                        data = Left(data & Chr(0) & Chr(0) & Chr(0) & Chr(0), 4)
                                        ReDim DB(4)
                                        For cc = 1 To 4
                                            DB(cc - 1) = Asc(Mid(data, cc, 1))
                                        Next cc
                                        btpar = New System.IO.MemoryStream(DB)
                                        br = New System.IO.BinaryReader(btpar)
                                        parameterdata = br.ReadSingle()
                                        wr.AddResource(CNODE_PAR_DATA + datRow("NAME"), parameterdata)
                                        btpar = Nothing
                                        br = Nothing
                                    ' Any other DATATYPE is stored as the raw string.
                                    Case Else
                                        wr.AddResource(CNODE_PAR_DATA + datRow("NAME"), data)
                                End Select
                            Next datRow

                            ' Generate writes the ResX XML into btdata, so it must come before
                            ' btdata.ToArray below.
                            wr.Generate()

                            ' An empty PARENTID or a PARENTID of 1 means a root node. Otherwise
                            ' the parent is looked up through SourceIds, and an empty result or a
                            ' missing project node leaves ParentFound False.
                            CurrentParentId = Str(parRow("PARENTID"))
                            If CurrentParentId <> "" Then
                                If Val(CurrentParentId) = 1 Then
                                    ParentFound = True
                                    ParentObject = Nothing
                                Else
                                    vendor = SourceIds.Item((CurrentParentId), "")
                                    If vendor <> "" Then
                                        ParentObject = PWBO.Project.GetProjectNode(vendor)
                                        ParentFound = Not (ParentObject Is Nothing)
                                    Else
                                        ParentObject = Nothing
                                        ParentFound = False
                                    End If
                                End If
                            Else
                                ParentFound = True
                                ParentObject = Nothing
                            End If
                            If ParentFound Then
                                ' The blob is passed as UTF-8 text. When the parent is not found,
                                ' no node is created, yet rc still becomes True.
                                DirectCast(ph.DeviceObject, PWID.IPACTwareDeviceInt).CreateNodeFromBlob(ParentObject, System.Text.Encoding.UTF8.GetString(btdata.ToArray()))
                            End If
                            rc = True
                            ' The first matching catalogue entry wins, and the search stops.
                            Exit For
                        Else
                            ' Second match kind: same vendor and a catalogue name equal to
                            ' DEVICENAME. This builds a node blob with class name, node type and
                            ' device name instead of typed parameters.
                            If UCase(ph.Name) = statuscharacteristic Then
                                StatusStringfound = True
                                drs = tdat.Select("P_ID = " & Trim(Str(parRow("ID"))))

                                CurrentParentId = Str(parRow("PARENTID"))
                                If CurrentParentId <> "" Then
                                    If Val(CurrentParentId) = 1 Then
                                        ParentFound = True
                                        ParentObject = Nothing
                                    Else
                                        vendor = SourceIds.Item((CurrentParentId), "")
                                        If vendor <> "" Then
                                            ParentObject = PWBO.Project.GetProjectNode(vendor)
                                            ParentFound = Not (ParentObject Is Nothing)
                                        Else
                                            ParentObject = Nothing
                                            ParentFound = False
                                        End If
                                    End If
                                Else
                                    ParentFound = True
                                    ParentObject = Nothing
                                End If


                                If ParentFound Then
                                    ' The channel number comes from the "ChannelNumber" DATA
                                    ' entry, decoded as an Int32 like DATATYPE 3. It is only
                                    ' looked for when a real parent exists.
                                    StatusChannelNr = 0
                                    Dim Channelname As String
                                    Channelname = ""
                                    If Not ParentObject Is Nothing Then
                                        For Each datRow In drs
                                            If datRow.Item(CNODE_NAME) = "ChannelNumber" Then
                                                data = datRow.Item("DATA")
                                                data = Left(data & Chr(0) & Chr(0) & Chr(0) & Chr(0), 4)
                                                ReDim DB(4)
                                                For cc = 1 To 4
                                                    DB(cc - 1) = Asc(Mid(data, cc, 1))
                                                Next cc
                                                btpar = New System.IO.MemoryStream(DB)
                                                br = New System.IO.BinaryReader(btpar)
                                                StatusChannelNr = br.ReadInt32()
                                                Exit For
                                            End If
                                        Next datRow

                                        ' A channel number inside the parent's child count moves
                                        ' the node under that child, and records the child's
                                        ' caption as Channel. For example, 2 with three children
                                        ' selects the second child; 0, or a number too large,
                                        ' keeps the original parent.
                                        If StatusChannelNr > 0 Then
                                            'Channel soll verlinkt werden
                                            Dim ProjParent As PWID.IPACTwareProjectNode
                                            ProjParent = ParentObject
                                            If ProjParent.Childs.Count >= StatusChannelNr Then
                                                ParentObject = ProjParent.Childs.Item(StatusChannelNr)
                                                Channelname = CType(ParentObject, PWID.IPACTwareProjectNode).Caption
                                            End If
                                        End If
                                    End If

                                    btdata = New System.IO.MemoryStream()
                                    Dim wr As System.Resources.ResXResourceWriter = New System.Resources.ResXResourceWriter(btdata)
                                    NewId = PWUtil3.clsGuid.GetGuid()
                                    SourceIds.Add(NewId, Str(parRow("ID")), Nothing, Nothing)
                                    wr.AddResource(CPROJ_VERSION, "1")
                                    wr.AddResource(CNODE_VENDOR, ph.Vendor)
                                    wr.AddResource(CNODE_ID, NewId)
                                    wr.AddResource(CNODE_NICNAME, parRow("NAME"))
                                    wr.AddResource(CNODE_CLASSNAME, parRow("CLASSNAME"))
                                    wr.AddResource(CNODE_TYPE, CNODETYPE_NODE)
                                    wr.AddResource(CNODE_NAME, parRow("DEVICENAME"))
                                    If Channelname <> "" Then
                                        wr.AddResource(CNODE_CHANNEL, Channelname)
                                    End If

                                    For Each datRow In drs
                                        ' The first "PropertyBagSimple" entry is copied as bytes,
                                        ' one per character code, into the DtmData resource.
                                        If datRow.Item(CNODE_NAME) = "PropertyBagSimple" Then
                                            data = datRow.Item("DATA")
                                            ReDim DB(Len(data))
                                            For cc = 1 To Len(data)
                                                DB(cc - 1) = Asc(Mid(data, cc, 1))
                                            Next cc
                                            wr.AddResource(CNODE_DTM_DATA, DB)
                                            Exit For
                                        End If
                                    Next datRow

                                    wr.Generate()
                                    ' Here the blob is passed regardless of Channelname, and a
                                    ' null ParentObject makes the node a root.
                                    DirectCast(ph.DeviceObject, PWID.IPACTwareDeviceInt).CreateNodeFromBlob(ParentObject, System.Text.Encoding.UTF8.GetString(btdata.ToArray()))

                                    ' Channel nodes are created only after the node with NewId
                                    ' exists in the project.
                                    CreateChannelNodes(NewId)
                                End If
                                rc = True
                                Exit For
                            End If
                        End If
                    End If

                Next i
                ' Message 705 names the DEVICENAME of a row that matched no catalogue entry; the
                ' row is then skipped.
                If Not StatusStringfound Then
                    ShowMessage(705, CType(64, PWID.PACTwareEnumMessageTypes), 0, statuscharacteristic)
                End If
            End If
        Next parRow

        Finally
            ' The connection closes even when filling or node creation throws. In that case the
            ' callbacks below are not notified.
            conn.Close()
        End Try
        ' Every registered database callback is told that loading finished, each step advancing
        ' progress by max.
        For i = 1 To PWDB.CallbackCol.Count
            prg = prg + max
            OnProgress(prg, typ)
            cbk = PWDB.CallbackCol.Item(i, Nothing)
            cbk.OnLoadData("")
        Next i

        OpenProjectDatabase = rc

    End Function


End Class
