Imports PWHARTScan

''' <summary>
''' The HART scan add-in's (004) matching rules and its reading of the HART command-0 reply, through
''' the add-in's business object and communication layer.
''' </summary>
Public Class HartScanTests

    ''' <summary>A scanned device as the online scan leaves it ("decimal  (0xhex)" ids).</summary>
    Private Shared Function Device(ByVal revision As String, ByVal ParamArray related As clsDtm()) As clsDevice
        Dim d As New clsDevice
        d.OnlineScan_ManufacturerId = "38  (0x26)"
        d.OnlineScan_DeviceType = "200  (0xC8)"
        d.OnlineScan_DeviceRevisionLevel = revision
        For Each dtm As clsDtm In related
            d.RelatedDTMs.Add(dtm)
        Next
        Return d
    End Function

    Private Shared Function Dtm(ByVal name As String, ByVal subtype As String) As clsDtm
        Dim d As New clsDtm
        d.Name = name
        d.SubDeviceType = subtype
        Return d
    End Function

    <Fact> Public Sub MatchingRanksTheRelatedDtms()
        Dim bo As New clsBO
        ' one related DTM: best
        Dim one As clsDevice = Device("2", Dtm("A", ""))
        bo.SetMatchingDtm(one)
        Assert.Equal(enumMatchingQuality.Best, one.MatchingQuality)
        ' several: the one for the device revision
        Dim byRev As clsDevice = Device("2", Dtm("R1", "1"), Dtm("R2", "2"))
        bo.SetMatchingDtm(byRev)
        Assert.Equal(enumMatchingQuality.BestByDevRevLev, byRev.MatchingQuality)
        Assert.Equal("R2", CType(byRev.MostCorrectDTM, clsDtm).Name)
        ' several, none for the revision: the first, quality unknown
        Dim unknown As clsDevice = Device("3", Dtm("R1", "1"), Dtm("R2", "2"))
        bo.SetMatchingDtm(unknown)
        Assert.Equal(enumMatchingQuality.BestUnknown, unknown.MatchingQuality)
        Assert.Equal("R1", CType(unknown.MostCorrectDTM, clsDtm).Name)
        ' only partial matches: poor; none at all: not found
        Dim poor As clsDevice = Device("1")
        poor.BadRelatedDTMs.Add(Dtm("P", ""))
        bo.SetMatchingDtm(poor)
        Assert.Equal(enumMatchingQuality.Poor, poor.MatchingQuality)
        Dim none As clsDevice = Device("1")
        bo.SetMatchingDtm(none)
        Assert.Equal(enumMatchingQuality.NoFound, none.MatchingQuality)
        Assert.Null(none.MostCorrectDTM)
    End Sub

    <Fact> Public Sub CommandZeroReplyGivesTheDeviceIdentity()
        Dim d As New clsDevice
        ' 254, manufacturer 0x26, type 0xC8, preambles, cmd rev 5, dev rev 2, sw rev 3, hw rev 0x2A, flags, id
        Assert.True(New clsFdtCommunicationLayer().ExtractCommandZeroData("FE26C8050502032A000000A2", d))
        Assert.Equal("38  (0x26)", d.OnlineScan_ManufacturerId)
        Assert.Equal("200  (0xC8)", d.OnlineScan_DeviceType)
        Assert.Equal("5", d.OnlineScan_UniversalCommandRevision)
        Assert.Equal("2", d.OnlineScan_DeviceRevisionLevel)
        Assert.Equal("3", d.OnlineScan_SoftwareRevision)
        Assert.Equal("5", d.OnlineScan_HardwareRevision)
        Assert.Equal("0x0000A2", d.OnlineScan_DeviceId)
    End Sub
End Class
