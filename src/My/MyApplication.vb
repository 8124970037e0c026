' Startup handler that creates a visual style context held in a shared field, processes pending
' messages, registers a global handler for unhandled exceptions, and then runs the main form's
' message loop.
Imports System.Resources

Namespace My

    Partial Friend Class MyApplication

        'Set up visual styles
        Private Shared VSContext As Skybound.VisualStyles.VisualStyleContext


        Public Sub HandleStartup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' Keeping the context in a shared field keeps it referenced for the whole run of the
            ' application.
            VSContext = Skybound.VisualStyles.VisualStyleContext.Create

            My.Application.DoEvents()

            'Catches all unhandled exceptions
            UnhandledExceptionManager.AddHandler(False)

            'Run the main form
            System.Windows.Forms.Application.Run(fMain)

            
        End Sub
    End Class
End Namespace
