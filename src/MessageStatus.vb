''' <summary>
''' Holds one received CAN frame or adapter event and turns it into text for a message list. The
''' constructors store the frame, its two timestamps and its list position. The four-argument Update
''' overwrites them, raises Count and sets the changed flag exposed as MarkedAsUpdated. Every string
''' property is recomputed on each read. A SymbolString of "Event" switches the ID and data text to
''' event captions and decodings whose language comes from the module-wide GUI value. ShowingPeriod
''' chooses between interval time and clock time counted from gStartTime.
''' </summary>
Public Class MessageStatus    'Is used as convertion of a Can message to its internal representation
    <Flags()> Enum TPCANMessageType As Byte
        PCAN_MESSAGE_STANDARD = 0               'The PCAN message is a CAN Standard Frame (11-bit identifier) 
        PCAN_MESSAGE_RTR = 1                    'The PCAN message is a CAN Remote-Transfer-Request Frame 
        PCAN_MESSAGE_EXTENDED = 2               'The PCAN message is a CAN Extended Frame (29-bit identifier) 
        PCAN_MESSAGE_EXTENDED_RTR = 3           'The PCAN message is a CAN Extended Remote-Transfer-Request Frame 
        PCAN_MESSAGE_STATUS = &H80
    End Enum
    ''' <summary>
    ''' isCanFD decides whether the type and format text come from bit tests on CanORCanfdType or
    ''' from the MSGTYPE flags.
    ''' </summary>
    Structure TPCANMsg
        Public ID As UInt32                       'The 11-bit or 29-bit message identifier.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)> Public MSGTYPE As TPCANMessageType        'The type of the message 
        Public LEN As Byte                       'The data length Code of the message (0..8) 
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Public DATA() As Byte         'Array of 1 Byte values.   
        Public Timestamp As ULong
        Public isCanFD As Boolean  '0为标准CAN,1位canfd
        Public CanORCanfdType As Byte    '0为标准帧,1为扩展帧,2为远程帧,3为错误帧；0表示CAN,1为CANFD
    End Structure
    ''' <summary>
    ''' GetTimeString reads only millis and micros; millis_overflow is carried but never used in
    ''' this class.
    ''' </summary>
    Structure TPCANTimestamp               'Structure representing the message timestamp
        Public millis As UInt64              'Base-value: milliseconds
        Public millis_overflow As UInt16             'Roll-arounds of millis 
        Public micros As UInt16              'Microseconds: 0..999 
    End Structure

    Private m_Msg As TPCANMsg             'The can message
    Private m_TimeStamp As TPCANTimestamp        'Own representaion of CAN Timestamp
    ''' <summary>
    ''' Timestamp shown when m_bShowPeriod is set; m_TimeStamp is shown otherwise.
    ''' </summary>
    Private m_inTimeStamp As TPCANTimestamp
    Private m_iIndex As ULong                'the index of the message in the linked list
    Private m_Count As ULong                 'The count of messages
    Private m_bShowPeriod As Boolean         'If the rcv time period should be displayed
    Private m_bWasChanged As Boolean         'true if a message was modified
    ''' <summary>
    ''' Only the value "Event" changes behaviour, routing IdString and DataString through the event
    ''' caption and value decoders.
    ''' </summary>
    Private m_Symbol As String
    ''' <summary>
    ''' Stored and returned only through Filter; nothing in this class reads it.
    ''' </summary>
    Private m_Filter As Boolean
    ''' <summary>
    ''' A new entry starts with Count 1 and MarkedAsUpdated True.
    ''' </summary>
    Public Sub New(ByVal canMsg As TPCANMsg, ByVal inTimestamp As TPCANTimestamp, ByVal canTimestamp As TPCANTimestamp, ByVal listIndex As ULong, ByVal isShowInterval As Boolean)
        m_Msg = canMsg
        m_inTimeStamp = inTimestamp
        m_TimeStamp = canTimestamp
        m_Symbol = ""
        m_iIndex = listIndex
        m_Count = 1
        m_bShowPeriod = isShowInterval
        m_bWasChanged = True
        m_Filter = False
    End Sub

    ''' <summary>
    ''' Leaves both timestamps at zero, the symbol unset and MarkedAsUpdated False, so TimeString
    ''' shows gStartTime itself until a timed Update arrives.
    ''' </summary>
    Public Sub New(ByVal canMsg As TPCANMsg, ByVal listIndex As ULong)
        m_Msg = canMsg
        m_iIndex = listIndex
        m_Count = 1
        m_bShowPeriod = False
        m_bWasChanged = False
    End Sub

    ''' <summary>
    ''' Counts a repeat: replaces the frame and both timestamps, adds 1 to Count and flags the entry
    ''' changed; after the timed constructor and two such calls, Count is 3.
    ''' </summary>
    Public Sub Update(ByVal canMsg As TPCANMsg, ByVal inTimestamp As TPCANTimestamp, ByVal canTimestamp As TPCANTimestamp, ByVal isShowInterval As Boolean)
        m_Msg = canMsg
        m_inTimeStamp = inTimestamp
        m_TimeStamp = canTimestamp
        m_bWasChanged = True
        m_Count += 1
        m_bShowPeriod = isShowInterval
    End Sub

    ''' <summary>
    ''' Replaces only the frame; timestamps, Count and the period setting stay as they were, though
    ''' the entry is still flagged changed.
    ''' </summary>
    Public Sub Update(ByVal canMsg As TPCANMsg)
        m_Msg = canMsg
        m_bWasChanged = True
    End Sub

    ''' <summary>
    ''' Classic frames test the EXTENDED flag of MSGTYPE, while CAN FD frames ignore MSGTYPE and
    ''' test bit 1 of CanORCanfdType.
    ''' </summary>
    Private Function GetMsgTypeString() As String
        Dim strTemp As New String("")

        If m_Msg.isCanFD Then  'canfd 和can 区分开
            ' Example: CanORCanfdType 11 is binary 1011; 11\2 = 5 and 5 Mod 2 = 1, so the frame
            ' reads as EXTENDED.
            If (m_Msg.CanORCanfdType \ 2) Mod 2 > 0 Then
                strTemp = "EXTENDED"
            Else
                strTemp = "STANDARD"
            End If
        Else
            If (m_Msg.MSGTYPE And TPCANMessageType.PCAN_MESSAGE_EXTENDED) = TPCANMessageType.PCAN_MESSAGE_EXTENDED Then
                strTemp = "EXTENDED"
            Else
                strTemp = "STANDARD"
            End If
        End If

        GetMsgTypeString = strTemp
    End Function

    ''' <summary>
    ''' For CAN FD, bit 0 of CanORCanfdType chooses "FD" (bit 2 then appends ".RTR" and bit 3
    ''' ".BRS"); without bit 0, bit 2 alone chooses "RTR" over "DATA". Classic frames use the RTR
    ''' flag of MSGTYPE.
    ''' </summary>
    Private Function GetMsgFormatString() As String
        Dim strTemp As New String("")

        If m_Msg.isCanFD Then
            If m_Msg.CanORCanfdType Mod 2 > 0 Then
                strTemp = "FD"
                ' Example: for 11 (1011), bit 0 is set; 11\4 = 2, even, so no ".RTR"; 11\8 = 1,
                ' odd, so ".BRS"; result "FD.BRS".
                If (m_Msg.CanORCanfdType \ 4) Mod 2 > 0 Then
                    strTemp += ".RTR"
                End If
                If (m_Msg.CanORCanfdType \ 8) Mod 2 > 0 Then
                    strTemp += ".BRS"
                End If
            Else
                If (m_Msg.CanORCanfdType \ 4) Mod 2 > 0 Then
                    strTemp = "RTR"
                Else
                    strTemp = "DATA"
                End If
            End If
        Else
            If (m_Msg.MSGTYPE And TPCANMessageType.PCAN_MESSAGE_RTR) = TPCANMessageType.PCAN_MESSAGE_RTR Then
                strTemp = "RTR"
            Else
                strTemp = "DATA"
            End If
        End If
        GetMsgFormatString = strTemp
    End Function

    ''' <summary>
    ''' Starts from the hex form of the ID, e.g. &amp;H40001001 gives "0x40001001". It replaces that
    ''' only for the six IDs with captions, and only when GUI is "zh" or "en"; any other GUI value
    ''' keeps the hex text.
    ''' </summary>
    Public Function GetEventCaption(ByVal mID As UInteger) As String
        Dim mstr As String = "0x" & Hex(mID)
        Select Case mID
            Case &H40001009UI
                Select Case GUI
                    Case "zh"
                        mstr = "总线错误"
                    Case "en"
                        mstr = "Bus Error"
                End Select
            Case &H4000100AUI
                Select Case GUI
                    Case "zh"
                        mstr = "仲裁错误"
                    Case "en"
                        mstr = "Arbitration Error"
                End Select
            Case &H4000100CUI
                Select Case GUI
                    Case "zh"
                        mstr = "被动错误"
                    Case "en"
                        mstr = "Passive Error"
                End Select
            Case &H4000100DUI
                Select Case GUI
                    Case "zh"
                        mstr = "主动错误"
                    Case "en"
                        mstr = "Active Error"
                End Select
            Case &H40001011UI
                Select Case GUI
                    Case "zh"
                        mstr = "发送错误"
                    Case "en"
                        mstr = "Send Error"
                End Select
            Case &H40001012UI
                Select Case GUI
                    Case "zh"
                        mstr = "CAN没初始化"
                    Case "en"
                        mstr = "CAN not Init"
                End Select
            ' These arms do nothing, so these IDs keep the hex caption exactly like Case Else.
            Case &H40001001UI
            Case &H40001002UI
            Case &H40001003UI
            Case &H40001004UI
            Case &H40001005UI
            Case &H40001006UI
            Case &H40001007UI
            Case &H40001008UI
            Case Else
        End Select
        GetEventCaption = mstr
    End Function
    ''' <summary>
    ''' Event entries show their caption; other IDs print in hex, padded to 8 digits for extended
    ''' frames and to at least 3 for standard ones, e.g. &amp;H1A gives "0000001A" or "01A". X3 only
    ''' pads, so wider values still print every digit.
    ''' </summary>
    Private Function GetIdString() As String
        Dim strTemp As String
        If m_Symbol = "Event" Then
            strTemp = GetEventCaption(m_Msg.ID)
        ElseIf (m_Msg.MSGTYPE And TPCANMessageType.PCAN_MESSAGE_EXTENDED) = TPCANMessageType.PCAN_MESSAGE_EXTENDED Then
            strTemp = String.Format("{0:X8}", (m_Msg.ID))
        Else
            strTemp = String.Format("{0:X3}", (m_Msg.ID))
        End If

        GetIdString = strTemp
    End Function

    ''' <summary>
    ''' Decodes the event payload into text in the GUI language; a GUI other than "zh" or "en", or
    ''' an ID without an arm, yields an empty string.
    ''' </summary>
    Public Function GetEventValue(ByVal mID As UInteger, ByVal mData() As Byte) As String
        Dim mstr As String = ""
        Select Case GUI
            Case "zh"

                Select Case mID
                    Case &H40001009UI
                        ' Byte 0 packs three fields: bit 5 (\&H20 Mod 2) chooses receive or send,
                        ' bits 6-7 (\&H40 Mod 4) the error kind, and the low five bits (Mod &H20)
                        ' the location code.
                        If (mData(0) \ &H20) Mod 2 = &H1 Then
                            mstr = "接收过程错误"
                        Else
                            mstr = "发送过程错误"
                        End If
                        mstr += "-"
                        Select Case (mData(0) \ &H40) Mod 4
                            Case &H0UI
                                mstr += "位错误"
                            Case &H1UI
                                mstr += "格式错误"
                            Case &H2UI
                                mstr += "填充错误"
                            Case &H3UI
                                mstr += "其它错误"
                        End Select
                        mstr += "-"
                        Select Case mData(0) Mod &H20
                            Case &H2UI
                                mstr += "ID21...ID28错误"
                            Case &H3UI
                                mstr += "起始帧错误"
                            Case &H4UI
                                mstr += "起始位错误"
                            Case &H5UI
                                mstr += "IDE位"
                            Case &H6UI
                                mstr += "ID18...ID20错误"
                            Case &H7UI
                                mstr += "ID13...ID17错误"
                            Case &H8UI
                                mstr += "CRC序列"
                            Case &H9UI
                                mstr += "保留位0"
                            Case &HAUI
                                mstr += "数据字段"
                            Case &HBUI
                                mstr += "数据长度代码"
                            Case &HCUI
                                mstr += "RTR位"
                            Case &HDUI
                                mstr += "保留位1"
                            Case &HEUI
                                mstr += "ID0...ID4"
                            Case &HFUI
                                mstr += "ID5...ID12"
                            Case &H11UI
                                mstr += "启动错误标志"
                            Case &H12UI
                                mstr += "暂停"
                            Case &H13UI
                                mstr += "允许的显性位"
                            Case &H16UI
                                mstr += "认可错误标志"
                            Case &H17UI
                                mstr += "错误分隔符号"
                            Case &H18UI
                                mstr += "CRC分隔符号"
                            Case &H19UI
                                mstr += "应答slot"
                            Case &H1AUI
                                mstr += "结束帧"
                            Case &H1BUI
                                mstr += "应答分隔符号"
                            Case &H1CUI
                                mstr += "超载标志"
                            Case Else
                                ' Location codes without an arm, such as 0, 1 or &H10, are
                                ' appended as hex, e.g. "0x10".
                                mstr += "0x" & Hex(mData(0) Mod &H20)
                        End Select
                    Case &H4000100AUI
                        Select Case mData(0)
                            ' Byte 0 is reported shifted: 0 to 10 print value+1, 13 to 29 print
                            ' value-1 (13 gives 12), and values above &H1F add nothing.
                            Case 0UI To 10UI
                                mstr += "仲裁在标识符的第 " & (mData(0) + 1).ToString & " 位丢失"
                            Case &HBUI
                                mstr += "仲裁在标准报文的RTR位丢失"
                            Case &HCUI
                                mstr += "仲裁在IDE位丢失"
                            Case 13UI To 29UI
                                mstr += "仲裁在扩展报文的第 " & (mData(0) - 1).ToString & " 位丢失"
                            Case &H1EUI
                                mstr += "仲裁在扩展报文的最后一位丢失"
                            Case &H1FUI
                                mstr += "仲裁在扩展报文的RTR位丢失"
                        End Select
                    Case &H4000100CUI
                        ' Reads bytes 2 and 3, so mData needs at least four entries; the passive
                        ' and active cases print the same two counters.
                        mstr += "RX错误计数=" & mData(2).ToString & ",TX错误计数=" & mData(3).ToString
                    Case &H4000100DUI
                        mstr += "RX错误计数=" & mData(2).ToString & ",TX错误计数=" & mData(3).ToString
                    Case &H40001011UI
                        mstr += "0x" & Hex(mData(0))
                    Case Else
                End Select
            Case "en"

                Select Case mID
                    Case &H40001009UI
                        ' Example: byte 0 = &HA8 (168). 168\32 = 5, odd, so "Recv Error"; 168\64 =
                        ' 2, "Fill Error"; 168 Mod 32 = 8, "CRC Sequence"; result "Recv Error-Fill
                        ' Error-CRC Sequence".
                        If (mData(0) \ &H20) Mod 2 = &H1 Then
                            mstr = "Recv Error"
                        Else
                            mstr = "Send Error"
                        End If
                        mstr += "-"
                        Select Case (mData(0) \ &H40) Mod 4
                            Case &H0UI
                                mstr += "Bit Error"
                            Case &H1UI
                                mstr += "Format Error"
                            Case &H2UI
                                mstr += "Fill Error"
                            Case &H3UI
                                mstr += "Other Error"
                        End Select
                        mstr += "-"
                        Select Case mData(0) Mod &H20
                            Case &H2UI
                                mstr += "ID21...ID28 Error"
                            Case &H3UI
                                mstr += "Start Frame Error"
                            Case &H4UI
                                mstr += "Start Bit Error"
                            Case &H5UI
                                mstr += "IDE"
                            Case &H6UI
                                mstr += "ID18...ID20 Error"
                            Case &H7UI
                                mstr += "ID13...ID17 Error"
                            Case &H8UI
                                mstr += "CRC Sequence"
                            Case &H9UI
                                mstr += "Reserved bit0"
                            Case &HAUI
                                mstr += "Data Field"
                            Case &HBUI
                                mstr += "Data Length Code"
                            Case &HCUI
                                mstr += "RTR"
                            Case &HDUI
                                mstr += "Reserved 1"
                            Case &HEUI
                                mstr += "ID0...ID4"
                            Case &HFUI
                                mstr += "ID5...ID12"
                            Case &H11UI
                                mstr += "Start Error Flag"
                            Case &H12UI
                                mstr += "Pasue"
                            Case &H13UI
                                mstr += "Allowed dominant position"
                            Case &H16UI
                                mstr += "Approved error sign"
                            Case &H17UI
                                mstr += "Error separator symbol"
                            Case &H18UI
                                mstr += "CRC delimiter"
                            Case &H19UI
                                mstr += "ACK slot"
                            Case &H1AUI
                                mstr += "End Frame"
                            Case &H1BUI
                                mstr += "Reply delimiter"
                            Case &H1CUI
                                mstr += "Overload Flag"
                            Case Else
                                mstr += "0x" & Hex(mData(0) Mod &H20)
                        End Select
                    Case &H4000100AUI
                        Select Case mData(0)
                            ' Same shifted bit positions as the Chinese branch: 0 gives bit 1, 29
                            ' gives bit 28.
                            Case 0UI To 10UI
                                mstr += "loss of arbitration in standard message at  " & (mData(0) + 1).ToString & " bit"
                            Case &HBUI
                                mstr += "RTR bit loss of arbitration in standard message"
                            Case &HCUI
                                mstr += "The arbitration is lost at IDE bit"
                            Case 13UI To 29UI
                                mstr += "loss of arbitration in extended message at " & (mData(0) - 1).ToString & " bit"
                            Case &H1EUI
                                mstr += "The last bit of arbitration is lost in the extended message"
                            Case &H1FUI
                                mstr += "RTR bit loss of arbitration in extended message"
                        End Select
                    Case &H4000100CUI
                        mstr += "RX Error Counter=" & mData(2).ToString & ",TX Error Counter=" & mData(3).ToString
                    Case &H4000100DUI
                        mstr += "RX Error Counter=" & mData(2).ToString & ",TX Error Counter=" & mData(3).ToString
                    Case &H40001011UI
                        mstr += "0x" & Hex(mData(0))
                    Case Else
                End Select
        End Select
        GetEventValue = mstr
    End Function
    ''' <summary>
    ''' Data frames print their first LEN bytes as two-digit hex, each followed by a space, e.g. LEN
    ''' 3 with 01 A0 FF gives "01 A0 FF ". LEN 0 gives empty text, and LEN must not exceed DATA's
    ''' length.
    ''' </summary>
    Private Function GetDataString() As String
        Dim strTemp As String
        Dim strTemp2 As New String("")
        If m_Symbol = "Event" Then
            strTemp = GetEventValue(m_Msg.ID, m_Msg.DATA)
        Else
            ' Only the MSGTYPE RTR flag is consulted, so a CAN FD frame marked remote only through
            ' CanORCanfdType still shows its bytes.
            If (m_Msg.MSGTYPE And TPCANMessageType.PCAN_MESSAGE_RTR) = TPCANMessageType.PCAN_MESSAGE_RTR Then
                strTemp2 = "Remote Request"
            Else
                For i As Integer = 0 To m_Msg.LEN - 1
                    strTemp2 += (String.Format("{0:X2} ", (m_Msg.DATA(i))))
                Next
            End If
            strTemp = strTemp2

        End If

        GetDataString = strTemp
    End Function

    ''' <summary>
    ''' Interval mode splits m_inTimeStamp.millis into seconds and milliseconds: millis 12345 with
    ''' micros 7 gives "012.345.007", seconds padded to at least three digits. Clock mode adds
    ''' m_TimeStamp.millis to gStartTime and appends milliseconds and micros, with the clock part in
    ''' the current culture's long time format.
    ''' </summary>
    Private Function GetTimeString() As String
        Dim strTemp As String
        Dim n_date As Date

        If m_bShowPeriod Then
            strTemp = (CLng(m_inTimeStamp.millis) \ 1000).ToString("000") + "." + ((m_inTimeStamp.millis Mod 1000)).ToString("000") + "." + (m_inTimeStamp.micros).ToString("000")
        Else
            n_date = gStartTime.AddMilliseconds(m_TimeStamp.millis)
            strTemp = n_date.ToLongTimeString + "." + n_date.Millisecond.ToString("000") + "." + (m_TimeStamp.micros).ToString("000")

        End If
        GetTimeString = strTemp

    End Function

    ''' <summary>
    ''' Unlike Update, assigning through this setter does not flag the entry changed or touch Count.
    ''' </summary>
    Public Property CANMsg() As TPCANMsg
        Get
            Return m_Msg
        End Get
        Set(ByVal Value As TPCANMsg)
            m_Msg = Value
        End Set
    End Property

    Public ReadOnly Property Timestamp() As TPCANTimestamp
        Get
            Return m_TimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as Index.
    ''' </summary>
    Public ReadOnly Property Position() As ULong
        Get
            Return m_iIndex
        End Get
    End Property

    Public ReadOnly Property TypeString() As String
        Get
            Return GetMsgTypeString()
        End Get
    End Property

    Public ReadOnly Property FormatString() As String
        Get
            Return GetMsgFormatString()
        End Get
    End Property

    Public ReadOnly Property IdString() As String
        Get
            Return GetIdString()
        End Get
    End Property

    Public ReadOnly Property Id() As UInteger
        Get
            Return m_Msg.ID
        End Get
    End Property

    Public ReadOnly Property DataString() As String
        Get
            Return GetDataString()
        End Get
    End Property

    Public Property SymbolString() As String
        Get
            SymbolString = m_Symbol
        End Get
        Set(ByVal value As String)
            m_Symbol = value
        End Set
    End Property

    ''' <summary>
    ''' Zero-padded to eight digits, e.g. 42 gives "00000042"; larger indexes print in full.
    ''' </summary>
    Public ReadOnly Property IndexString() As String
        Get
            Return String.Format("{0:D8}", (m_iIndex))
        End Get
    End Property

    Public ReadOnly Property Index() As ULong
        Get
            Return m_iIndex
        End Get
    End Property


    ''' <summary>
    ''' Raised only by the four-argument Update; the frame-only Update and the CANMsg setter leave
    ''' it alone.
    ''' </summary>
    Public ReadOnly Property Count() As ULong
        Get
            Return m_Count
        End Get
    End Property

    Public Property ShowingPeriod() As Boolean
        Get
            Return m_bShowPeriod
        End Get
        Set(ByVal Value As Boolean)
            ' (Not old) = Value is true only when Value differs, so assigning the current value
            ' leaves MarkedAsUpdated untouched.
            If (Not m_bShowPeriod) = Value Then
                m_bShowPeriod = Value
                m_bWasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set True by the timed constructor, both Updates and a real ShowingPeriod change; after
    ''' construction only this setter can make it False.
    ''' </summary>
    Public Property MarkedAsUpdated() As Boolean
        Get
            Return m_bWasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_bWasChanged = Value
        End Set
    End Property

    Public Property Filter() As Boolean
        Get
            Return m_Filter
        End Get
        Set(ByVal bText As Boolean)
            m_Filter = bText
        End Set
    End Property

    Public ReadOnly Property TimeString() As String
        Get
            Return GetTimeString()
        End Get
    End Property
End Class
