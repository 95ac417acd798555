Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real Form1 as a user does, on a bus file of its own for the stand-in adapter:
''' finds controls by name, clicks, and pumps the message loop. Message boxes are closed as they
''' open and their texts kept in Messages.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    Public ReadOnly Form As Form1
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Bus As String = IO.Path.GetTempFileName()
    Private WithEvents Closer As New Timer With {.Interval = 20}

    ''' <summary>
    ''' Form1 reads Settings.xml from Application.StartupPath, which Mono takes from the command
    ''' line; under the test host that is the host's folder, so point it at this assembly's.
    ''' </summary>
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv() As String) As Integer
    End Function

    ''' <summary>
    ''' Drive lines as in stubs/bus.txt; Nothing leaves ECAN_BUS unset (no adapter). Settings, when
    ''' given, is the Settings.xml the form reads in place of the built one.
    ''' </summary>
    Public Sub New(Optional ByVal drives As String = Nothing, Optional ByVal settings As String = Nothing)
        Dim exe = GetType(FormDriver).Assembly.Location
        If settings IsNot Nothing Then
            exe = IO.Directory.CreateDirectory(Bus & ".d").FullName & "/part.exe"
            IO.File.WriteAllText(Bus & ".d/Settings.xml", settings)
        End If
        mono_runtime_set_main_args(1, {exe})
        IO.File.WriteAllText(Bus, drives)
        Environment.SetEnvironmentVariable("ECAN_BUS", If(drives Is Nothing, Nothing, Bus))
        Closer.Start()
        Form = New Form1
        Form.Show()
        Pump(200)
    End Sub

    Public Function Ctl(Of T As Control)(ByVal name As String) As T
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Pump(ByVal ms As Integer)
        PumpUntil(Function() False, ms)
    End Sub

    Public Function PumpUntil(ByVal done As Func(Of Boolean), Optional ByVal ms As Integer = 120000) As Boolean
        Dim t = Date.Now.AddMilliseconds(ms)
        Do Until done()
            If Date.Now > t Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(2)
        Loop
        Return True
    End Function

    ''' <summary>Clicks and waits for the message box that ends the action; returns its text.</summary>
    Public Function ClickForMessage(ByVal b As Button) As String
        Dim n = Messages.Count
        b.PerformClick()
        PumpUntil(Function() Messages.Count > n)
        Return If(Messages.Count > n, Messages(n), Nothing)
    End Function

    ''' <summary>Clicks a button whose action shows no message and waits until the form is idle.</summary>
    Public Sub ClickAndWait(ByVal b As Button)
        b.PerformClick()
        Pump(100)
        PumpUntil(Function() Ctl(Of Button)("bt_SetID").Enabled)
        Pump(100)
    End Sub

    Public Function Scan(ByVal type As String, Optional ByVal baud As String = "250") As String
        Ctl(Of ComboBox)("cb_DevType").SelectedItem = type
        Ctl(Of ComboBox)("cmbBauteData").SelectedItem = baud
        Return ClickForMessage(Ctl(Of Button)("bt_StartCAN"))
    End Function

    ''' <summary>Each list row as "ID type SN nodeid".</summary>
    Public Function Rows() As String()
        Return Ctl(Of ListView)("LstDev").Items.Cast(Of ListViewItem).Select(Function(r) String.Join(" ", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
    End Function

    ''' <summary>The bus file's drive lines as the stand-in wrote them back.</summary>
    Public Function BusLines() As String()
        Return IO.File.ReadAllLines(Bus).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#")).ToArray()
    End Function

    Public Function RowControls(Of T As Control)() As T()
        Return Ctl(Of ListView)("LstDev").Controls.OfType(Of T).ToArray()
    End Function

    Private Sub Closer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Closer.Tick
        For Each f As Form In Application.OpenForms
            If f IsNot Form Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Pump(100)
        Closer.Stop()
        IO.File.Delete(Bus)
        If IO.Directory.Exists(Bus & ".d") Then IO.Directory.Delete(Bus & ".d", True)
    End Sub
End Class
