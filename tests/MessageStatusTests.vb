Imports Msg = 批量节点设备工具.MessageStatus

Public Class MessageStatusTests
    ''' <summary>
    ''' Builds a message with zero timestamps; LEN follows the data length, so a frame without data
    ''' has LEN 0.
    ''' </summary>
    Private Shared Function Frame(ByVal id As UInteger, ByVal type As Msg.TPCANMessageType, Optional ByVal fd As Boolean = False, Optional ByVal fdType As Byte = 0, Optional ByVal data() As Byte = Nothing) As Msg
        Dim m As New Msg.TPCANMsg With {.ID = id, .MSGTYPE = type, .isCanFD = fd, .CanORCanfdType = fdType, .DATA = data, .LEN = If(data Is Nothing, 0, data.Length)}
        Return New Msg(m, New Msg.TPCANTimestamp, New Msg.TPCANTimestamp, 0, False)
    End Function

    ''' <summary>
    ''' With SymbolString "Event" the ID and data print as event captions instead of hex.
    ''' </summary>
    Private Shared Function EventOf(ByVal id As UInteger, ParamArray data() As Byte) As Msg
        Dim e = Frame(id, Msg.TPCANMessageType.PCAN_MESSAGE_STANDARD, data:=data)
        e.SymbolString = "Event"
        Return e
    End Function

    <Fact>
    Public Sub TypeAndFormatFollowMessageTypeForCanAndBitsForFd()
        Dim std = Frame(1, Msg.TPCANMessageType.PCAN_MESSAGE_STANDARD)
        Assert.Equal({"STANDARD", "DATA"}, {std.TypeString, std.FormatString})
        Dim extRtr = Frame(1, Msg.TPCANMessageType.PCAN_MESSAGE_EXTENDED_RTR)
        Assert.Equal({"EXTENDED", "RTR"}, {extRtr.TypeString, extRtr.FormatString})
        ' For FD frames the type and format come from fdType, not MSGTYPE: &HB gives EXTENDED and
        ' FD.BRS on a standard MSGTYPE, and 4 gives STANDARD on an extended one.
        Dim fdBrs = Frame(1, Msg.TPCANMessageType.PCAN_MESSAGE_STANDARD, True, &HB)
        Assert.Equal({"EXTENDED", "FD.BRS"}, {fdBrs.TypeString, fdBrs.FormatString})
        Assert.Equal("FD.RTR", Frame(1, 0, True, 5).FormatString)
        Assert.Equal({"STANDARD", "RTR"}, {Frame(1, Msg.TPCANMessageType.PCAN_MESSAGE_EXTENDED, True, 4).TypeString, Frame(1, 0, True, 4).FormatString})
        Assert.Equal("DATA", Frame(1, 0, True, 0).FormatString)
    End Sub

    <Fact>
    Public Sub IdWidthFollowsMessageTypeAndDataPrintsHexOrRemoteRequest()
        ' The ID pads to 3 hex digits for standard frames and 8 for extended ones. Each data byte
        ' prints as two hex digits and a space, and an RTR frame prints Remote Request instead.
        Assert.Equal("01A", Frame(&H1A, Msg.TPCANMessageType.PCAN_MESSAGE_STANDARD, True, 3).IdString)
        Assert.Equal("0000001A", Frame(&H1A, Msg.TPCANMessageType.PCAN_MESSAGE_EXTENDED).IdString)
        Assert.Equal("01 02 0A ", Frame(1, 0, data:={1, 2, &HA}).DataString)
        Assert.Equal("Remote Request", Frame(1, Msg.TPCANMessageType.PCAN_MESSAGE_RTR, data:={1}).DataString)
        ' Without the Event symbol, an ID in the event range prints as plain hex.
        Dim plain As New Msg(New Msg.TPCANMsg With {.ID = &H40001009UI, .LEN = 1, .DATA = {7}}, 3)
        Assert.Equal({"40001009", "07 "}, {plain.IdString, plain.DataString})
        ' The index pads to 8 digits, but a longer value prints whole.
        Assert.Equal({"00000042", "123456789"}, {New Msg(Nothing, 42).IndexString, New Msg(Nothing, 123456789).IndexString})
    End Sub

    <Fact>
    Public Sub EventCaptionsAndValuesInZhAndEnOthersHex()
        Try
            ' GUI is shared state read by the captions, so Finally restores zh for the other
            ' tests.
            GUI = "zh"
            Dim bus = EventOf(&H40001009UI, &H68)
            Assert.Equal({"总线错误", "接收过程错误-格式错误-CRC序列"}, {bus.IdString, bus.DataString})
            ' A code part with no caption ends in its value in hex, here 0x10.
            Assert.Equal("发送过程错误-其它错误-0x10", EventOf(&H40001009UI, &HD0).DataString)
            ' An event ID outside the table prints as 0x-prefixed hex.
            Assert.Equal("0x40001001", EventOf(&H40001001UI, 0).IdString)
            Assert.Equal({"仲裁错误", "被动错误", "主动错误", "发送错误", "CAN没初始化"}, {&H4000100AUI, &H4000100CUI, &H4000100DUI, &H40001011UI, &H40001012UI}.Select(Function(id) EventOf(id).IdString).ToArray())
            ' Data 0 gives identifier bit 1 and 13 gives extended-message bit 12; 40 lies beyond
            ' both and gives an empty string.
            Assert.Equal("仲裁在标识符的第 1 位丢失", EventOf(&H4000100AUI, 0).DataString)
            Assert.Equal("仲裁在扩展报文的第 12 位丢失", EventOf(&H4000100AUI, 13).DataString)
            Assert.Equal("", EventOf(&H4000100AUI, 40).DataString)
            ' The RX and TX counters come from data bytes 2 and 3: 0, 0, 5, 7 gives 5 and 7.
            Assert.Equal("RX错误计数=5,TX错误计数=7", EventOf(&H4000100CUI, 0, 0, 5, 7).DataString)
            Assert.Equal("0xAB", EventOf(&H40001011UI, &HAB).DataString)
            GUI = "en"
            bus = EventOf(&H40001009UI, &H68)
            Assert.Equal({"Bus Error", "Recv Error-Format Error-CRC Sequence"}, {bus.IdString, bus.DataString})
            Assert.Equal("loss of arbitration in extended message at 12 bit", EventOf(&H4000100AUI, 13).DataString)
            Assert.Equal("RX Error Counter=1,TX Error Counter=2", EventOf(&H4000100DUI, 0, 0, 1, 2).DataString)
            GUI = "de"
            ' Any other language leaves the ID in hex and the data empty.
            Assert.Equal({"0x40001009", ""}, {EventOf(&H40001009UI, &H68).IdString, EventOf(&H40001009UI, &H68).DataString})
        Finally
            GUI = "zh"
        End Try
    End Sub

    <Fact>
    Public Sub TimeShowsIntervalOrClockAndShowingPeriodMarksOnlyAChange()
        Dim ts As New Msg.TPCANTimestamp With {.millis = 12345, .micros = 7}
        Dim m As New Msg(New Msg.TPCANMsg, ts, New Msg.TPCANTimestamp With {.millis = 1500, .micros = 3}, 0, True)
        ' In interval mode the first timestamp prints as seconds, milliseconds and microseconds:
        ' 12345 ms and 7 µs give 012.345.007.
        Assert.Equal("012.345.007", m.TimeString)
        gStartTime = New Date(2026, 1, 1, 10, 0, 0)
        m.MarkedAsUpdated = False
        m.ShowingPeriod = True
        ' Setting ShowingPeriod to the value it already holds leaves MarkedAsUpdated alone; only a
        ' real change sets it.
        Assert.False(m.MarkedAsUpdated)
        m.ShowingPeriod = False
        Assert.True(m.MarkedAsUpdated)
        ' In clock mode the second timestamp is added to gStartTime: 1500 ms and 3 µs give
        ' 10:00:01 followed by .500.003.
        Assert.Equal(New Date(2026, 1, 1, 10, 0, 1).ToLongTimeString & ".500.003", m.TimeString)
        ' Each Update, with or without timestamps, counts one more frame.
        m.Update(New Msg.TPCANMsg)
        Assert.Equal(1UL, m.Count)
        m.Update(New Msg.TPCANMsg, ts, ts, True)
        Assert.Equal(2UL, m.Count)
    End Sub
End Class
