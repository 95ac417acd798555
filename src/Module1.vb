' Holds program-wide state: GUI picks the language MessageStatus uses for event text, gStartTime
' is the base its clock times count from, and DevList holds DevMess device records.
Imports 批量节点设备工具.ECan
Public Module Module1
    Public Structure DevMess
        Dim vendor_ID() As Byte
        Dim product_code() As Byte
        Dim revision_number() As Byte
        Dim serial_number() As Byte
        Dim Devindex As Short
        Dim Baud As Byte
        Dim Versions As String
        Dim mDevType As String
        Dim mdevindex As Short
        Dim enset As Boolean
        Dim mode As Byte
        Dim alssmode As Short
    End Structure
    Public GUI As String = "zh"
    Public var As String = "V1.0"
    Public mname As String = "批量节点设备工具"
    ' Devices connected Message
    Public gStartTime As Date
    ''' <summary>
    ''' Upper bound 100 means 101 entries, indices 0 to 100.
    ''' </summary>
    Public DevList(100) As DevMess
    Public Devnum As Short
    Public enstart As Boolean
    Public index As UInteger
End Module
