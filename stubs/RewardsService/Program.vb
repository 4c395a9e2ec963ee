' Stand-in for the rewards web service, for runs on this machine: serves http://127.0.0.1:PORT/ until it is stopped.
' Usage: dotnet run --project stubs/RewardsService -- [PORT]   (5080 when none is given)
Module Program

    Sub Main(ByVal args As String())
        Dim intPort As Integer = If(args.Length > 0, Integer.Parse(args(0)), 5080)
        Dim rsServer As New RewardsServer(intPort)
        rsServer.Start()
        Console.WriteLine("Rewards service stand-in listening on http://127.0.0.1:" & intPort & "/ (Ctrl+C stops it)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
