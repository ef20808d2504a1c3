' Starts the prober stand-in (ProberStandIn.vb) as a program of its own.
Module Program

    Sub Main(ByVal asArgs() As String)
        If asArgs.Length < 3 Then
            Console.WriteLine("usage: ProberStandIn.exe <Access|AccessUSB|AccessII1Pin|Custom|THP> <serial number> <port>")
            Environment.Exit(2)
        End If
        Dim oStandIn As New ProberStandIn(asArgs(0), asArgs(1))
        Console.WriteLine("prober stand-in " & asArgs(0) & " " & asArgs(1) & " on 127.0.0.1:" & oStandIn.Start(CInt(asArgs(2))))
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
