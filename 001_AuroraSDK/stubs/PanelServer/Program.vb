' Stand-in for the communication server and the panels: the program that runs Server until
' Enter is pressed (or, without a console, until it is stopped). Argument: the poll interval in
' milliseconds (default 200). The store is the one of the .config's connection string Aurora.
Module Program

    Sub Main(args As String())
        Dim interval = 200
        If args.Length > 0 Then Integer.TryParse(args(0), interval)
        Using server As New Server(interval)
            server.Start()
            Console.WriteLine("Panel stand-in running (poll every {0} ms). Press Enter to stop.", interval)
            If Console.IsInputRedirected Then
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            Else
                Console.ReadLine()
            End If
        End Using
    End Sub

End Module
