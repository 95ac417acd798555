Public Class JobTests
    Private Const Serial10000 As String = "00001234 00323632 4341424E 00002710 "
    Private Const Serial123456 As String = "00001234 00323632 4341424E 0001E240 "
    ''' <summary>
    ''' The drive with the larger serial comes first in the file, yet the scan lists the
    ''' serial-10000 drive first.
    ''' </summary>
    Private Const Bus As String = Serial123456 & "9 250 0" & vbLf & Serial10000 & "5 250 0" & vbLf
    Private Const Done As String = "分配完成,电机重新上电后生效!"

    <Fact>
    Public Sub AutoAssignStoresRowNumbersShownByTheNextScan()
        Using d As New FormDriver(Bus)
            d.Scan("262CABN")
            Assert.Equal(Done, d.ClickForMessage(d.Ctl(Of Button)("bt_SetID")))
            ' Auto-assign numbers drives by their list row, not by file order: the serial-10000
            ' drive, listed first, gets node 1 and the other gets 2.
            Assert.Equal({Serial123456 & "2 250 0", Serial10000 & "1 250 0"}, d.BusLines())
            Assert.Equal("扫描完毕!", d.Scan("262CABN"))
            Assert.Equal({"1 ISM-262CABN GCS10000 1", "2 ISM-262CABN GCS123456 2"}, d.Rows())
            ' With the adapter gone no drive answers; the buttons come back after the timeout.
            ECan.ECANDll.CanClose(0)
            Assert.Equal("分配失败,操作超时", d.ClickForMessage(d.Ctl(Of Button)("bt_SetID")))
            d.Pump(100)
            ' Both action buttons must be enabled again after the failure, or the form would stay
            ' locked.
            Assert.True(d.Ctl(Of Button)("bt_SetID").Enabled And d.Ctl(Of Button)("bt_SetBaud").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SetBaudStoresTheRateAndTheDrivesMoveToIt()
        Using d As New FormDriver(Bus)
            d.Scan("262CABN")
            d.Ctl(Of ComboBox)("cmbSetBauteData").SelectedItem = "500"
            Assert.Equal(Done, d.ClickForMessage(d.Ctl(Of Button)("bt_SetBaud")))
            Assert.Equal({Serial123456 & "9 500 0", Serial10000 & "5 500 0"}, d.BusLines())
            ' A scan at the old rate now finds nothing, since the drives answer only at 500.
            Assert.Equal("扫描设备失败！", d.Scan("262CABN", "250"))
            Assert.Equal("扫描完毕!", d.Scan("262CABN", "500"))
            Assert.Equal(2, d.Rows().Length)
        End Using
    End Sub

    <Fact>
    Public Sub NodeIdEditBoxTakesOnly1To127AndActionsNeedAScan()
        Using d As New FormDriver(Bus)
            ' Both actions refuse to run until a scan has filled the list.
            Assert.Equal("请先扫描设备！", d.ClickForMessage(d.Ctl(Of Button)("bt_SetID")))
            Assert.Equal("请先扫描设备！", d.ClickForMessage(d.Ctl(Of Button)("bt_SetBaud")))
            d.Scan("262CABN")
            Dim list = d.Ctl(Of ListView)("LstDev")
            Dim box = d.Ctl(Of TextBox)("txtEditPara")
            list.Items(0).Selected = True
            ' The edit box opens over the selected row, holding its node ID, here 5.
            Raise(list, "OnDoubleClick", EventArgs.Empty)
            Assert.True(box.Visible)
            Assert.Equal("5", box.Text)
            box.Text = "42"
            Assert.Equal("42", list.Items(0).SubItems(3).Text)
            ' Out-of-range input, including empty and 0, brings up the range message and puts back
            ' the last valid text, so both the box and the row keep 42.
            For Each bad In {"200", "", "0"}
                Dim n = d.Messages.Count
                box.Text = bad
                d.PumpUntil(Function() d.Messages.Count > n, 5000)
                Assert.Equal("请输入1~127范围内数据", d.Messages.Last())
                Assert.Equal("42", box.Text)
                Assert.Equal("42", list.Items(0).SubItems(3).Text)
            Next
            ' Down in the box moves the selection to the next row, and Enter on the list reopens
            ' the box with that row's node ID 9. Enter in the box closes it by moving it to Top
            ' 1000.
            Raise(box, "OnKeyUp", New KeyEventArgs(Keys.Down))
            Assert.True(list.Items(1).Selected)
            Assert.False(list.Items(0).Selected)
            Raise(list, "OnKeyUp", New KeyEventArgs(Keys.Enter))
            Assert.Equal("9", box.Text)
            Raise(box, "OnKeyUp", New KeyEventArgs(Keys.Up))
            Assert.True(list.Items(0).Selected)
            Raise(box, "OnKeyUp", New KeyEventArgs(Keys.Enter))
            Assert.Equal(1000, box.Top)
        End Using
    End Sub

    <Fact>
    Public Sub RowSetStoresOnlyThatDrivesNodeId()
        Using d As New FormDriver(Bus)
            d.Scan("262CABN")
            d.Ctl(Of ListView)("LstDev").Items(0).SubItems(3).Text = "42"
            ' Only the first row's node ID is edited, and only that drive's line changes, to 42.
            Assert.Equal(Done, d.ClickForMessage(d.RowControls(Of MyButtonTest)()(0)))
            Assert.Equal({Serial123456 & "9 250 0", Serial10000 & "42 250 0"}, d.BusLines())
        End Using
    End Sub

    <Fact>
    Public Sub RowMarkSendsEnableOrReverseAndUnmarkSends200()
        Using d As New FormDriver(Bus)
            d.Scan("262CABN")
            Dim marks = d.RowControls(Of MyButtonTest1)()
            ' The second row's command combo takes its second entry, so the two marks send
            ' different codes: 201 for the first row, 202 for the second.
            d.RowControls(Of ComboBox)()(1).SelectedIndex = 1
            d.ClickAndWait(marks(0))
            Assert.Equal("取消标记", marks(0).Text)
            d.ClickAndWait(marks(1))
            Assert.Equal({Serial123456 & "9 250 202", Serial10000 & "5 250 201"}, d.BusLines())
            d.ClickAndWait(marks(0))
            Assert.Equal("标记", marks(0).Text)
            ' Unmarking the first row writes 200 into its drive's line.
            Assert.Equal(Serial10000 & "5 250 200", d.BusLines()(1))
            ' Marking and unmarking show no message box; the only one kept is from the scan.
            Assert.Equal({"扫描完毕!"}, d.Messages)
        End Using
    End Sub

    Private Shared Sub Raise(ByVal c As Control, ByVal onEvent As String, ByVal e As EventArgs)
        ' Calls Control's protected On method by name through reflection, so the control's own
        ' handlers run as if the event had occurred.
        GetType(Control).GetMethod(onEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub
End Class
