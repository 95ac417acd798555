''' <summary>
''' Two Button subclasses that turn a click into a custom parameterless event and record a number
''' beforehand in a public field, so a handler can read BtNo or BtNo1 to tell which button fired;
''' BtPtr is set to the button itself in the constructor.
''' </summary>
Public Class MyButtonTest
    Inherits Button
    Public BtPtr As MyButtonTest
    Public BtNo As Long

    Sub New()
        Me.BtPtr = Me
    End Sub

    Public Event MyEventMouseClick()
    Public Sub RaiseMyEventMouseClick(ByVal No As Int64)
        Me.BtNo = No
        RaiseEvent MyEventMouseClick()
    End Sub

    ''' <summary>
    ''' Feeds the current number back into RaiseMyEventMouseClick, which stores it unchanged and
    ''' raises MyEventMouseClick.
    ''' </summary>
    Private Sub MyButton_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        BtPtr.RaiseMyEventMouseClick(BtNo)
    End Sub

End Class

''' <summary>
''' Same pattern as MyButtonTest, with the number kept in BtNo1 and the event named
''' MyEventMouseClick1.
''' </summary>
Public Class MyButtonTest1
    Inherits Button
    Public BtPtr As MyButtonTest1
    Public BtNo1 As Long

    Sub New()
        Me.BtPtr = Me
    End Sub

    Public Event MyEventMouseClick1()
    Public Sub RaiseMyEventMouseClick(ByVal No As Int64)
        Me.BtNo1 = No
        RaiseEvent MyEventMouseClick1()
    End Sub

    Private Sub MyButton_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        BtPtr.RaiseMyEventMouseClick(BtNo1)
    End Sub

End Class
