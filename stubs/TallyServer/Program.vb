' Starts the stand-in for Tally's XML server: the port, then the companies it has open, the
' first being the active one. It serves until the process is stopped.
Module Program

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: TallyServer <port> <company> [<company> ...]")
            Environment.Exit(2)
        End If
        Dim server As New TallyXmlServer(args.Skip(1))
        server.Start(CInt(args(0)))
        Console.WriteLine("Tally XML server stand-in listening on http://localhost:" & args(0) & "/ with " & String.Join(", ", args.Skip(1)))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
