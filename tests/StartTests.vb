''' <summary>
''' Opens the form with no adapter and checks its start state: the types from Settings.xml with ALL
''' last, both baud boxes at 250, the title and a 16-pixel icon.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainWindowListsTypesFromSettingsAndBaudsAt250()
        Using d As New FormDriver
            Dim types = d.Ctl(Of ComboBox)("cb_DevType")
            Assert.Equal(New Object() {"262CABN", "262CBBN", "464CABN", "464CBBN", "488CABN", "488CBBN", "SP57M46N", "SP42M23N", "BL57M46N", "BL42M23N", "ALL"}, types.Items.Cast(Of Object).ToArray())
            Assert.Equal("250", d.Ctl(Of ComboBox)("cmbBauteData").Text)
            Assert.Equal("250", d.Ctl(Of ComboBox)("cmbSetBauteData").Text)
            Assert.Equal("批量节点设备工具V1.0", d.Form.Text)
            Assert.Equal(16, d.Form.Icon.Width)
        End Using
    End Sub
End Class
