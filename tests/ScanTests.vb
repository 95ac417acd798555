''' <summary>
''' Scans a bus of drives of several types through FormDriver and checks which rows appear, their
''' order and each row's controls. A drive is found only if its line's first word equals the value
''' in Settings.xml, as the second scan shows by changing both.
''' </summary>
Public Class ScanTests
    Private Const Bus As String =
        "00001234 00323632 4341424E 0001E240 9 250 0" & vbLf &
        "00001234 00343634 4341424E 00BC614E 3 250 0" & vbLf &
        "00001234 00323632 4341424E 00002710 5 250 0" & vbLf

    <Fact>
    Public Sub ScanListsEveryDriveOfTheChosenType()
        ' The added serial has its top bit set, so the search covers the full 32-bit range, and
        ' the row prints it unsigned as 2147483649.
        Using d As New FormDriver(Bus & "00001234 00323632 4341424E 80000001 7 250 0" & vbLf)
            Assert.Equal("扫描完毕!", d.Scan("262CABN"))
            ' The search halves the serial range breadth first, so the lower serial comes first.
            Assert.Equal({"5 ISM-262CABN GCS10000 5", "9 ISM-262CABN GCS123456 9", "7 ISM-262CABN GCS2147483649 7"}, d.Rows())
            Assert.Equal(3, d.RowControls(Of MyButtonTest)().Length)
            Assert.Equal(3, d.RowControls(Of MyButtonTest1)().Length)
            ' Each row gets a set button, a mark button and a command combo that starts on its
            ' first entry.
            Assert.Equal("电机使能", d.RowControls(Of ComboBox)()(0).Text)
        End Using
        ' A vendor ID wider than 16 bits.
        Dim settings = IO.File.ReadAllText(IO.Path.GetDirectoryName(GetType(Form1).Assembly.Location) & "/Settings.xml")
        Using d As New FormDriver("12345678 00323632 4341424E 00002710 5 250 0", settings.Replace("00001234", "12345678"))
            Assert.Equal("扫描完毕!", d.Scan("262CABN"))
            Assert.Equal({"5 ISM-262CABN GCS10000 5"}, d.Rows())
        End Using
    End Sub

    <Fact>
    Public Sub ScanErrorsNoAdapterNoDriveAtBaudNoDriveOfType()
        Using d As New FormDriver()
            Assert.Equal("打开设备失败!", d.Scan("262CABN"))
        End Using
        Using d As New FormDriver(Bus)
            ' At 500 no drive answers, which fails the scan; SP57M46N finds no drive of that type,
            ' which ends with an empty list.
            Assert.Equal("扫描设备失败！", d.Scan("262CABN", "500"))
            Assert.Equal("扫描完毕,未检测到设备!", d.Scan("SP57M46N"))
            Assert.Empty(d.Rows())
        End Using
    End Sub

    <Fact>
    Public Sub ScanAllListsDrivesOfTheFirstEightTypes()
        Using d As New FormDriver(Bus & "00001234 00535035 374D3436 00000457 12 250 0" & vbLf & "00001234 00424C35 374D3436 00000001 7 250 0" & vbLf)
            Assert.Equal("扫描完毕!", d.Scan("ALL"))
            ' The BL drive is left out, since ALL covers only the first eight types in the list.
            Assert.Equal({"5 ISM-262CABN GCS10000 5", "9 ISM-262CABN GCS123456 9", "3 ISM-464CABN GCS12345678 3", "12 ISM-SP57M46 GCS1111 12"}, d.Rows())
        End Using
    End Sub
End Class
