''' <summary>
''' The application framework's main form. The real window, fMain, runs inside the Startup
''' handler; when it has closed, this form is run and ends the program at once, showing nothing.
''' </summary>
Public Class cDummy
    Inherits Form

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(False)
        If value And Not IsHandleCreated Then
            ' Closing once the message loop runs ends that loop, and with it the program.
            CreateHandle()
            BeginInvoke(New MethodInvoker(AddressOf Close))
        End If
    End Sub
End Class
