Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports DebugBar
Imports EngineStandIn
Imports Xunit

''' <summary>
''' IDBE and its pipe with the engine stand-in on the other end, without the window: IDBE gets no
''' CPU or peripheral controls.
''' </summary>
Public Class IDBETests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh instance, so the log file, queues, debugger and engine are new for
    ''' every test. The fields start in this order, so the writer exists before IDBE takes it.
    ''' </summary>
    Private ReadOnly mLogFile As String = Path.GetTempFileName()
    Private ReadOnly mLogWriter As New StreamWriter(mLogFile)
    ''' <summary>
    ''' Events from IDBE are queued here so the test thread can wait for each one in turn, with a
    ''' timeout.
    ''' </summary>
    Private ReadOnly mLog As New BlockingCollection(Of String)
    Private ReadOnly mStates As New BlockingCollection(Of IDB_Pipe.ConnectionStates)
    Private ReadOnly mTargetStates As New BlockingCollection(Of IDBE.TargetStates)
    Private WithEvents mDebugger As New IDBE(mLogWriter)
    ''' <summary>
    ''' Throws FileNotFoundException when the STM32F030 device file is not beside the test binaries.
    ''' </summary>
    Private ReadOnly mEngine As New SimulatedEngine(AppContext.BaseDirectory, "STM32F030")

    Private Sub OnLog(theMessage As String) Handles mDebugger.LogMessage
        mLog.Add(theMessage)
    End Sub

    Private Sub OnConnection(theState As IDB_Pipe.ConnectionStates) Handles mDebugger.ConnectionStatus
        mStates.Add(theState)
    End Sub

    Private Sub OnTarget(theState As IDBE.TargetStates) Handles mDebugger.TargetStatus
        mTargetStates.Add(theState)
    End Sub

    ''' <summary>
    ''' TryTake gives up after 5000 ms and returns False, which fails the test with the message
    ''' instead of hanging.
    ''' </summary>
    Private Shared Function NextOf(Of T)(items As BlockingCollection(Of T)) As T
        Dim theItem As T
        Assert.True(items.TryTake(theItem, 5000), "nothing came within 5 s")
        Return theItem
    End Function

    ''' <summary>
    ''' Reads the log until a line starts with theStart.
    ''' </summary>
    Private Function LogLine(theStart As String) As String
        ' Lines before the match are taken and lost, so later calls only see what came after it.
        Dim theLine As String = NextOf(mLog)
        While Not theLine.StartsWith(theStart)
            theLine = NextOf(mLog)
        End While
        Return theLine
    End Function

    ''' <summary>
    ''' Order matters here. The pipe must be waiting before the engine's Connect, which throws
    ''' TimeoutException after 5000 ms. Serve runs on a background thread so that answers to IDBE
    ''' keep flowing while the test drives both sides.
    ''' </summary>
    Private Sub ConnectEngine()
        mDebugger.Init()
        Assert.Equal(IDB_Pipe.ConnectionStates.CONNECTION_THREAD_CREATED, NextOf(mStates))
        Assert.Equal(IDB_Pipe.ConnectionStates.CONNECTION_WAIT_FOR_IDB, NextOf(mStates))
        mEngine.Connect(IDB_Pipe.PipeName, 5000)
        Dim theServer As New Thread(AddressOf mEngine.Serve)
        theServer.IsBackground = True
        theServer.Start()
        Assert.Equal(IDB_Pipe.ConnectionStates.CONNECTION_PIPE_CONNECTED, NextOf(mStates))
    End Sub

    <Fact>
    Public Sub EngineConnectsAndTheRegistersAreReadWhenTheTargetStops()
        ConnectEngine()
        ' On connecting, the engine sends its device name and then "stopped", which IDBE reports
        ' as the Stopped state.
        Assert.Equal("IDBE> device STM32F030", LogLine("IDBE> device"))
        Assert.Equal(IDBE.TargetStates.Stopped, NextOf(mTargetStates))
        Assert.Equal("IDBE< read-registers", LogLine("IDBE< read-registers"))
        ' The engine's reset puts SP at the end of RAM, so register 13 is the RAM start plus the
        ' RAM size from the device file.
        Assert.Equal("IDBE> register 13 0x20001000", LogLine("IDBE> register 13"))

        ' Handle runs on the test thread beside Serve, and the engine's send lock keeps their
        ' reply lines whole.
        mEngine.Handle("run")
        Assert.Equal(IDBE.TargetStates.Running, NextOf(mTargetStates))
        mEngine.Handle("stop")
        Assert.Equal(IDBE.TargetStates.Stopped, NextOf(mTargetStates))

        ' When the engine goes away the pipe waits for it again.
        mEngine.Disconnect()
        Assert.Equal(IDB_Pipe.ConnectionStates.CONNECTION_WAIT_FOR_IDB, NextOf(mStates))
        mDebugger.Reset()
        Assert.Equal("Not connected to IDBE, not sent: target-reset", LogLine("Not connected"))
    End Sub

    <Fact>
    Public Sub ResetThreadsAndARegisterWriteReachTheEngine()
        ConnectEngine()
        mDebugger.WriteRegister("R15(PC)", "0x08000100")
        Assert.Equal("IDBE> register 15 0x08000100", LogLine("IDBE> register 15 0x08000100"))
        Assert.Equal(&H8000100UI, mEngine.Register(15))
        ' Decimal 1234 comes back in hex: 4 × 256 + 13 × 16 + 2 = 0x4D2.
        mDebugger.WriteRegister("R11(FP)", "1234")
        Assert.Equal("IDBE> register 11 0x000004D2", LogLine("IDBE> register 11 0x000004D2"))

        mDebugger.GetThreadInfo()
        Assert.Equal("IDBE> thread 1 main at 0x08000100 (stopped)", LogLine("IDBE> thread"))

        mDebugger.Reset()
        Assert.Equal("IDBE> reset done", LogLine("IDBE> reset"))
        ' The engine's reset puts PC back at the flash start.
        Assert.Equal(&H8000000UI, mEngine.Register(15))
        mDebugger.Close()
        Assert.Contains("IDBE< target-reset", File.ReadAllText(mLogFile))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mDebugger.Close()
        mLogWriter.Dispose()
    End Sub
End Class
