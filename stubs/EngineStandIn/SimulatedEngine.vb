' STAND-IN: this is not the debugger engine. It stands for the engine that connects to DebugBar's
' pipe during a debug session, and serves a simulated Cortex-M target: R0 to R12, SP, LR, PC, APSR,
' PRIMASK, BASEPRI and FAULTMASK, memory at the peripheral addresses of a device file, register and
' memory writes, run and stop, reset and a thread list. It names its device to DebugBar.
Imports System.IO
Imports System.IO.Pipes
Imports DebugBar.SVD

Public Class SimulatedEngine

    ''' <summary>
    ''' A register's number is its position here.
    ''' </summary>
    Public Shared ReadOnly RegisterNames As String() = {"R0", "R1", "R2", "R3", "R4", "R5", "R6", "R7", "R8", "R9", "R10", "R11", "R12",
        "SP", "LR", "PC", "APSR", "PRIMASK", "BASEPRI", "FAULTMASK"}

    Private ReadOnly mDevice As New XMLReader
    Private ReadOnly mRegisters(RegisterNames.Length - 1) As UInt32
    ''' <summary>
    ''' One block of memory for each peripheral, by its base address, as long as its address range.
    ''' </summary>
    Private ReadOnly mMemory As New SortedList(Of UInt32, Byte())
    Private ReadOnly mSendLock As New Object
    Private mWriter As StreamWriter
    Private mReader As StreamReader
    Private mRunning As Boolean

    Public Sub New(deviceFolder As String, deviceName As String)
        If Not mDevice.ReadCpuDescriptor(deviceFolder, deviceName, "", "") Then Throw New FileNotFoundException("No device file for " & deviceName)
        Reset()
    End Sub

    Public ReadOnly Property Register(number As Integer) As UInt32
        Get
            Return mRegisters(number)
        End Get
    End Property

    Public ReadOnly Property Running As Boolean
        Get
            Return mRunning
        End Get
    End Property

    ''' <summary>
    ''' Connects to DebugBar's pipe and names the device and the target's state.
    ''' </summary>
    Public Sub Connect(pipeName As String, timeoutMilliseconds As Integer)
        Dim thePipe As New NamedPipeClientStream(".", pipeName, PipeDirection.InOut, PipeOptions.Asynchronous)
        thePipe.Connect(timeoutMilliseconds)
        mReader = New StreamReader(thePipe)
        mWriter = New StreamWriter(thePipe)
        mWriter.AutoFlush = True
        Send("device " & mDevice.getDeviceName())
        Send(If(mRunning, "running", "stopped"))
    End Sub

    ''' <summary>
    ''' Answers DebugBar's lines until it closes the pipe.
    ''' </summary>
    Public Sub Serve()
        Try
            Dim theLine As String = mReader.ReadLine()
            While theLine IsNot Nothing
                Handle(theLine)
                theLine = mReader.ReadLine()
            End While
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub Disconnect()
        SyncLock mSendLock
            mWriter.Dispose()
            mWriter = Nothing
        End SyncLock
    End Sub

    Private Sub Send(theLine As String)
        SyncLock mSendLock
            mWriter?.WriteLine(theLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' After a reset the target is stopped at the flash start with the stack at the top of RAM, and
    ''' its peripherals read 0.
    ''' </summary>
    Private Sub Reset()
        Dim start As UInt32, size As UInt32
        Array.Clear(mRegisters)
        mDevice.getMemorySpace(XMLReader.MemoryTypes.eRam, start, size)
        mRegisters(13) = start + size
        mRegisters(14) = &HFFFFFFFFUI
        mDevice.getMemorySpace(XMLReader.MemoryTypes.eFlash, start, size)
        mRegisters(15) = start
        mMemory.Clear()
        For thisPeripheral As Integer = 0 To CInt(mDevice.PeripheralCount) - 1
            mMemory(mDevice.getPeripheralBaseAddress(thisPeripheral)) = New Byte(CInt(mDevice.getPeripheralSize(thisPeripheral)) - 1) {}
        Next
        mRunning = False
    End Sub

    ''' <summary>
    ''' The block that holds the whole range, or Nothing.
    ''' </summary>
    Private Function FindBlock(address As UInt32, count As Integer, ByRef offset As Integer) As Byte()
        For Each theBlock As KeyValuePair(Of UInt32, Byte()) In mMemory
            If address >= theBlock.Key AndAlso CLng(address) + count <= CLng(theBlock.Key) + theBlock.Value.Length Then
                offset = CInt(address - theBlock.Key)
                Return theBlock.Value
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ParseNumber(theText As String) As UInt32
        If theText.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToUInt32(theText, 16)
        Return UInt32.Parse(theText)
    End Function

    ''' <summary>
    ''' Carries out one command, from DebugBar or typed at the console, and sends the replies.
    ''' </summary>
    Public Sub Handle(theLine As String)
        Dim theWords As String() = theLine.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If theWords.Length = 0 Then Return
        Try
            Select Case theWords(0)
                Case "run"
                    mRunning = True
                    Send("running")
                Case "stop"
                    mRunning = False
                    Send("stopped")
                Case "target-reset"
                    Reset()
                    Send("reset done")
                    Send("stopped")
                Case "thread-info"
                    Send(String.Format("thread 1 main at 0x{0:X8} ({1})", mRegisters(15), If(mRunning, "running", "stopped")))
                Case "read-registers"
                    For theNumber As Integer = 0 To mRegisters.Length - 1
                        Send(String.Format("register {0} 0x{1:X8}", theNumber, mRegisters(theNumber)))
                    Next
                Case "write-register"
                    Dim theNumber As Integer = Array.IndexOf(RegisterNames, theWords(1).ToUpper())
                    If theNumber < 0 Then theNumber = CInt(theWords(1))
                    mRegisters(theNumber) = ParseNumber(theWords(2))
                    Send(String.Format("register {0} 0x{1:X8}", theNumber, mRegisters(theNumber)))
                Case "read-memory", "write-memory"
                    Dim theAddress As UInt32 = ParseNumber(theWords(1))
                    Dim theData As Byte() = If(theWords(0) = "write-memory", Convert.FromHexString(theWords(2)), New Byte(CInt(ParseNumber(theWords(2))) - 1) {})
                    Dim theOffset As Integer
                    Dim theBlock As Byte() = FindBlock(theAddress, theData.Length, theOffset)
                    If theBlock Is Nothing Then
                        Send(String.Format("error no memory at 0x{0:X8}", theAddress))
                    Else
                        If theWords(0) = "write-memory" Then
                            Array.Copy(theData, 0, theBlock, theOffset, theData.Length)
                        Else
                            Array.Copy(theBlock, theOffset, theData, 0, theData.Length)
                        End If
                        Send(String.Format("memory 0x{0:X8} {1}", theAddress, Convert.ToHexString(theData)))
                    End If
                Case Else
                    Send("error unknown command " & theWords(0))
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is OverflowException
            Send("error " & theLine)
        End Try
    End Sub

End Class
