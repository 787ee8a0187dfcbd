' Starts the card terminal stand-in: CardTerminal.exe [port, 2050 by default] [sale limit].
Module Program
    Sub Main(args As String())
        Dim terminal As New GpeTerminal(If(args.Length > 0, CInt(args(0)), 2050),
                                        If(args.Length > 1, CDec(args(1)), CType(Nothing, Decimal?)))
        terminal.Start()
        Console.WriteLine("Card terminal stand-in listening on 127.0.0.1:{0}{1}. Ctrl+C stops it.", terminal.Port,
                          If(args.Length > 1, ", sales above " & args(1) & " declined", ""))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
