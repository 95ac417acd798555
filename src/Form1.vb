' Drives a CAN adapter through the ECan driver and, from this window, finds devices on the bus and
' sets their node numbers, baud index or marks. Two ring buffers sit between the window and the
' bus. Send_Msg queues outgoing frames, a 1 ms winmm timer calling TimerProc moves frames between
' the rings and the adapter on its own thread, and RecTimer_Tick drains the received ones. After
' bt_StartCAN_Click opens the port, a 5 ms timer runs Scan, and its finish sets mscan.
' ControlTimer_Tick then starts LSSReadTimer, whose state machine in sLSSCanMode searches
' serial-number ranges and advances on replies parsed in RecTimer_Tick. The setting buttons work
' the same way through LssTimer and Lssmode.
Imports System.Runtime.InteropServices
Imports System.Xml
Partial Public Class Form1
    ''' <summary>
    ''' Flag values for timeSetEvent. Only TIME_PERIODIC plus TIME_CALLBACK_FUNCTION (sum 1) is used
    ''' below, giving a repeating timer that calls a function.
    ''' </summary>
    Private Const TIME_ONESHOT As Integer = 0 '  timer event is single event
    Private Const TIME_PERIODIC As Integer = 1 '  timer event is periodic 
    Private Const TIME_CALLBACK_FUNCTION As Integer = &H0 '  callback is function
    Private Const TIME_CALLBACK_EVENT_SET As Integer = 10 '  callback is event - use SetEvent
    Private Const TIME_CALLBACK_EVENT_PULSE As Integer = 20 '  callback is event - use PulseEvent
    ''' <summary>
    ''' Signature of the winmm timer callback. TimerProc and Scan are both bound to it.
    ''' </summary>
    Private Delegate Sub TimerProcDelegate(ByVal uID As UInt32, ByVal uMsg As UInt32, ByVal dwUser As UInt32, ByVal dw1 As UInt32, ByVal dw2 As UInt32)

    ''' <summary>
    ''' winmm entry points: timeSetEvent returns a timer ID, and timeKillEvent later cancels the
    ''' timer with that ID.
    ''' </summary>
    Private Declare Function timeSetEvent Lib "winmm.dll" (ByVal uDelay As UInt32, ByVal uResolution As UInt32, ByVal lpFunction As TimerProcDelegate, ByVal dwUser As UInt32, ByVal uFlags As UInt32) As UInt32
    Declare Function timeKillEvent Lib "winmm.dll" (ByVal uID As UInt32) As UInt32


    ''' <summary>
    ''' ID of the 5 ms scan timer created in bt_StartCAN_Click. Scan kills this timer itself when it
    ''' is done.
    ''' </summary>
    Private Timescan As UInt32
    ''' <summary>
    ''' ID of the 1 ms pump timer created in Form1_Load and killed in Form1_FormClosed.
    ''' </summary>
    Private TimeID As UInt32
    Public TimeWave As UInt32
    ''' <summary>
    ''' The delegates are kept in fields so they stay alive as long as the form. winmm holds only a
    ''' native pointer, and a collected delegate would leave the timer calling into freed code.
    ''' </summary>
    Private _TimerProc As TimerProcDelegate = AddressOf TimerProc
    ''' <summary>
    ''' A lambda adapts the parameterless Scan to the five-argument callback signature.
    ''' </summary>
    Private _Scan As TimerProcDelegate = Sub() Scan()
    ''' <summary>
    ''' True only while a port is open. Both timer callbacks check it, and Scan stops its own timer
    ''' when it is False.
    ''' </summary>
    Private mOpenUsbcanOK As Boolean = False
    ''' <summary>
    ''' Set by Scan once its parameter sweep is over. ControlTimer_Tick waits for it before starting
    ''' the LSS search.
    ''' </summary>
    Private mscan As Boolean
    '记录接收的can数据
    Public Structure CanMsg
        ''' <summary>
        ''' rtr is &amp;HFF for a remote frame and 0 otherwise. len keeps only the data length,
        ''' because CanRec strips the remote bit.
        ''' </summary>
        Public rtr As Byte
        Public id As UInt32
        Public len As Byte
        ''' <summary>
        ''' CanRec allocates this as 8 bytes for every frame, whatever its length.
        ''' </summary>
        Public dat() As Byte
    End Structure
    ''' <summary>
    ''' Receive ring size, equal to the send ring's. It is declared before RecCanMsgBuf because
    ''' field initializers run in order and the array bound is read from it.
    ''' </summary>
    Dim REC_CAN_MSG = SEND_MSG_BUF_MAX
    '定义接收数据数组
    Dim RecCanMsgBuf(REC_CAN_MSG) As CanMsg
    ''' <summary>
    ''' Write index of the receive ring, advanced by CanRec on the timer thread. RecData advances
    ''' RecCanMsgTail on the UI thread, and the two being equal means the ring is empty.
    ''' </summary>
    Dim RecCanMsgHead As UInt32
    Dim RecCanMsgTail As UInt32

    Public Const SEND_MSG_BUF_MAX As Integer = 50000  '发送队列缓冲区长度
    ''' <summary>
    ''' Send ring of 50001 slots. Indexes wrap at SEND_MSG_BUF_MAX, so slot 50000 is never written.
    ''' Send_Msg advances the head, ReadSendMsg advances the tail, and head equal to tail means
    ''' empty.
    ''' </summary>
    Public gSendMsgBuf(SEND_MSG_BUF_MAX) As MessageStatus.TPCANMsg
    Public gSendMsgBufHead As UInt32 = 0
    Public gSendMsgBufTail As UInt32 = 0
    ''' <summary>
    ''' Busy flag that Send_Msg sets while writing a slot. A second caller spins until the first has
    ''' filled the frame and moved the head.
    ''' </summary>
    Public gSendMsgBufHead_Lock As Boolean = False

    '局部变量
    Private ind As Short
    ''' <summary>
    ''' Starts at 200, but bt_StartCAN_Click sets it to 1 before the scan timer runs. Scan uses it
    ''' both as the device number and as a tick count.
    ''' </summary>
    Private mscancnt As Short = 200               '扫描次数计数
    ''' <summary>
    ''' Driver baud code from baudin. checkbaud uses it first, and InitCan uses it again afterwards.
    ''' </summary>
    Private mbaud As Short                    '波特率
    ''' <summary>
    ''' Cleared when a port opens, so ControlTimer_Tick resets the LSS state once per opening.
    ''' </summary>
    Private enLSS As Boolean

    '定义lss相关变量
    Private mNodeId As Short
    ''' <summary>
    ''' True while the LSS search in LSSReadTimer_Tick is meant to run.
    ''' </summary>
    Private mLSSScan As Boolean
    ''' <summary>
    ''' State of the search and node-number read-back. LSSReadTimer_Tick acts on states 0-5, 7 and
    ''' 9-11. RecTimer_Tick moves state 1, 6 and 8 on replies.
    ''' </summary>
    Private sLSSCanMode As Byte             '发送锁定方式
    ''' <summary>
    ''' Number of DevList rows that received a node number from a &amp;H5E reply. The rows shown in
    ''' LstDev come from these.
    ''' </summary>
    Private mDevLenght As Short             '设备数量
    ''' <summary>
    ''' Devices found by serial number so far. They occupy DevList(0) to DevList(mLSScnt - 1).
    ''' </summary>
    Private mLSScnt As Short
    ''' <summary>
    ''' How many found devices have been selected so far during the node-number read-back.
    ''' </summary>
    Private aLSScnt As Short
    Dim WithEvents Bte As New MyButtonTest
    Dim WithEvents Bte1 As New MyButtonTest1
    ''' <summary>
    ''' Highest index accepted by AddCB and AddBtn. Form1_Load gives the control arrays Controls_NUM
    ''' + 1 slots.
    ''' </summary>
    Dim Controls_NUM = 40
    Dim CBType() As ComboBox
    Dim Btnset() As MyButtonTest
    Dim Btnmark() As MyButtonTest1
    ''' <summary>
    ''' 21 device-type templates from Settings.xml. Each holds four-byte vendor, product and
    ''' revision values, low byte first.
    ''' </summary>
    Dim aDevMess(20) As DevMess
    ''' <summary>
    ''' Number of Product_Code entries read. It is also the number of type rows in cb_DevType before
    ''' ALL.
    ''' </summary>
    Dim aDevCount As Short
    ''' <summary>
    ''' Index into aDevMess of the type being searched.
    ''' </summary>
    Dim adev As Short
    ''' <summary>
    ''' Next aDevMess slot for Product_Code (mpro) and for Revision_Number (mrev). Types pair up by
    ''' their order of appearance in the file.
    ''' </summary>
    Dim mpro As Short
    Dim mrev As Short
    ''' <summary>
    ''' Pending serial-number ranges for the search. Item 0 is the range currently being queried.
    ''' </summary>
    Public LSSlist As New List(Of mLSS)
    ''' <summary>
    ''' True when ALL is selected, so the search walks types 0 to 7 in turn.
    ''' </summary>
    Dim mlssall As Boolean
    ''' <summary>
    ''' Arms ControlTimer_Tick to start LSSReadTimer once.
    ''' </summary>
    Dim menLSS As Boolean
    ''' <summary>
    ''' Row of LstDev that LssTimer_Tick is configuring.
    ''' </summary>
    Dim Lssnum As Short
    ''' <summary>
    ''' Step of LssTimer_Tick's per-device sequence. RecTimer_Tick advances it on replies received
    ''' during steps 1, 3 and 5.
    ''' </summary>
    Dim Lssmode As Short
    ''' <summary>
    ''' Counts ticks spent waiting for the selection reply. Reaching 5 ends the run as a timeout.
    ''' </summary>
    Dim LssT As Short
    ''' <summary>
    ''' True for runs started by a mark button, so LssTimer_Tick skips the final success box.
    ''' </summary>
    Dim mmark As Boolean

    ''' <summary>
    ''' An inclusive range of serial numbers, min to max, still to be searched.
    ''' </summary>
    Public Structure mLSS
        Public max As UInt64
        Public min As UInt64
    End Structure

    ''' <summary>
    ''' Called every 5 ms by the winmm timer. Until the count reaches 130, each tick increments
    ''' mscancnt and sends a read of parameter &amp;H71 to that device number, so numbers 2 to 130
    ''' are each polled once. The next 20 ticks (about 100 ms) send nothing, leaving time for
    ''' replies. At 150 it sets mscan and kills its own timer. If the port has closed, it only kills
    ''' the timer.
    ''' </summary>
    Public Sub Scan()   '定时扫描CAN口
        If mOpenUsbcanOK Then
            '波特率扫描
            If mscancnt < 130 Then
                If mOpenUsbcanOK Then
                    mscancnt = mscancnt + 1
                    ReadPara(mscancnt, &H71)
                End If
            Else
                If mscancnt < 150 Then   '扫完波特率继续再扫
                    mscancnt = mscancnt + 1
                Else
                    mscan = True
                    timeKillEvent(Timescan)
                End If
            End If
        Else
            '非can模块关闭定时器
            timeKillEvent(Timescan)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the winmm thread every 1 ms for the form's lifetime. While a port is open, it
    ''' flushes the send ring to channel 1 and pulls received frames into the receive ring.
    ''' </summary>
    Private Sub TimerProc(ByVal uID As UInt32, ByVal uMsg As UInt32, ByVal dwUser As UInt32, ByVal dw1 As UInt32, ByVal dw2 As UInt32)
        If mOpenUsbcanOK Then
            SendMessages(0)
            ReadMessages(0)
        End If
    End Sub
    ''' <summary>
    ''' Copies len bytes of dat into a fresh 8-byte buffer and queues it. Callers may pass arrays of
    ''' any size as long as they hold len bytes, and len must not exceed 8.
    ''' </summary>
    Public Sub SendData(ByVal id As UInt32, ByVal rtr As Byte, ByVal len As Byte, ByVal dat() As Byte)
        Dim i As Integer
        Dim msg(7) As Byte
        For i = 0 To len - 1
            msg(i) = dat(i)
        Next
        Send_Msg(id, rtr, len, msg)
    End Sub
    ''' <summary>
    ''' Writes one extended-ID frame into the send ring under gSendMsgBufHead_Lock. A remote request
    ''' is marked by OR-ing &amp;H10 into LEN: for example, len 4 becomes &amp;H14, the same bit
    ''' CanRec strips on receive. The head moves only after the data is filled, so ReadSendMsg never
    ''' sees a half-written slot.
    ''' </summary>
    Public Sub Send_Msg(ByVal id As UInt32, ByVal rtr As Byte, ByVal len As Byte, ByVal dat() As Byte)  '向发送队列中填入一帧数据
        Dim i As Integer
        Do While (gSendMsgBufHead_Lock = True)  '等待闭锁
            System.Threading.Thread.Sleep(1)
        Loop
        gSendMsgBufHead_Lock = True
        gSendMsgBuf(gSendMsgBufHead).ID = id  'CAN的ID
        gSendMsgBuf(gSendMsgBufHead).LEN = len   'LEN作为数据长度
        gSendMsgBuf(gSendMsgBufHead).MSGTYPE = MessageStatus.TPCANMessageType.PCAN_MESSAGE_EXTENDED
        gSendMsgBuf(gSendMsgBufHead).isCanFD = 0
        If (1 = rtr) Then  '如果是请求帧，则补充消息类型
            gSendMsgBuf(gSendMsgBufHead).LEN = gSendMsgBuf(gSendMsgBufHead).LEN Or &H10   '是个请求帧
        End If
        ' DATA gets a new 65-byte array for each frame, and only the first len bytes are filled.
        ReDim gSendMsgBuf(gSendMsgBufHead).DATA(64)

        For i = 0 To len - 1
            gSendMsgBuf(gSendMsgBufHead).DATA(i) = dat(i)
        Next


        ' Moving the head past the slot is what makes ReadSendMsg see the frame. The head wraps to
        ' 0 at SEND_MSG_BUF_MAX.
        gSendMsgBufHead += 1
        If (gSendMsgBufHead >= SEND_MSG_BUF_MAX) Then
            gSendMsgBufHead = 0
        End If
        gSendMsgBufHead_Lock = False

    End Sub
    ''' <summary>
    ''' Takes up to 15 queued frames and sends them one at a time through CanSend on adapter index,
    ''' channel mCh + 1.
    ''' </summary>
    Private Sub SendMessages(ByVal mCh As Byte) '从发送队列中发送数据
        Dim msgmini(20) As ECan.CMSG
        Dim msgmini1(1) As ECan.CMSG
        Dim smsg(20) As MessageStatus.TPCANMsg

        Dim res As UInt32
        Dim i As Integer
        res = ReadSendMsg(msgmini, smsg) '从发送队列中获得数据
        If res > 0 Then
            For i = 0 To res - 1
                msgmini1(0) = msgmini(i)
                ECan.ECANDll.CanSend(index, (mCh + 1), msgmini1, 1)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies frames from the tail of the send ring into both arrays, at most 15 per call (i runs 0
    ''' to 14). It returns the count boxed in Object, or 0 when the ring is empty. Example: with 20
    ''' frames queued it returns 15 and leaves 5 for the next 1 ms tick. Both arrays must hold at
    ''' least 15 entries.
    ''' </summary>
    Public Function ReadSendMsg(ByRef mMsg() As ECan.CMSG, ByRef sMsg() As MessageStatus.TPCANMsg) As Object   '从发送缓冲区中读取数据
        Dim bResult As Object
        Dim i As Integer
        Dim sLen As UInt32
        If gSendMsgBufHead = gSendMsgBufTail Then
            bResult = 0     '队列为空
        Else
            i = 0
            Do
                sMsg(i) = gSendMsgBuf(gSendMsgBufTail)          '复制出来

                ' Data shares the slot's DATA array. Send_Msg gives the slot a new array before
                ' reusing it, so this array is not overwritten.
                mMsg(i).Data = gSendMsgBuf(gSendMsgBufTail).DATA
                mMsg(i).ID = gSendMsgBuf(gSendMsgBufTail).ID
                ' LEN carries the remote bit &H10 along with the length, as Send_Msg set it.
                mMsg(i).Len = gSendMsgBuf(gSendMsgBufTail).LEN
                mMsg(i).Timestamp = gSendMsgBuf(gSendMsgBufTail).Timestamp
                gSendMsgBufTail += 1
                If gSendMsgBufTail >= SEND_MSG_BUF_MAX Then
                    gSendMsgBufTail = 0
                End If
                sLen = i + 1
                If (gSendMsgBufHead = gSendMsgBufTail) Then     '队列已经空了，
                    Exit Do
                End If
                i = i + 1
            Loop While (i <= 14)
            bResult = sLen
        End If
        ReadSendMsg = bResult
    End Function
    ''' <summary>
    ''' Builds a 4-byte read request: command 1, device number, then para's high and low byte. For
    ''' para &amp;H71 the bytes are 01, device, 00, 71. The request is queued to the fixed extended
    ''' ID 536872384.
    ''' </summary>
    Public Sub ReadPara(ByVal device As Byte, ByVal para As UInt32)  '读取参数
        Dim msg(4) As Byte
        msg(0) = 1                          '命令字
        msg(1) = device                     '电机号
        ' \ binds tighter than Mod, so this is (para \ 256) Mod 256, the high byte.
        msg(2) = para \ &H100 Mod &H100     '通过ID把参数分开
        msg(3) = para Mod 256
        SendData(536872384, 0, 4, msg)     '数据缓冲区内容，目标ID
    End Sub
    ''' <summary>
    ''' Command 7 with val in the last byte. val must be 0 to 255, or the byte assignment overflows.
    ''' </summary>
    Public Sub SendBtn(ByVal device As Byte, ByVal val As UInt16)    '连续运行
        Dim msg(4) As Byte
        msg(0) = 7                          '命令字
        msg(1) = device                     '电机号
        msg(2) = 0
        msg(3) = val
        SendData(536872384, 0, 4, msg)     '数据缓冲区内容，目标ID
    End Sub

    ''' <summary>
    ''' Write request: command 0, device, para as two bytes high first, then the low 32 bits of val
    ''' high first. Example: para &amp;H12 and val &amp;H01020304 give 00 dev 00 12 01 02 03 04. Mod
    ''' drops any higher bits of val.
    ''' </summary>
    Public Sub RequestPara(ByVal device As Byte, ByVal para As UInt16, ByVal val As UInt64)  '设置参数
        Dim msg(7) As Byte
        msg(0) = 0                          '命令字
        msg(1) = device                     '电机号
        msg(2) = para \ (&H100) Mod &H100   '通过ID把参数分开
        msg(3) = para Mod 256
        msg(4) = val \ &H100 \ &H100 \ &H100 Mod &H100
        msg(5) = val \ &H100 \ &H100 Mod &H100
        msg(6) = val \ &H100 Mod &H100
        msg(7) = val Mod 256
        SendData(536872384, 0, 8, msg)                  '数据缓冲区内容，目标ID
    End Sub

