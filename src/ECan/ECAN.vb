' Declares the bindings to the USB-CAN adapter's native ECAN.dll: baud-rate codes, structures laid
' out for marshalling, and the imported functions that open, configure, send on, read from and
' close a device. Each function takes a device index, and those working on a bus also take a
' channel number. Frames go out as an array of CMSG through CanSend and come back one CMSG_T at a
' time through CanReadT. The results come back as ECANStatus, where 0 means success.
Namespace ECan
    ''' <summary>
    ''' The values are the library's own codes for the Baud argument of CanSetBaudrate and do not
    ''' follow the rate order (800 is &amp;HE, between 1000 at &amp;H0 and 500 at &amp;H2), so never
    ''' compare or compute them arithmetically.
    ''' </summary>
    Public Enum ECANBaudrate As UShort
        ECAN_BAUD_1000 = &H0
        ECAN_BAUD_800 = &HE
        ECAN_BAUD_500 = &H2
        ECAN_BAUD_250 = &H4
        ECAN_BAUD_125 = &H6
        ECAN_BAUD_100 = &H7
        ECAN_BAUD_50 = &H9
        ECAN_BAUD_20 = &HB
        ECAN_BAUD_10 = &HD
    End Enum

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure DevList
        ''' <summary>
        ''' The name travels inline as exactly 128 bytes, so a managed DevName must be allocated
        ''' with 128 entries before the structure is marshalled.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128)> Public DevName() As Byte
        Public DevIndex As UInteger
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure CAN_IF_STATUS
        Public hardware As UShort         '硬件版本
        Public firmware As UShort         '固件版本
        Public driver As UShort       '驱动版本
        Public dll As UShort              '库版本
        Public boardstatus As UInteger    '设备状态(1:工作状态 0:初始化未打开)
        ''' <summary>
        ''' Fixed 32 bytes inline between boardstatus and features; the field order must match the
        ''' native layout byte for byte.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=32)> Public boardid() As Byte 'OEM等信息
        Public features As UShort          '设备特性
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Structure CMSG_T
        Public ID As UInteger        '报文ID
        Public Len As Byte         'can 数据长度
        Public Msg_Lost As Byte          '丢包数量
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)> Public Reserved() As Byte '保留
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Public Data() As Byte 'can 数据
        Public Timestamp As ULong         'can 时间戳(ms)
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Structure CMSG
        Public ID As UInteger        '报文ID
        Public Len As Byte         'can 数据长度
        Public Msg_Lost As Byte          '丢包数量
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)> Public Reserved() As Byte '保留
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Public Data() As Byte 'can 数据
        Public Timestamp As ULong         'can 时间戳(ms)
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)>
    Public Structure EvData
        <System.Runtime.InteropServices.FieldOffset(0), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)>
        Public c() As Byte   '1字节
        <System.Runtime.InteropServices.FieldOffset(0), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4)>
        Public s() As UShort   '2字节
        <System.Runtime.InteropServices.FieldOffset(0), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)>
        Public l() As UInteger '4字节
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Structure EVMSG
        Public evID As UInteger        '事件ID    报文ID
        Public Len As Byte         '事件数据配置1 BIT(0-1)返回事件帧数据的单位，1:1Byte 2:2Byte 4:4Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3)> Public Reserved() As Byte
        Public evData As EvData '事件数据 8字节
    End Structure

    <Flags()> Public Enum ECANStatus As UInteger
        PCAN_ERROR_OK = 0
        PCAN_ERROR_XMTFULL = 1     '  01 发送缓冲器没有空间
    End Enum

    ''' <summary>
    ''' The USB-CAN adapter's library, as Form1 calls it. Each function returns an ECANStatus.
    ''' </summary>
    Public Class ECANDll
        Public Declare Function CanOpen Lib "ECAN.dll" (ByVal DevIndex As UInteger, ByVal Mode As UInteger, ByVal TxTimeout As UInteger, ByVal RxTimeout As UInteger, ByVal TxBufSize As UInteger, ByVal RxBufSize As UInteger, ByRef Com As UInteger) As ECANStatus
        Public Declare Function CanClose Lib "ECAN.dll" (ByVal DevIndex As UInteger) As ECANStatus
        Public Declare Function CanIoCtl Lib "ECAN.dll" (ByVal DevIndex As UInteger, ByVal Channel As UInteger, ByVal Cmd As UInteger, ByVal Param As ULong) As ECANStatus
        Public Declare Function CanSetBaudrate Lib "ECAN.dll" (ByVal DevIndex As UInteger, ByVal Channel As UInteger, ByVal Baud As UInteger) As ECANStatus
        ''' <summary>
        ''' Count tells the library how many entries of Msgs to send, so it must not exceed the
        ''' array length, and each entry's Reserved and Data arrays must be sized 2 and 8.
        ''' </summary>
        Public Declare Function CanSend Lib "ECAN.dll" (ByVal DevIndex As UInteger, ByVal Channel As UInteger, ByVal Msgs() As CMSG, ByVal Count As UInteger) As ECANStatus
        ''' <summary>
        ''' Msg and Count are passed by reference so the library can write a received frame and a
        ''' count back into the caller's variables.
        ''' </summary>
        Private Declare Function CanReadTNative Lib "ECAN.dll" Alias "CanReadT" (ByVal DevIndex As UInteger, ByVal Channel As UInteger, ByRef Msg As CMSG_T, ByRef Count As UInteger, ByVal Overlapped As IntPtr) As ECANStatus

        ''' <summary>
        ''' Mono cannot marshal an Overlapped, so none is handed on; a blank one carries no event,
        ''' and the read is the same without it.
        ''' </summary>
        Public Shared Function CanReadT(ByVal DevIndex As UInteger, ByVal Channel As UInteger, ByRef Msg As CMSG_T, ByRef Count As UInteger, ByVal Overlapped As System.Threading.Overlapped) As ECANStatus
            Return CanReadTNative(DevIndex, Channel, Msg, Count, IntPtr.Zero)
        End Function
    End Class
End Namespace
