' Each test drives BT_LF.BTLF as a caller does, on the serial-line stand-in of stubs/, with the tag
' in the reader's field set through BTLF_TAG.
Public Class BTLFTests
    Implements IDisposable

    Private Reader As BT_LF.BTLF

    Private Function Create(ByVal Tag As String) As BT_LF.BTLF
        ' The stub reads BTLF_TAG only when the port opens, so the tag must be set before Active
        ' turns True.
        Environment.SetEnvironmentVariable("BTLF_TAG", Tag)
        Reader = New BT_LF.BTLF()
        ' Handle is read only for its side effect of creating the window handle before any reply
        ' arrives.
        Dim Handle As IntPtr = Reader.Handle
        Reader.Comport = "COM1"
        Return Reader
    End Function

    Private Function Open(ByVal Tag As String) As BT_LF.BTLF
        Create(Tag).Active = True
        Return Reader
    End Function

    ' Pumps messages, so that timers tick and replies are handled, until Done or the time is up.
    Private Shared Sub Pump(ByVal Milliseconds As Integer, Optional ByVal Done As Func(Of Boolean) = Nothing)
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' With no Done the loop always runs the full time; otherwise it stops as soon as Done
        ' returns True.
        While Watch.ElapsedMilliseconds < Milliseconds AndAlso Not (Done IsNot Nothing AndAlso Done())
            ' DoEvents runs queued messages on this thread, which is where timer ticks and invoked
            ' replies are handled.
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Reader IsNot Nothing Then Reader.Dispose()
    End Sub

    <Fact>
    Public Sub OpenAndCloseReportPortDown()
        Dim Downs As New List(Of Boolean)
        AddHandler Create("").PortDown, Sub(Sender, IsDown) Downs.Add(IsDown)
        Reader.Active = True
        Assert.True(Reader.Active)
        ' Opening reports PortDown with False, and closing reports it with True.
        Assert.Equal(False, Downs.Last())
        Reader.Active = False
        Assert.False(Reader.Active)
        Assert.Equal(True, Downs.Last())
    End Sub

    <Fact>
    Public Sub GetVersionReadsTheReaderVersionWhileOpen()
        Assert.Equal("LF reader stand-in V1.0", Open("").GetVersion())
        Reader.Active = False
        ' With the port closed no command reaches the stub, so the version comes back empty.
        Assert.Equal("", Reader.GetVersion())
    End Sub

    <Theory>
    <InlineData(0, "0 1122334455", "1122334455")>
    <InlineData(1, "1 11223344", "44332211")>
    <InlineData(4, "4 0123456789ABCDEF 1A2B", "r0123456789ABCDEF")>
    <InlineData(5, "5 11223344", "11223344")>
    <InlineData(7, "7 55667788", "55667788")>
    <InlineData(3, "5 11223344", "- 1")>
    Public Sub SelectTagGivesTheTagId(ByVal TagType As Integer, ByVal Tag As String, ByVal Id As String)
        ' The stub answers the UID exactly as BTLF_TAG gives it, so the reversed id expected for
        ' type 1 comes from BTLF. In the last case the tag is type 5 but a type-3 select is sent,
        ' so the stub answers "- 1".
        Assert.Equal(Id, Open(Tag).SelectTag(TagType))
        ' Error answers such as "- 1" are three characters long, so only a real id counts as a
        ' selected tag.
        Assert.Equal(Id.Length > 3, Reader.IsTagSelect)
    End Sub

    <Fact>
    Public Sub SelectTagSetsHDXCRCAndNeedsAnOpenPort()
        Open("4 0123456789ABCDEF 1A2B").SelectTag(4)
        ' HDXCRC takes the CRC field from the stub's "+ r UID CRC" answer, here the third field of
        ' BTLF_TAG.
        Assert.Equal("1A2B", Reader.HDXCRC)
        Reader.Active = False
        Assert.Equal("- 99", Reader.SelectTag(4))
    End Sub

    <Fact>
    Public Sub WrittenBlockReadsBackAndBadWritesAreRefused()
        Open("3 11223344")
        ' Writing before SelectTag is refused; after the select the same write succeeds.
        Assert.Equal("- 1", Reader.WriteTagData(3, "2", "CAFEBABE"))
        Reader.SelectTag(3)
        Assert.Equal("+", Reader.WriteTagData(3, "2", "CAFEBABE"))
        Assert.Equal("CAFEBABE", Reader.ReadTagData(3, "2"))
        ' Four hex digits where a block needs eight give "- 3", and a write for tag type 0 gives
        ' "- 9".
        Assert.Equal("- 3", Reader.WriteTagData(3, "2", "CAFE"))
        Assert.Equal("- 9", Reader.WriteTagData(0, "2", "CAFEBABE"))
    End Sub

    <Fact>
    Public Sub HDXWriteSendsTheComputedCRC()
        Open("4 0000000000000001").SelectTag(4)
        ' The stub stores whatever CRC arrives with xmp and returns it on xmg, so "590F" is the
        ' CRC BTLF computed for this data.
        Assert.Equal("+", Reader.WriteTagData(4, "3", "0123456789ABCDEF"))
        ' Clearing HDXCRC first proves the value checked below comes from the read, not from the
        ' write.
        Reader.HDXCRC = ""
        Assert.Equal("0123456789ABCDEF", Reader.ReadTagData(4, "3"))
        Assert.Equal("590F", Reader.HDXCRC)
    End Sub

    <Fact>
    Public Sub ChangeHitag2PasswordLogsInWithTheOldOne()
        Open("5 11223344")
        ' "4D494B52" is the stub's preset block 1 for type 5, and kap logs in only when its
        ' argument matches block 1.
        Assert.Equal("+", Reader.ChangeHitag2Password("4D494B52", "12345678"))
        Assert.Equal("11223344", Reader.SelectTag(5))
        Assert.Equal("12345678", Reader.ReadTagData(5, "1"))
        ' Block 1 now holds the new password, so the old one no longer logs in.
        Assert.Equal("- 1", Reader.ChangeHitag2Password("4D494B52", "87654321"))
        Reader.Hitag2Password = "12345678"
        Reader.SelectTag(5)
        Assert.Equal("12345678", Reader.ReadTagData(5, "1"))
    End Sub

    <Fact>
    Public Sub ChangeTitanPasswordGuardsTheEMBlockLogin()
        Open("7 55667788")
        Assert.Equal("+", Reader.ChangeTitanPassword("00000000", "11111111"))
        ' The stub's tl compares against the changed password, so the default one in BTLF fails
        ' until TitanPassword is updated.
        Assert.Equal("- 1", Reader.SelectTag(7))
        Reader.TitanPassword = "11111111"
        Assert.Equal("55667788", Reader.SelectTag(7))
        Assert.Equal("- 1", Reader.ChangeTitanPassword("00000000", "22222222"))
    End Sub

    <Fact>
    Public Sub SendDataToReaderReturnsTheLineAndLogsTraffic()
        Dim Traffic As New List(Of String)
        AddHandler Open("").TLMData, Sub(Sender, Direction, Data) Traffic.Add(Direction & Data)
        Assert.Equal("LF reader stand-in V1.0", Reader.SendDataToReader("sv"))
        Assert.Equal({">sv", "<LF reader stand-in V1.0"}, Traffic)
        ' Two lines answering one send are reported one by one.
        Traffic.Clear()
        ' Two commands in one send give two answer lines, which the stub delivers together a few
        ' ms later; Pump waits until both are logged.
        Reader.SendDataToReader("sv" & vbCr & "@sv")
        Pump(1000, Function() Traffic.Count > 2)
        Assert.Equal({">sv" & vbCr & "@sv", "<LF reader stand-in V1.0", "<LF reader stand-in V1.0"}, Traffic)
    End Sub

    <Fact>
    Public Sub ASCIIAndHexConvert()
        Assert.Equal("4142", Create("").ASCIIToHex("AB"))
        ' The trailing "00" byte is dropped: "4142" gives "AB".
        Assert.Equal("AB", Reader.HexToASCII("414200"))
    End Sub

    <Fact>
    Public Sub PowerCheckDropsRTSAndTheNextCommandPowersUp()
        ' With PowerOnTime at 100 ms and PowerCheck on, RTS drops after the command; the stub's
        ' CTS follows RTS, so CTSInfo goes False.
        Open("").PowerOnTime = 100
        Reader.PowerCheck = True
        Reader.GetVersion()
        Pump(2000, Function() Not Reader.CTSInfo)
        Assert.False(Reader.CTSInfo)
        Assert.False(Reader.RTS)
        ' The next command powers the reader up again before it is sent.
        Assert.Equal("LF reader stand-in V1.0", Reader.GetVersion())
        Assert.True(Reader.CTSInfo)
    End Sub

    <Fact>
    Public Sub LowCTSRaisesReadyToShutDownOnlyWhenActive()
        Dim Downs As New List(Of Boolean)
        AddHandler Open("").ReadyToShutDown, Sub(Sender, ReaderDown) Downs.Add(ReaderDown)
        Reader.RTS = False
        ' Without ShutDownActive, low CTS raises nothing for 3.5 s.
        Pump(3500)
        Assert.Empty(Downs)
        Reader.ShutDownActive = True
        Reader.RTS = True
        ' The pause lets the stub's CtsChanged event, raised 5 ms later, be handled before RTS
        ' drops again.
        Pump(100)
        Reader.RTS = False
        Pump(5000, Function() Downs.Count > 0)
        Assert.Equal({True}, Downs)
        ' Closing the port while the shutdown delay runs raises nothing.
        Reader.RTS = True
        Pump(100)
        Reader.RTS = False
        Pump(100)
        ' The port is closed inside the shutdown delay, and the longer pump shows no second event
        ' follows.
        Reader.Active = False
        Pump(3500)
        Assert.Equal({True}, Downs)
    End Sub

    <Fact>
    Public Sub DisposeClosesThePortAndStopsTheTimers()
        Dim Downs As New List(Of Boolean)
        Dim Ready As Boolean
        AddHandler Open("").PortDown, Sub(Sender, IsDown) Downs.Add(IsDown)
        AddHandler Reader.ReadyToShutDown, Sub(Sender, ReaderDown) Ready = True
        Reader.PowerCheck = True
        Reader.ShutDownActive = True
        Reader.RTS = False
        Pump(100)
        ' Dispose comes while the power-check and shutdown timers are armed; afterwards the port
        ' is closed, PortDown has reported True and ReadyToShutDown never fires.
        Reader.Dispose()
        Assert.False(Reader.Active)
        Assert.Equal(True, Downs.Last())
        Pump(3500)
        Assert.False(Ready)
    End Sub

End Class
