' Starts the eBay and vendor stand-in server (see StandInServer.vb) on 127.0.0.1, at the port
' given as the first argument (8080 when none), with the data file beside the program.
Module Program
    Sub Main(ByVal Args As String())
        Dim Port As Integer = If(Args.Length > 0, CInt(Args(0)), 8080)
        Dim Server As New StandInServer(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInData.txt"))
        Console.WriteLine("eBay stand-in listening on 127.0.0.1:" & Server.Start(Port))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
