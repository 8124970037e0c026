''' <summary>
''' The application framework's main form. The real window, fMain, runs inside the Startup
''' handler; when it has closed, this form is run and ends the program at once, showing nothing.
''' </summary>
Public Class cDummy
    Inherits Form

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(False)
        Application.Exit()
    End Sub
End Class
