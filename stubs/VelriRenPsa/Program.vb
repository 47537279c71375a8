' Stand-in for the VelriRen PSA web API: starts PsaServer from the command line (PORT DATAFILE).
Module Program
    Sub Main(args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: VelriRenPsa PORT DATAFILE")
            Environment.Exit(2)
        End If
        Dim server As New PsaServer()
        server.Start(Integer.Parse(args(0)), args(1))
        Console.WriteLine("VelriRen PSA stand-in listening on http://127.0.0.1:{0}/ (Ctrl+C stops it)", args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
