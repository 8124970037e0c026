Imports System.IO

''' <summary>
''' Writes every unhandled exception to a dated file in Logs\ and reports its message, on the
''' console for a console program, else in a window. A UI-thread exception leaves the program
''' running.
''' </summary>
Public Class UnhandledExceptionManager
    Private Shared ConsoleApp As Boolean

    Public Shared Sub [AddHandler](ByVal blnConsoleApp As Boolean)
        ConsoleApp = blnConsoleApp
        AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
    End Sub

    Private Shared Sub ThreadExceptionHandler(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        Report(e.Exception)
    End Sub

    Private Shared Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Report(CType(e.ExceptionObject, Exception))
    End Sub

    Private Shared Sub Report(ByVal ex As Exception)
        Dim FileName As String = "Logs\" & Format(Now, "yyyy MMM dd (hh.mm.ss tt)") & " Exception.txt"
        Try
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Logs")
            File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & FileName, ex.ToString())
        Catch
        End Try

        If ConsoleApp Then
            Console.Error.WriteLine("JustDeals has met an error: " & ex.Message & " (saved at " & FileName & ")")
        Else
            MessageBox.Show("JustDeals has met an error: " & ex.Message & vbCrLf & "The details have been saved at " & FileName, "JustDeals", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