#Region "窗口"

    ''' <summary>
    ''' Called from ReadMessages on the timer thread. Len carries the data length in its low 4 bits
    ''' and the remote flag in &amp;H10, so Len &amp;H18 stores len 8 with rtr &amp;HFF. Data is
    ''' copied only up to len, and the head wraps at REC_CAN_MSG. RecTimer_Tick reads these frames
    ''' through RecData.
    ''' </summary>
    Public Sub CanRec(ByVal Len As Integer, ByVal ID As UInt32, ByVal dat() As Byte) '把接收到的数据存入接收队列
        Dim i As Integer
        RecCanMsgBuf(RecCanMsgHead).id = ID
        RecCanMsgBuf(RecCanMsgHead).len = Len And &HF         '代表长度
        If (Len And &H10) Then          '代表是远程帧
            RecCanMsgBuf(RecCanMsgHead).rtr = &HFF
        Else
            RecCanMsgBuf(RecCanMsgHead).rtr = 0
        End If
        ' Each slot gets a new 8-byte array, so an array handed out earlier by RecData keeps its
        ' contents.
        ReDim RecCanMsgBuf(RecCanMsgHead).dat(7)
        If (RecCanMsgBuf(RecCanMsgHead).len > 0) Then       '代表不是请求帧，可以复制出数据
            For i = 0 To RecCanMsgBuf(RecCanMsgHead).len - 1
                RecCanMsgBuf(RecCanMsgHead).dat(i) = dat(i)
            Next
        End If

        RecCanMsgHead += 1
        If (RecCanMsgHead >= REC_CAN_MSG) Then
            RecCanMsgHead = 0
        End If
    End Sub

    ''' <summary>
    ''' Dequeues one frame from the tail. It returns 1 and fills the ByRef outputs, or returns 0 and
    ''' leaves them untouched when head equals tail. dat receives the slot's own array reference,
    ''' not a copy.
    ''' </summary>
    Public Function RecData(ByRef id As UInt32, ByRef len As Byte, ByRef dat() As Byte) As Short  '从接收队列中读取数据
        If (RecCanMsgHead = RecCanMsgTail) Then
            RecData = 0
            Exit Function
        End If

        id = RecCanMsgBuf(RecCanMsgTail).id
        len = RecCanMsgBuf(RecCanMsgTail).len
        dat = RecCanMsgBuf(RecCanMsgTail).dat
        RecCanMsgTail += 1
        If (RecCanMsgTail >= REC_CAN_MSG) Then
            RecCanMsgTail = 0
        End If
        RecData = 1
    End Function
    ''' <summary>
    ''' Polls the driver one frame at a time, resetting fres to 1 as the requested count before each
    ''' call, and pushes each frame into the receive ring. It stops when the driver reports an error
    ''' or no frame, or after 1000 frames in one call.
    ''' </summary>
    Public Sub ReadMessages(ByVal mCh As Byte) '从pcan设备中读取数据
        Dim m_can As New ECan.CMSG_T
        Dim fres As UInt32 = 1
        Dim n As Integer = 0
        Dim m_Overlapped As New Threading.Overlapped
        Do
            fres = 1

            If ECan.ECANDll.CanReadT(index, (mCh + 1), m_can, fres, m_Overlapped) = ECan.ECANStatus.PCAN_ERROR_OK And fres > 0 Then
                CanRec(m_can.Len, m_can.ID, m_can.Data)


            Else
                Exit Do     '队列已空，退出
            End If
            n = n + 1
        Loop While (n < 1000) '是否有数据量控制
    End Sub
    ''' <summary>
    ''' Maps between the baud combo index and the driver's baud code. With dir False, indexes 0-7
    ''' become codes 0, 1, 3, 5, 7, 8, 10, 12; with dir True, those codes map back to 0-7. Example:
    ''' index 3 gives 5. Any other input leaves the Byte default of 0.
    ''' </summary>
    Public Function baudin(ByVal mbaud As Byte, ByVal dir As Boolean) As Byte
        If dir = True Then
            Select Case mbaud
                Case 0
                    baudin = 0
                Case 1
                    baudin = 1
                Case 3
                    baudin = 2
                Case 5
                    baudin = 3
                Case 7
                    baudin = 4
                Case 8
                    baudin = 5
                Case 10
                    baudin = 6
                Case 12
                    baudin = 7
            End Select
        Else
            Select Case mbaud
                Case 0
                    baudin = 0
                Case 1
                    baudin = 1

                Case 2
                    baudin = 3
                Case 3
                    baudin = 5
                Case 4
                    baudin = 7
                Case 5
                    baudin = 8
                Case 6
                    baudin = 10
                Case 7
                    baudin = 12
            End Select
        End If

    End Function
    ''' <summary>
    ''' Prepares channel 1 with three CanIoCtl calls and sets baud code mbaud, reporting failures in
    ''' a message box but carrying on. It then tries up to 11 times to send a one-byte frame with ID
    ''' &amp;H7FF. It returns True on the first send the driver accepts, or False if all attempts
    ''' fail.
    ''' </summary>
    Public Function checkbaud(ByVal mbaud As Short) As Boolean    '打开设备
        Dim res As UInt32
        Dim a As Short
        Dim ldat As UInt64
        Dim haddr As Integer
        Dim laddr As Integer
        haddr = 0
        laddr = 33
        ' Packs laddr into the upper 32 bits and haddr into the lower: 33 * 2^32 + 0 =
        ' &H2100000000.
        ldat = CType(haddr, UInt32) + CType(laddr, UInt32) * &H100000000
        res = ECan.ECANDll.CanIoCtl(index, 1, &H4000000C, ldat)

        If (res <> ECan.ECANStatus.PCAN_ERROR_OK) Then
            If GUI = "zh" Then
                MsgBox("工作模式配置错误！")
            Else
                MsgBox("Working Mode Configuration Error!")
            End If

        End If
        Threading.Thread.Sleep(10)

        ' This call and the next differ only in bit 32 of the value: 231 versus &H1000000E7.
        res = ECan.ECANDll.CanIoCtl(index, 1, &H4000001C Or &H40000000, 231)  '&H40000000(读取),&H80000000(设置)

        If (res <> ECan.ECANStatus.PCAN_ERROR_OK) Then
            If GUI = "zh" Then
                MsgBox("工作模式配置错误！")
            Else
                MsgBox("Working Mode Configuration Error!")
            End If


        End If
        Threading.Thread.Sleep(10)

        res = ECan.ECANDll.CanIoCtl(index, 1, &H4000001C Or &H40000000, &H1000000E7)  '&H40000000(读取),&H80000000(设置)

        If (res <> ECan.ECANStatus.PCAN_ERROR_OK) Then
            If GUI = "zh" Then
                MsgBox("工作模式配置错误！")
            Else
                MsgBox("Working Mode Configuration Error!")
            End If


        End If
        Threading.Thread.Sleep(10)
        ' Only PCAN_ERROR_XMTFULL is treated as a failure here; other results pass.
        If ECan.ECANDll.CanSetBaudrate(index, 1, mbaud) = ECan.ECANStatus.PCAN_ERROR_XMTFULL Then  '配置比特率
            If GUI = "zh" Then
                MsgBox("设备识别错误！")
            Else
                MsgBox("Device Identification Error!")
            End If
        End If
        Threading.Thread.Sleep(50)
        Dim msgmini(1) As ECan.CMSG
        Dim c As UInt32 = 1
        msgmini(0).ID = &H7FF     '验证节点区分

        msgmini(0).Len = 1
        ReDim msgmini(0).Data(8)
        msgmini(0).Data(0) = 1
        For a = 0 To 10
            If ECan.ECANDll.CanSend(index, 1, msgmini, c) = ECan.ECANStatus.PCAN_ERROR_OK Then
                checkbaud = True
                Exit Function
            End If
            '如果没有扫描到设备，还需要发送指令验证波特率该设备是否存在
        Next
        checkbaud = False
    End Function
    ''' <summary>
    ''' With enable True, it opens the first of adapter indexes 0 to 5 that CanOpen accepts, keeping
    ''' index 6 as the marker for none open. It then runs the USB init control, checks the selected
    ''' baud with checkbaud, and lets InitCan finish the setup. Each failure shows a message and
    ''' returns False. With enable False, it clears mOpenUsbcanOK and closes the adapter unless
    ''' index is 6.
    ''' </summary>
    Public Function startcan(ByVal enable As Boolean) As Boolean    '打开设备
        Dim res As UInt32
        Dim i As Short
        Dim com As UInt32
        If enable = True Then
            mOpenUsbcanOK = False
            index = 6
            ' Clearing LstDev's controls also removes the combo boxes and buttons that
            ' LSSReadTimer_Tick placed in it.
            LstDev.Items.Clear()
            LstDev.Height = 324
            LstDev.Controls.Clear()
            For i = 0 To 5
                If ECan.ECANDll.CanOpen(i, 3, 1000, 1000, 100, 100, com) = ECan.ECANStatus.PCAN_ERROR_OK Then
                    index = i
                    Exit For
                End If
            Next
            If index = 6 Then
                If GUI = "zh" Then
                    MsgBox("打开设备失败!")
                Else
                    MsgBox("Failed To Open Device!")
                End If

                startcan = False

                Exit Function
            End If
            Threading.Thread.Sleep(10)
            res = ECan.ECANDll.CanIoCtl(index, 1, &H40000086, 0)  'USB_Init
            If (res <> ECan.ECANStatus.PCAN_ERROR_OK) Then
                If GUI = "zh" Then
                    MsgBox("USB初始化错误!")
                Else
                    MsgBox("USB Init Error!")
                End If
                startcan = False
                Exit Function
            End If
            Threading.Thread.Sleep(10)
            '波特率选择
            If cmbBauteData.SelectedIndex < 8 Then
                ' For combo indexes 8 and up this step is skipped, and mbaud keeps its previous
                ' value. The literal 0 converts to False, so this maps the combo index to a driver
                ' code.
                mbaud = baudin(cmbBauteData.SelectedIndex, 0)
                If checkbaud(mbaud) = False Then
                    If GUI = "zh" Then
                        MsgBox("扫描设备失败！")
                    Else
                        MsgBox("Scanning Device Failed!")
                    End If
                    startcan = False
                    Exit Function
                End If
            End If
            startcan = InitCan(enable)
        Else
            mOpenUsbcanOK = False
            If index = 6 Then
                startcan = True
                Exit Function
            End If
            If ECan.ECANDll.CanClose(index) <> ECan.ECANStatus.PCAN_ERROR_OK Then
                startcan = True
            Else
                startcan = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets the working mode and baud for channel 1. It uses the same control codes as checkbaud
    ''' with different values (4 + 48 * 2^32, then 3), then calls CanSetBaudrate with mbaud. Unlike
    ''' checkbaud, it stops at the first failing step and returns False.
    ''' </summary>
    Public Function InitCan(ByVal enable As Boolean) As Boolean  '比特率设置
        Dim res As UInt32
        Dim ldat As UInt64
        Dim haddr As Integer
        Dim laddr As Integer
        haddr = 4
        laddr = 48
        ldat = CType(haddr, UInt32) + CType(laddr, UInt32) * &H100000000
        res = ECan.ECANDll.CanIoCtl(index, 1, &H4000000C, ldat)
        If (res <> ECan.ECANStatus.PCAN_ERROR_OK) Then
            If GUI = "zh" Then
                MsgBox("工作模式配置错误！")
            Else
                MsgBox("Working Mode Configuration Error!")
            End If
            InitCan = False
            Exit Function
        End If

        Threading.Thread.Sleep(10)

        res = ECan.ECANDll.CanIoCtl(index, 1, &H4000001C Or &H40000000, 3)  '&H40000000(读取),&H80000000(设置)

        If (res <> ECan.ECANStatus.PCAN_ERROR_OK) Then
            If GUI = "zh" Then
                MsgBox("工作模式配置错误！")
            Else
                MsgBox("Working Mode Configuration Error!")
            End If

            InitCan = False
            Exit Function
        End If
        Threading.Thread.Sleep(10)

        If ECan.ECANDll.CanSetBaudrate(index, 1, mbaud) = ECan.ECANStatus.PCAN_ERROR_XMTFULL Then '配置比特率
            If GUI = "zh" Then
                MsgBox("设置波特率错误！")
            Else
                MsgBox("Error Setting Baud!")
            End If

            InitCan = False
            Exit Function
        End If
        InitCan = True
    End Function

    ''' <summary>
    ''' Fills cb_DevType with one label per aDevMess entry, built from product_code bytes 2, 1, 0
    ''' and revision_number bytes 3 to 0 as characters, highest byte first. Example: Product_Code
    ''' 313233 is stored as 33 32 31 00 and yields 123. Entries from the seventh on get an N suffix.
    ''' ALL is added last, at index aDevCount.
    ''' </summary>
    Public Sub addlist()
        cb_DevType.Items.Clear()
        For i As Short = 0 To aDevCount - 1
            Dim ss As String = ""
            For j As Short = 0 To 2
                ss = ss + Chr(aDevMess(i).product_code(2 - j))
            Next
            For j As Short = 0 To 3
                ss = ss + Chr(aDevMess(i).revision_number(3 - j))

            Next
            If i > 5 Then
                ss = ss + "N"
            End If
            cb_DevType.Items.Add(ss)
        Next
        cb_DevType.Items.Add("ALL")
    End Sub

    ''' <summary>
    ''' Walks the XML node by node, remembering the last element name so each text node is
    ''' attributed to it. Vendor_ID is read as hex and written into entries 0-19 alike. Each
    ''' Product_Code and Revision_Number fills the next slot of its own counter, low byte first, so
    ''' the nth of each belong together. A load error is shown in a box, and the walk still runs on
    ''' the document as it stands. At most 21 Product_Code entries fit aDevMess.
    ''' </summary>
    Public Sub ReadIniXml(ByVal strfileName As String)
        Dim doc As XmlDocument = New XmlDocument()
        Try
            doc.Load(strfileName)
        Catch e As Exception
            MsgBox(e.ToString)
        End Try


        Dim Reader As XmlNodeReader = New XmlNodeReader(doc)
        Dim Nodename As String = ""


        Do While (Reader.Read())
            Select Case Reader.NodeType
                Case XmlNodeType.Element
                    Nodename = Reader.Name
                    Exit Select
                Case XmlNodeType.Text
                    If Nodename = "Vendor_ID" Then
                        For i As Short = 0 To 19
                            ' The &h prefix makes CULng parse the text as hex. For example, 1A2B
                            ' is stored as bytes 2B 1A 00 00.
                            aDevMess(i).vendor_ID(0) = CULng(("&h" + Reader.Value)) Mod 256
                            aDevMess(i).vendor_ID(1) = (CULng(("&h" + Reader.Value)) \ 256) Mod 256
                            aDevMess(i).vendor_ID(2) = (CULng(("&h" + Reader.Value)) \ 65536) Mod 256
                            aDevMess(i).vendor_ID(3) = (CULng(("&h" + Reader.Value)) \ 16777216)
                        Next
                    ElseIf Nodename = "Product_Code" Then
                        Dim a As UInt32
                        a = Convert.ToUInt32(Reader.Value, 16)
                        aDevMess(mpro).product_code(0) = (a) And &HFF
                        aDevMess(mpro).product_code(1) = ((a) \ 256) And &HFF
                        aDevMess(mpro).product_code(2) = ((a) \ 65536) And &HFF
                        aDevMess(mpro).product_code(3) = ((a) \ 16777216) And &HFF
                        mpro += 1
                        aDevCount += 1
                    ElseIf Nodename = "Revision_Number" Then
                        Dim a As UInt32
                        a = Convert.ToUInt32(Reader.Value, 16)
                        aDevMess(mrev).revision_number(0) = (a) And &HFF
                        aDevMess(mrev).revision_number(1) = ((a) \ 256) And &HFF
                        aDevMess(mrev).revision_number(2) = ((a) \ 65536) And &HFF
                        aDevMess(mrev).revision_number(3) = ((a) \ 16777216) And &HFF
                        mrev += 1
                    End If
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Starts the 1 ms pump timer for the form's whole lifetime, sets default selections and loads
    ''' the device types. The aDevMess byte arrays are created before ReadIniXml because it writes
    ''' into them by index.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        TimeID = timeSetEvent(1, 1, _TimerProc, 0, TIME_PERIODIC + TIME_CALLBACK_FUNCTION)

        LstDev.Items.Clear()
        cmbBauteData.SelectedIndex = 3
        cmbSetBauteData.SelectedIndex = 3
        CB_TYPE.SelectedIndex = 0
        adev = 0
        Me.Text = mname + var
        mscan = False
        ' Runs 0 to 20, covering all 21 entries of aDevMess.
        For i As Short = 0 To 20
            aDevMess(i).vendor_ID = New Byte(3) {}
            aDevMess(i).product_code = New Byte(3) {}
            aDevMess(i).revision_number = New Byte(3) {}
        Next
        ' Each array gets Controls_NUM + 1 = 41 slots.
        ReDim CBType(Controls_NUM), Btnset(Controls_NUM), Btnmark(Controls_NUM)
        mpro = 0
        mrev = 0
        aDevCount = 0
        ReadIniXml(Application.StartupPath & "/Settings.xml")
        addlist()
        cb_DevType.SelectedIndex = 0

        Dim a As ImageList
        a = New ImageList
        ' The empty 1x25 image list is attached because the small-image height sets the height of
        ' LstDev's rows.
        a.ImageSize = New Size(1, 25)
        LstDev.SmallImageList = a

    End Sub

    ''' <summary>
    ''' Stops the 1 ms timer so TimerProc is not called after the form has closed.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        timeKillEvent(TimeID)
    End Sub

    ''' <summary>
    ''' Clones a template combo box into mComboBox(labindex) inside LstDev at (x, y + 100), copying
    ''' its items and size. It takes the template's selection, or the baud combo's selection when
    ''' mode is True. Indexes above Controls_NUM are ignored. Callers pass Top - 99 + i * 26, so row
    ''' 2 lands at Top + 53.
    ''' </summary>
    Public Sub AddCB(ByVal labindex As Integer, ByVal x As Integer, ByVal y As Integer, ByVal type As ComboBox, ByVal mComboBox() As ComboBox, ByVal mode As Boolean)
        Dim myPoint As Point
        If Not (labindex > Controls_NUM) Then
            '创建新控件的实例
            mComboBox(labindex) = New ComboBox
            myPoint.X = x
            myPoint.Y = y + 100

            For i As Short = 0 To type.Items.Count - 1
                mComboBox(labindex).Items.Add(type.Items(i))
            Next
            mComboBox(labindex).Location = myPoint

            mComboBox(labindex).DropDownStyle = ComboBoxStyle.DropDownList
            mComboBox(labindex).Height = type.Height
            mComboBox(labindex).Width = type.Width
            mComboBox(labindex).Visible = True
            If mode = True Then
                mComboBox(labindex).SelectedIndex = cmbBauteData.SelectedIndex
            Else
                mComboBox(labindex).SelectedIndex = type.SelectedIndex
            End If
            LstDev.Controls.Add(mComboBox(labindex))

        End If
    End Sub

    ''' <summary>
    ''' Creates either a set button (mode True, stored in Btnset) or a mark button (mode False,
    ''' stored in Btnmark), copying the template's text and size. Each gets its row index in BtNo or
    ''' BtNo1 and the shared Bte or Bte1 in BtPtr. Bte_MyEventMouseClick and Bte1_MyEventMouseClick1
    ''' read the row back from those shared objects.
    ''' </summary>
    Public Sub AddBtn(ByVal bindex As Integer, ByVal x As Integer, ByVal y As Integer, ByVal type As Button, ByVal mode As Boolean)
        Dim myPoint As Point
        If Not (bindex > Controls_NUM) Then
            '创建新控件的实例
            If mode Then
                Btnset(bindex) = New MyButtonTest
                Btnset(bindex).BtNo = bindex
                Btnset(bindex).BtPtr = Bte
                Btnset(bindex).BackColor = Drawing.Color.Transparent
                myPoint.X = x
                myPoint.Y = y + 100
                Btnset(bindex).Text = type.Text
                Btnset(bindex).Location = myPoint
                Btnset(bindex).Height = type.Height
                Btnset(bindex).Width = type.Width
                Btnset(bindex).Visible = True
                LstDev.Controls.Add(Btnset(bindex))
            Else
                Btnmark(bindex) = New MyButtonTest1
                Btnmark(bindex).BtNo1 = bindex
                Btnmark(bindex).BtPtr = Bte1
                Btnmark(bindex).BackColor = Drawing.Color.Transparent
                myPoint.X = x
                myPoint.Y = y + 100
                Btnmark(bindex).Text = type.Text
                Btnmark(bindex).Location = myPoint
                Btnmark(bindex).Height = type.Height
                Btnmark(bindex).Width = type.Width
                Btnmark(bindex).Visible = True
                LstDev.Controls.Add(Btnmark(bindex))

            End If
        End If
    End Sub

    '开始
    Private Sub bt_StartCAN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_StartCAN.Click
        ' Reopening first closes a port that is already open and clears mscan, so the scan state
        ' starts fresh.
        If mOpenUsbcanOK Then           '如果can已打开
            RecTimer.Enabled = False
            startcan(False)                 '关闭canOpen
            Threading.Thread.Sleep(10)
            mscan = False                  '扫描复位
            Threading.Thread.Sleep(10)
        End If
        ' enLSS False makes ControlTimer_Tick reset the search state once mscan is set.
        enLSS = False
        '打开CAN口
        If startcan(True) = False Then
            ' A failed open still goes through the close path, which closes the adapter unless
            ' index is 6.
            startcan(False)
            mscan = False
            Exit Sub
        End If
        mOpenUsbcanOK = True            '标记OpenCan口已打开
        RecTimer.Enabled = True         '打开接收数据定时器
        ' Starting at 1 makes Scan poll device numbers 2 through 130, then idle for 20 ticks
        ' before setting mscan.
        mscancnt = 1                    '设置扫描次数计数
        ' The scan timer fires every 5 ms. Its ID is kept in Timescan so Scan can kill it.
        Timescan = timeSetEvent(5, 1, _Scan, 0, TIME_PERIODIC + TIME_CALLBACK_FUNCTION)     '创建定时器，例行扫描can口
    End Sub
    '定时接收数据
    Private Sub RecTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RecTimer.Tick
        ' Drains the receive ring on the UI thread and drives both state machines from replies
        ' with ID &H7E4 and 8 data bytes, with dat(0) selecting the kind of reply. Other frames
        ' are dequeued and dropped.
        Dim id As UInt32
        Dim len As Byte
        Dim dat(8) As Byte
        Do While (RecData(id, len, dat) And mOpenUsbcanOK)                                     '从接收队列中读取数据
            If (id = &H7E4 And len = 8) Then
                Select Case dat(0)                                         ' 根据功能码分类处理
                    Case &H11
                        ' An &H11 reply while LssTimer waits in step 3: dat(1) 0 means accepted
                        ' and moves to step 4. Rows with alssmode 3 or more count as accepted
                        ' whatever dat(1) holds. Rows with alssmode 3 to 5 jump straight to step
                        ' 6, skipping the &H17 store.
                        If LssTimer.Enabled And Lssmode = 3 Then
                            If dat(1) = 0 Or DevList(Lssnum).alssmode >= 3 Then
                                If DevList(Lssnum).alssmode >= 3 And DevList(Lssnum).alssmode < 6 Then
                                    Lssmode = 6
                                    Exit Select
                                End If
                                Lssmode = Lssmode + 1
                            Else
                                ' A refusal sends &H04 with byte 1 set to 0 to the request ID,
                                ' then stops the whole run.
                                dat(0) = 4
                                dat(1) = 0
                                SendData(2021, 0, 8, dat)
                                Lssmode = 0
                                LssTimer.Stop()
                                If GUI = "en" Then
                                    MsgBox("Set Failed,Node ID Fault!")
                                Else
                                    MsgBox("分配失败,节点设置错误!")
                                End If
                            End If
                        End If

                    ' &H13 answers the baud request of alssmode 2. Acceptance and refusal are
                    ' handled as for &H11, but with no skip.
                    Case &H13
                        If LssTimer.Enabled And Lssmode = 3 Then
                            If dat(1) = 0 Then
                                Lssmode = Lssmode + 1
                            Else
                                dat(0) = 4
                                dat(1) = 0
                                SendData(2021, 0, 8, dat)
                                Lssmode = 0
                                LssTimer.Stop()
                                If GUI = "en" Then
                                    MsgBox("Set Failed,Baud Fault!")
                                Else
                                    MsgBox("分配失败,波特率设置错误!")
                                End If
                            End If
                        End If
                    ' &H17 answers the store request sent in step 4. Acceptance moves to step 6,
                    ' which releases the device and moves on to the next row.
                    Case &H17
                        If LssTimer.Enabled And Lssmode = 5 Then
                            If dat(1) = 0 Then
                                Lssmode = Lssmode + 1
                            Else
                                dat(0) = 4
                                dat(1) = 0
                                SendData(2021, 0, 8, dat)
                                Lssmode = 0
                                LssTimer.Stop()
                                If GUI = "en" Then
                                    MsgBox("Set Failed,Save Fault!")
                                Else
                                    MsgBox("分配失败,保存配置失败!")
                                End If
                            End If
                        End If
                    ' &H44 is awaited in two places. In the read-back at state 6 it counts only if
                    ' bytes 1-7 are all zero; any other byte leaves the loop at once and keeps
                    ' state 6. In LssTimer step 1 it ends the timeout count.
                    Case &H44
                        If sLSSCanMode = 6 Then
                            For i As Short = 1 To 7
                                If dat(i) <> 0 Then Exit Do
                            Next
                            sLSSCanMode += 1
                        End If
                        If LssTimer.Enabled And Lssmode = 1 Then
                            Lssmode = Lssmode + 1
                            LssT = 0
                        End If

                    ' An &H4F reply while state 1 waits means a device in LSSlist(0) answered. A
                    ' one-value range means the serial is found (state 2). Otherwise the range is
                    ' split into halves appended at the back, the original is removed, and state 0
                    ' queries the new head. Example: 0..&HFFFFFFFF becomes 0..&H7FFFFFFF and
                    ' &H80000000..&HFFFFFFFF.
                    Case &H4F
                        If sLSSCanMode = 1 Then
                            sLSSCanMode = 0
                            Dim mLss1 As New mLSS
                            Dim mLss2 As New mLSS

                            mLss1.min = LSSlist.Item(0).min
                            mLss1.max = ((LSSlist.Item(0).max + LSSlist.Item(0).min) - 1) / 2
                            mLss2.min = ((LSSlist.Item(0).max + LSSlist.Item(0).min) + 1) / 2
                            mLss2.max = LSSlist.Item(0).max
                            If LSSlist.Item(0).min = LSSlist.Item(0).max Then    ''发现设备
                                sLSSCanMode = 2
                                ' Exit Sub leaves any further queued frames for the next tick.
                                Exit Sub
                            Else
                                LSSlist.Add(mLss1)
                                LSSlist.Add(mLss2)
                                LSSlist.RemoveAt(0)
                            End If

                        End If


                    ' An &H5E reply in state 8 carries the selected device's node number in
                    ' dat(1). It is stored with the current baud index, and state 4 then selects
                    ' the next device.
                    Case &H5E
                        If sLSSCanMode = 8 Then
                            DevList(mDevLenght).Devindex = dat(1)
                            DevList(mDevLenght).Baud = cmbBauteData.SelectedIndex
                            mDevLenght = mDevLenght + 1
                            sLSSCanMode = 4
                        End If
                End Select
            End If
        Loop


    End Sub
    ''' <summary>
    ''' Advances the scan one step per tick through sLSSCanMode. State 0 sends the type's identity
    ''' and the range LSSlist(0). State 1, reached when no &amp;H4F arrived within a tick, drops
    ''' that range, and state 2 records a found serial. States 3-5 switch to configuration and
    ''' select each found device in turn, and state 7 asks it for its node number. State 9 fills
    ''' LstDev with rows and controls, and states 10 and 11 stop the timer. States 6 and 8 wait for
    ''' RecTimer_Tick.
    ''' </summary>
    Private Sub LSSReadTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LSSReadTimer.Tick
        Dim ProBar, labeltitle1, labeltitle2, labeltitle3 As Label
        If mLSSScan Then
            Dim lssdat(7) As Byte
            Select Case sLSSCanMode
                Case 0                                                                                          ' 第1步:发送命令,查找设备
                    ' Frames &H46-&H49 carry the type's identity, each 4-byte value low byte first
                    ' in bytes 1-4.
                    lssdat(0) = &H46
                    For i As Short = 1 To 4
                        lssdat(i) = aDevMess(adev).vendor_ID(i - 1)
                    Next
                    SendData(2021, 0, 8, lssdat)

                    lssdat(0) = &H47
                    For i As Short = 1 To 4
                        lssdat(i) = aDevMess(adev).product_code(i - 1)
                    Next
                    SendData(2021, 0, 8, lssdat)

                    lssdat(0) = &H48
                    For i As Short = 1 To 4
                        lssdat(i) = aDevMess(adev).revision_number(i - 1)
                    Next
                    SendData(2021, 0, 8, lssdat)

                    lssdat(0) = &H49
                    For i As Short = 1 To 4
                        lssdat(i) = aDevMess(adev).revision_number(i - 1)
                    Next
                    SendData(2021, 0, 8, lssdat)

                    ' &H4A and &H4B carry the range's min and max, low byte first. For example,
                    ' min &H80000000 is sent as 00 00 00 80.
                    lssdat(0) = &H4A
                    lssdat(1) = LSSlist.Item(0).min Mod 256
                    lssdat(2) = (LSSlist.Item(0).min \ 256) Mod 256
                    lssdat(3) = (LSSlist.Item(0).min \ 65536) Mod 256
                    lssdat(4) = (LSSlist.Item(0).min \ 16777216)
                    SendData(2021, 0, 8, lssdat)

                    lssdat(0) = &H4B
                    lssdat(1) = LSSlist.Item(0).max Mod 256
                    lssdat(2) = (LSSlist.Item(0).max \ 256) Mod 256
                    lssdat(3) = (LSSlist.Item(0).max \ 65536) Mod 256
                    lssdat(4) = (LSSlist.Item(0).max \ 16777216)
                    SendData(2021, 0, 8, lssdat)
                    ' State 1 now waits one tick. If any device answers, an &H4F reply in
                    ' RecTimer_Tick changes the state first.
                    sLSSCanMode += 1

                Case 1                                                                                   ' 第2步:查找到未设置设备 
                    ' No answer means this range holds no device, so it is discarded.
                    LSSlist.RemoveAt(0)
                    If LSSlist.Count = 0 Then                                                                       'min,max队列为空
                        If mlssall Then
                            adev += 1
                            ' With ALL, types 0 to 7 are searched in turn, each starting from the
                            ' full range.
                            If adev < 8 Then         ''查找该类别所有设备
                                Dim lssRange As mLSS
                                lssRange.max = &HFFFFFFFFUL
                                lssRange.min = 0
                                LSSlist.Add(lssRange)
                                sLSSCanMode = 0
                            Else                   ''查找完所有设备
                                sLSSCanMode = 3
                            End If

                        Else                   ''指定类型设备第一级未发现设备，扫描结束
                            sLSSCanMode = 3
                        End If
                    Else
                        sLSSCanMode = 0
                    End If
                Case 2                                                                                   ' 第3步:保存设备SN
                    ' The found serial is LSSlist(0).max, which equals min here. It is stored low
                    ' byte first, together with a copy of the type's identity, in
                    ' DevList(mLSScnt).
                    DevList(mLSScnt).vendor_ID = New Byte(3) {}
                    DevList(mLSScnt).product_code = New Byte(3) {}
                    DevList(mLSScnt).revision_number = New Byte(3) {}
                    DevList(mLSScnt).serial_number = New Byte(3) {}
                    For i As Short = 0 To 3
                        DevList(mLSScnt).vendor_ID(i) = aDevMess(adev).vendor_ID(i)
                        DevList(mLSScnt).product_code(i) = aDevMess(adev).product_code(i)
                        DevList(mLSScnt).revision_number(i) = aDevMess(adev).revision_number(i)
                    Next
                    DevList(mLSScnt).serial_number(0) = (LSSlist.Item(0).max) Mod 256
                    DevList(mLSScnt).serial_number(1) = ((LSSlist.Item(0).max) \ 256) Mod 256
                    DevList(mLSScnt).serial_number(2) = ((LSSlist.Item(0).max) \ 65536) Mod 256
                    DevList(mLSScnt).serial_number(3) = ((LSSlist.Item(0).max) \ 16777216)
                    mLSScnt += 1                                                    '记录已发现设备数

                    LSSlist.RemoveAt(0)
                    If LSSlist.Count > 0 Then                                       '未搜完所有设备继续
                        sLSSCanMode = 0
                    Else
                        If mlssall Then '进入下一步：设置设备ID
                            adev += 1
                            If adev < 8 Then
                                Dim lssRange As mLSS
                                lssRange.max = &HFFFFFFFFUL
                                lssRange.min = 0
                                LSSlist.Add(lssRange)
                                sLSSCanMode = 0
                            Else '''最后一个设备
                                sLSSCanMode = 3
                            End If

                        Else
                            sLSSCanMode = 3
                        End If
                    End If

                Case 3                                                                                       ' 第4步:进入配置模式
                    aLSScnt = 0                                                                     '设置已配置设备数为0
                    sLSSCanMode += 1

                Case 4                                                                                       ' 第5步：发送配置模式
                    ' &H04 with byte 1 zero. lssdat is fresh on each tick, so all other bytes are
                    ' zero.
                    lssdat(0) = &H4
                    SendData(2021, 0, 8, lssdat)
                    sLSSCanMode += 1
                Case 5                                                                                       ' 第6步:设置设备ID
                    ' All found devices have been selected, so the machine moves on to display.
                    If aLSScnt = mLSScnt Then '配置完毕
                        sLSSCanMode = 9
                    Else
                        ' Selects one device by its four values. State 6 then waits for the
                        ' all-zero &H44 reply.
                        lssdat(0) = &H40
                        For i As Short = 0 To 3
                            lssdat(i + 1) = DevList(aLSScnt).vendor_ID(i)
                        Next
                        SendData(2021, 0, 8, lssdat)

                        lssdat(0) = &H41
                        For i As Short = 0 To 3
                            lssdat(i + 1) = DevList(aLSScnt).product_code(i)
                        Next
                        SendData(2021, 0, 8, lssdat)

                        lssdat(0) = &H42
                        For i As Short = 0 To 3
                            lssdat(i + 1) = DevList(aLSScnt).revision_number(i)
                        Next
                        SendData(2021, 0, 8, lssdat)

                        lssdat(0) = &H43
                        For i As Short = 0 To 3
                            lssdat(i + 1) = DevList(aLSScnt).serial_number(i)
                        Next
                        SendData(2021, 0, 8, lssdat)
                        aLSScnt += 1
                        sLSSCanMode += 1
                    End If

                Case 7                                                                                      ' 第5步：发送配置模式
                    ' Asks the selected device for its node number. The &H5E reply at state 8
                    ' stores it and returns to state 4.
                    lssdat(0) = &H5E
                    SendData(2021, 0, 8, lssdat)
                    sLSSCanMode += 1
                    LstDev.Controls.Add(ProBar)
                Case 9  '  ''进入显示并标记
                    ' If no node number came back, state 11 reports this and closes the port.
                    If mDevLenght = 0 Then
                        sLSSCanMode = 11
                        Exit Select
                    End If
                    LstDev.Controls.Add(labeltitle1)
                    LstDev.Controls.Add(labeltitle2)
                    LstDev.Controls.Add(labeltitle3)
                    For i As Short = 0 To mDevLenght - 1

                        ' The device number sent is the node number plus 1.
                        ReadPara(DevList(i).Devindex + 1, &H67)                                                               '读产品代码判断速度环还是位置环
                        Dim DevType As String = "ISM-"
                        LstDev.Items.Add(DevList(i).Devindex.ToString)

                        For j As Short = 0 To 2
                            DevType = DevType + Chr(DevList(i).product_code(2 - j))
                        Next
                        For j As Short = 0 To 3
                            DevType = DevType + Chr(DevList(i).revision_number(3 - j))
                        Next
                        DevList(i).mDevType = DevType
                        LstDev.Items(LstDev.Items.Count - 1).SubItems.Add(DevType)
                        Dim ss = "GCS"
                        Dim s As Long
                        ' The serial bytes are reassembled low byte first. For example, 39 30 00
                        ' 00 gives 12345, shown after the fixed prefix.
                        s = &H1000000L * DevList(i).serial_number(3) + &H10000 * DevList(i).serial_number(2) + &H100 * DevList(i).serial_number(1) + DevList(i).serial_number(0)
                        ss = ss & s.ToString
                        LstDev.Items(LstDev.Items.Count - 1).SubItems.Add(ss)
                        LstDev.Items(LstDev.Items.Count - 1).SubItems.Add(DevList(i).Devindex.ToString)

                        ' Overlay controls for row i: a set button, a type combo and a mark
                        ' button, placed 26 pixels apart per row.
                        AddBtn(i, Btn_set.Left - 1, Btn_set.Top - 99 + i * 26, Btn_set, True)
                        '添加设置下拉栏
                        AddCB(i, CB_TYPE.Left - 1, CB_TYPE.Top - 99 + i * 26, CB_TYPE, CBType, False)
                        '添加标记按钮
                        AddBtn(i, btn_mark.Left - 1, btn_mark.Top - 99 + i * 26, btn_mark, False)
                        ' Once rows would pass Panel2's height, LstDev grows by 28 pixels for each
                        ' further row.
                        If ((i + 1) * 28 >= Panel2.Size.Height) Then
                            LstDev.Height = LstDev.Size.Height + 28
                        End If


                    Next
                    sLSSCanMode += 1

                Case 10
                    mLSSScan = False
                    sLSSCanMode = 0
                    LSSReadTimer.Enabled = False

                    Dim str1 As String
                    If GUI = "zh" Then
                        str1 = "扫描完毕!"
                    Else
                        str1 = "The scan is complete!"
                    End If
                    MsgBox(str1)
                    Exit Sub

                Case 11
                    mLSSScan = False
                    sLSSCanMode = 0
                    LSSReadTimer.Enabled = False
                    Dim str1 As String
                    If GUI = "zh" Then
                        str1 = "扫描完毕,未检测到设备!"
                    Else
                        str1 = "The scan is complete!"
                    End If
                    MsgBox(str1)
                    ' With nothing found, the port is closed as well.
                    startcan(False)
                    Exit Sub
            End Select

        End If
    End Sub
    ''' <summary>
    ''' Polls state on every tick. Once Scan has set mscan, the first tick with enLSS False resets
    ''' the search state and arms menLSS. The next tick starts LSSReadTimer with the full range. The
    ''' button enabling below follows LssTimer.
    ''' </summary>
    Private Sub ControlTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControlTimer.Tick

        If mscan Then
            If menLSS And (LSSReadTimer.Enabled = False) Then
                ' ALL is the last item. Any other item's index is the type index in aDevMess.
                If cb_DevType.SelectedItem = "ALL" Then
                    mlssall = True
                    adev = 0
                Else
                    adev = cb_DevType.SelectedIndex
                End If

                LSSlist.Clear()
                Dim lssRange As New mLSS
                lssRange.max = &HFFFFFFFFUL
                lssRange.min = 0
                LSSlist.Add(lssRange)
                ' The tick interval grows with the baud index, from 35 ms at index 0 to 200 ms at
                ' index 7. Each state that waits for replies gets one tick.
                Select Case cmbBauteData.SelectedIndex
                    Case 0
                        LSSReadTimer.Interval = 35
                    Case 1
                        LSSReadTimer.Interval = 40
                    Case 2
                        LSSReadTimer.Interval = 50
                    Case 3
                        LSSReadTimer.Interval = 70
                    Case 4
                        LSSReadTimer.Interval = 100
                    Case 5
                        LSSReadTimer.Interval = 120
                    Case 6
                        LSSReadTimer.Interval = 150
                    Case 7
                        LSSReadTimer.Interval = 200
                End Select
                LSSReadTimer.Enabled = True
                menLSS = False
            End If
            If enLSS = False Then
                mlssall = False
                menLSS = True
                enLSS = True
                ' ReDim discards devices from a previous scan; DevList holds 51 rows.
                ReDim DevList(50)
                mDevLenght = 0
                mLSScnt = 0
                mLSSScan = True
                sLSSCanMode = 0
            End If
        End If
        ' The type choice is locked while a search runs.
        If LSSReadTimer.Enabled Then
            cb_DevType.Enabled = False
        Else
            cb_DevType.Enabled = True
        End If

        ' The loops cover every list row, so each row needs its Btnset and Btnmark from
        ' LSSReadTimer_Tick. Once LssTimer stops, whether done or failed, the buttons come back.
        If LssTimer.Enabled Then
            For i As Short = 0 To LstDev.Items.Count - 1
                Btnset(i).Enabled = False
                Btnmark(i).Enabled = False
            Next
        Else
            bt_SetID.Enabled = True
            bt_SetBaud.Enabled = True
            For i As Short = 0 To LstDev.Items.Count - 1
                Btnset(i).Enabled = True
                Btnmark(i).Enabled = True
            Next

        End If
    End Sub
#End Region
    ''' <summary>
    ''' Starts a run that gives row n the node number n + 1 through alssmode 0. Every row is flagged
    ''' for setting, and LssTimer_Tick takes them in order. Both action buttons stay disabled until
    ''' the run ends.
    ''' </summary>
    Private Sub bt_SetID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_SetID.Click
        If LstDev.Items.Count > 0 Then
            bt_SetID.Enabled = False
            bt_SetBaud.Enabled = False
            Lssnum = 0
            Lssmode = 0
            For i As Short = 0 To LstDev.Items.Count - 1
                DevList(i).enset = True
                DevList(i).alssmode = 0
            Next
            mmark = False
            LssTimer.Start()
        Else
            If GUI = "zh" Then
                MsgBox("请先扫描设备！")
            Else
                MsgBox("Link Error！")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Configures rows of LstDev one at a time. For a flagged row, step 0 selects the device by its
    ''' four values, and step 1 waits up to four ticks for &amp;H44. Step 2 sends the request chosen
    ''' by alssmode, step 4 sends &amp;H17, and step 6 sends &amp;H04 and moves on. Steps 3 and 5
    ''' wait for replies handled in RecTimer_Tick. Unflagged rows are skipped, and after the last
    ''' row the timer stops and the buttons return.
    ''' </summary>
    Private Sub LssTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LssTimer.Tick
        Dim lssdat(7) As Byte
        If Lssnum < LstDev.Items.Count Then
            If DevList(Lssnum).enset Then
                Select Case Lssmode
                    Case 0
                        lssdat(0) = &H40
                        For i As Integer = 0 To 3
                            lssdat(i + 1) = DevList(Lssnum).vendor_ID(i)
                        Next
                        SendData(2021, 0, 8, lssdat)

                        lssdat(0) = &H41
                        For i As Integer = 0 To 3
                            lssdat(i + 1) = DevList(Lssnum).product_code(i)
                        Next
                        SendData(2021, 0, 8, lssdat)

                        lssdat(0) = &H42
                        For i As Integer = 0 To 3
                            lssdat(i + 1) = DevList(Lssnum).revision_number(i)
                        Next
                        SendData(2021, 0, 8, lssdat)

                        lssdat(0) = &H43
                        For i As Integer = 0 To 3
                            lssdat(i + 1) = DevList(Lssnum).serial_number(i)
                        Next
                        SendData(2021, 0, 8, lssdat)
                        Lssmode = Lssmode + 1
                        ' LssT starts at 1 and counts ticks in step 1. If it reaches 5, four ticks
                        ' later, with no &H44, the run ends.
                        LssT = 1
                    Case 1
                        If LssT > 0 Then
                            LssT = LssT + 1
                            If LssT = 5 Then
                                LssT = 0
                                Lssmode = 0
                                LssTimer.Stop()
                                If GUI = "en" Then
                                    MsgBox("Set Failed,Over Time")
                                Else
                                    MsgBox("分配失败,操作超时")
                                End If
                            End If
                        End If
                    Case 2
                        ' alssmode picks the request: 0 sends node number Lssnum + 1 (the third
                        ' row gets 3), and 2 sends the baud index from cmbSetBauteData. Modes 3-5
                        ' send the values 200-202, and 6 sends the number edited into the row.
                        Select Case DevList(Lssnum).alssmode

                            Case 0

                                lssdat(0) = &H11
                                lssdat(1) = Lssnum + 1
                            Case 1
                                lssdat(0) = &H11
                                lssdat(1) = 1
                            Case 2
                                lssdat(0) = &H13
                                lssdat(1) = 0
                                lssdat(2) = cmbSetBauteData.SelectedIndex
                            Case 3
                                lssdat(0) = &H11
                                lssdat(1) = 200
                            Case 4
                                lssdat(0) = &H11
                                lssdat(1) = 201
                            Case 5
                                lssdat(0) = &H11
                                lssdat(1) = 202
                            Case 6
                                lssdat(0) = &H11
                                lssdat(1) = DevList(Lssnum).mdevindex
                        End Select
                        SendData(2021, 0, 8, lssdat)
                        Lssmode = Lssmode + 1
                    Case 4
                        lssdat(0) = &H17
                        SendData(2021, 0, 8, lssdat)
                        Lssmode = Lssmode + 1
                    Case 6
                        lssdat(0) = &H4
                        lssdat(1) = 0
                        SendData(2021, 0, 8, lssdat)
                        Lssmode = 0
                        ' Clearing enset means a later single-row run skips this row.
                        DevList(Lssnum).enset = False
                        Lssnum = Lssnum + 1
                End Select
            Else
                Lssnum = Lssnum + 1
            End If
        Else  ''当所有序号变更完，显示新的节点ID
            LssTimer.Stop()
            Dim s As String
            If mmark = False Then
                If GUI = "en" Then
                    s = "Set Successful, restart the motor!"
                Else
                    s = "分配完成,电机重新上电后生效!"
                End If
                MsgBox(s)
            End If
            bt_SetID.Enabled = True
            bt_SetBaud.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Works like bt_SetID_Click but with alssmode 2, so every row gets the baud index from
    ''' cmbSetBauteData.
    ''' </summary>
    Private Sub bt_SetBaud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_SetBaud.Click
        If LstDev.Items.Count > 0 Then
            bt_SetID.Enabled = False
            bt_SetBaud.Enabled = False
            Lssnum = 0
            Lssmode = 0
            For i As Short = 0 To LstDev.Items.Count - 1
                DevList(i).enset = True
                DevList(i).alssmode = 2
            Next
            mmark = False
            LssTimer.Start()
        Else
            If GUI = "zh" Then
                MsgBox("请先扫描设备！")
            Else
                MsgBox("Link Error！")
            End If

        End If
    End Sub

#Region "编辑参数"
    Private Sub LstDev_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LstDev.DoubleClick
        EditPara()
    End Sub
    ''' <summary>
    ''' Places txtEditPara over column 3, the node number, of each selected row. labLVindex is
    ''' emptied before the text is filled, so the TextChanged handler ignores that assignment. It is
    ''' set to the row index afterwards.
    ''' </summary>
    Sub EditPara()
        For Each itm As ListViewItem In LstDev.SelectedItems
            txtEditPara.Left = LstDev.Left + itm.SubItems(3).Bounds.Left + 10
            txtEditPara.Top = LstDev.Top + itm.SubItems(3).Bounds.Top + 5
            txtEditPara.Width = 60
            txtEditPara.Height = 35
            labLVindex.Text = ""
            txtEditPara.Visible = True
            txtEditPara.Text = itm.SubItems(3).Text
            labLVindex.Text = itm.Index.ToString
            txtEditPara.Focus()
        Next
    End Sub
    Private Sub LstDev_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LstDev.KeyUp
        If e.KeyValue = Keys.Enter Then  '回车
            EditPara()
        End If
    End Sub
    ''' <summary>
    ''' Accepts the value only if Val gives 1 to 127, and copies it into the row. Anything else,
    ''' including an empty box (Val 0), shows a message and restores the row's value; for example,
    ''' 128 is rejected.
    ''' </summary>
    Private Sub txtEditPara_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEditPara.TextChanged
        If LstDev.Items.Count > 0 Then
            If labLVindex.Text = "" Then Exit Sub
            Dim ix As Integer = Val(labLVindex.Text)
            If Val(txtEditPara.Text) > 0 And Val(txtEditPara.Text) <= 127 Then
                LstDev.Items(ix).SubItems(3).Text = txtEditPara.Text
            Else
                MsgBox("请输入1~127范围内数据")
                txtEditPara.Text = LstDev.Items(ix).SubItems(3).Text
                txtEditPara.Focus()
            End If

        End If
    End Sub
    Private Sub LstDev_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LstDev.SelectedIndexChanged
        ' Parks the edit box away from the rows when the selection changes.
        txtEditPara.Top = 1000
        txtEditPara.Left = 500
    End Sub
    Private Sub txtEditPara_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtEditPara.KeyUp
        If labLVindex.Text = "" Then Exit Sub
        ' Up and Down move the selection by one row, within the list's bounds. Enter parks the box
        ' and returns focus to the list.
        Dim ix As Integer = Val(labLVindex.Text)   '增加键盘的上下左右移动支持
        If e.KeyValue = Keys.Up AndAlso ix > 0 Then '上
            LstDev.Focus()
            LstDev.Items(ix).Selected = False
            LstDev.Items(ix - 1).Selected = True
        End If
        If e.KeyValue = Keys.Down AndAlso ix < LstDev.Items.Count - 1 Then '下
            LstDev.Focus()
            LstDev.Items(ix).Selected = False
            LstDev.Items(ix + 1).Selected = True
        End If
        If e.KeyValue = Keys.Enter Then '回车
            txtEditPara.Top = 1000
            txtEditPara.Left = 1000
            LstDev.Focus()
        End If
    End Sub
    Private Sub txtEditPara_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEditPara.LostFocus
        txtEditPara.Top = 1000
        txtEditPara.Left = 1000
        txtEditPara.Visible = False
    End Sub
#End Region

#Region "指令分配"

    ''' <summary>
    ''' Sends the node number typed into row i to that device alone. alssmode 6 and enset mark the
    ''' row, and LssTimer_Tick walks from row 0, skipping rows that are not flagged.
    ''' </summary>
    Private Sub Bte_MyEventMouseClick() Handles Bte.MyEventMouseClick
        Dim i As Short = Bte.BtNo
        ' Val reads the edited column, which txtEditPara_TextChanged keeps within 1 to 127.
        DevList(i).mdevindex = Val(LstDev.Items(i).SubItems(3).Text)

        DevList(i).alssmode = 6
        DevList(i).enset = True
        bt_SetID.Enabled = False
        bt_SetBaud.Enabled = False
        Lssnum = 0
        Lssmode = 0
        mmark = False
        LssTimer.Start()
    End Sub
    ''' <summary>
    ''' Toggles row i's mark. Marking sets alssmode to the row combo's index + 4: index 0 gives
    ''' alssmode 4 and sends 201, index 1 gives 5 and sends 202. Unmarking sets alssmode 3, which
    ''' sends 200. mmark suppresses the final success box.
    ''' </summary>
    Private Sub Bte1_MyEventMouseClick1() Handles Bte1.MyEventMouseClick1
        Dim i As Short = Bte1.BtNo1
        If Btnmark(i).Text = "标记" Then
            Btnmark(i).Text = "取消标记"
            DevList(i).alssmode = CBType(i).SelectedIndex + 4
        Else
            Btnmark(i).Text = "标记"
            DevList(i).alssmode = 3
        End If
        DevList(i).enset = True
        bt_SetID.Enabled = False
        bt_SetBaud.Enabled = False
        Lssnum = 0
        Lssmode = 0
        mmark = True
        LssTimer.Start()
    End Sub
#End Region
    Private Sub CB_baud_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    End Sub
End Class
