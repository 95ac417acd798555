Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real Form1 as a user does: finds controls by name, clicks, and pumps the message
''' loop. Message boxes are closed as they open and their texts kept in Messages.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    Public ReadOnly Form As New Form1
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents Closer As New Timer With {.Interval = 20}

    ''' <summary>
    ''' Form1 reads Settings.xml from Application.StartupPath, which Mono takes from the command
    ''' line; under the test host that is the host's folder, so point it at this assembly's.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv() As String) As Integer
    End Function

    Public Sub New()
        mono_runtime_set_main_args(1, {GetType(FormDriver).Assembly.Location})
        Closer.Start()
        Form.Show()
        Pump(200)
    End Sub

    Public Function Ctl(Of T As Control)(ByVal name As String) As T
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Pump(ByVal ms As Integer)
        Dim t = Date.Now.AddMilliseconds(ms)
        Do While Date.Now < t
            Application.DoEvents()
            Threading.Thread.Sleep(2)
        Loop
    End Sub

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
        Closer.Stop()
        Form.Close()
        Pump(50)
    End Sub
End Class
