' STAND-IN console for the debugger engine (see SimulatedEngine): connects to DebugBar's pipe and
' takes commands typed at the console, such as stop, run, target-reset or
' write-memory 0x48000014 03000000, besides those that DebugBar sends.
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim theDevice As String = If(args.Length > 0, args(0), "STM32F030")
        Dim theEngine As New SimulatedEngine(AppContext.BaseDirectory, theDevice)
        Console.WriteLine("Connecting to DebugBar's pipe for " & theDevice & " ...")
        theEngine.Connect("DebugBar", Timeout.Infinite)
        Console.WriteLine("Connected. Commands: run, stop, target-reset, thread-info, read-registers, write-register N VALUE, read-memory ADDRESS COUNT, write-memory ADDRESS HEXBYTES, quit")
        Dim theServer As New Thread(AddressOf theEngine.Serve)
        theServer.IsBackground = True
        theServer.Start()
        Dim theLine As String = Console.ReadLine()
        While theLine IsNot Nothing AndAlso theLine <> "quit" AndAlso theServer.IsAlive
            theEngine.Handle(theLine)
            theLine = Console.ReadLine()
        End While
        theEngine.Disconnect()
    End Sub

End Module
