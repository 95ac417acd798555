''' <summary>
''' Checks Form1's outgoing queue without a bus. ReadPara, RequestPara and SendBtn each append one
''' extended frame to gSendMsgBuf and advance gSendMsgBufHead, and ReadSendMsg later drains that
''' queue in batches; the native event structs' sizes are pinned too.
''' </summary>
Public Class FrameTests
    Private Const MotorId As UInteger = 536872384

    <Fact>
    Public Sub ReadRequestAndButtonFramesCarryTheirByteLayouts()
        Using f As New Form1
            f.ReadPara(3, &H1234)
            ' The value keeps only its low 32 bits and is sent big-endian after the index and
            ' address, so &H112345678 yields 12 34 56 78.
            f.RequestPara(5, &HABCD, &H112345678UL)
            f.SendBtn(7, 200)
            Dim expected = {New Byte() {1, 3, &H12, &H34}, New Byte() {0, 5, &HAB, &HCD, &H12, &H34, &H56, &H78}, New Byte() {7, 7, 0, 200}}
            Assert.Equal(3UI, f.gSendMsgBufHead)
            For i = 0 To 2
                Dim m = f.gSendMsgBuf(i)
                Assert.Equal(MotorId, m.ID)
                Assert.Equal(MessageStatus.TPCANMessageType.PCAN_MESSAGE_EXTENDED, m.MSGTYPE)
                Assert.Equal(expected(i), m.DATA.Take(m.LEN).ToArray())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EventMessageHasTheNativeSixteenBytes()
        Assert.Equal(8, Marshal.SizeOf(GetType(ECan.EvData)))
        Assert.Equal(16, Marshal.SizeOf(GetType(ECan.EVMSG)))
    End Sub

    <Fact>
    Public Sub ReadSendMsgHandsOnAtMost15FramesACall()
        Using f As New Form1
            For i = 1 To 20
                f.ReadPara(i, &H71)
            Next
            Dim mMsg(20) As ECan.CMSG
            Dim sMsg(20) As MessageStatus.TPCANMsg
            Assert.Equal(15UI, f.ReadSendMsg(mMsg, sMsg))
            ' The 15th frame's second data byte is the index given to ReadPara, so frames leave in
            ' queue order; the next call hands on the remaining 5.
            Assert.Equal({MotorId, 4UI, 15UI}, {mMsg(14).ID, CUInt(mMsg(14).Len), CUInt(mMsg(14).Data(1))})
            Assert.Equal(5UI, f.ReadSendMsg(mMsg, sMsg))
            Assert.Equal(20, CInt(mMsg(4).Data(1)))
            Assert.Equal(0, CInt(f.ReadSendMsg(mMsg, sMsg)))
        End Using
    End Sub
End Class
