Imports System.IO

''' <summary>
''' DebugBar's side of the debug session. It serves the pipe that the debugger engine connects to,
''' logs what passes, follows the target's state, reads the CPU registers and the watched
''' peripherals when the target stops, and sends reset, thread-info and register writes.
''' </summary>
''' <remarks>
''' The lines, one command or reply each:
''' to the engine: target-reset, thread-info, read-registers, read-memory ADDRESS COUNT and
''' write-register NUMBER VALUE;
''' from the engine: device NAME, running, stopped, register NUMBER VALUE and memory ADDRESS HEXBYTES;
''' any other line is only logged.
''' </remarks>
Public Class IDBE

    Public Enum TargetStates
        Stopped
        Running
    End Enum

    Public Event LogMessage(ByVal strLogMessage As String)
    Public Event ConnectionStatus(ByVal Status As IDB_Pipe.ConnectionStates)
    Public Event TargetStatus(ByVal Status As TargetStates)
    Public Event RequestUIElements(ByRef theCPU As CPU, ByRef thePeripherals As cPeripherals)

    ''' <summary>
    ''' The engine's register numbers are the positions here; R11 is also shown as the frame pointer.
    ''' </summary>
    Private Shared ReadOnly sRegisterKeys As String() = {"R0", "R1", "R2", "R3", "R4", "R5", "R6", "R7", "R8", "R9", "R10", "R11", "R12",
        "R13(SP)", "R14(LR)", "R15(PC)", "APSR", "PRIMASK", "BASEPRI", "FAULTMASK"}
    Private Const cFramePointer As Integer = 11

    Private WithEvents mPipe As New IDB_Pipe
    Private ReadOnly mLogFile As StreamWriter
    Private mCPU As CPU
    Private mPeripherals As cPeripherals
    Private ReadOnly mRegisterLinks As New List(Of LinkRegisterToUI)
    Private ReadOnly mWatched As New List(Of LinkPeripheralToUI)
    Private mTargetState As TargetStates = TargetStates.Running
    ''' <summary>
    ''' Set once the window has handed its controls over; the code that touches them runs only then.
    ''' </summary>
    Private mShowsTarget As Boolean = False

    Public Sub New(ByVal logFile As StreamWriter)
        mLogFile = logFile
    End Sub

    ''' <summary>
    ''' Asks the window, when one listens, for the controls that show the target, and starts the pipe.
    ''' </summary>
    Public Sub Init()
        For theNumber As Integer = 0 To sRegisterKeys.Length - 1
            mRegisterLinks.Add(New LinkRegisterToUI With {.Number = theNumber, .Key = sRegisterKeys(theNumber)})
        Next
        mRegisterLinks.Add(New LinkRegisterToUI With {.Number = cFramePointer, .Key = "R11(FP)"})
        If RequestUIElementsEvent IsNot Nothing Then LinkUI()
        mPipe.Start()
    End Sub

    Private Sub LinkUI()
        RaiseEvent RequestUIElements(mCPU, mPeripherals)
        For Each theLink As LinkRegisterToUI In mRegisterLinks
            theLink.RegisterControl = mCPU.RegisterInUI(theLink.Key)
        Next
        AddHandler mCPU.UpdateTargetRegister, AddressOf WriteRegister
        AddHandler mPeripherals.ControlPeripheralWatch, AddressOf HandlePeripheralWatch
        mShowsTarget = True
    End Sub

    Public Sub Close()
        mPipe.Stop()
    End Sub

    Public Sub Reset()
        Send("target-reset")
    End Sub

    Public Sub GetThreadInfo()
        Send("thread-info")
    End Sub

    ''' <summary>
    ''' Sends an edit that the CPU raises for one of its registers to the engine.
    ''' </summary>
    Public Sub WriteRegister(ByVal registerKey As String, ByVal registerValue As String)
        Dim theLink As LinkRegisterToUI = mRegisterLinks.Find(Function(x) x.Key = registerKey)
        If theLink IsNot Nothing Then Send(String.Format("write-register {0} {1}", theLink.Number, registerValue))
    End Sub

    Private Sub HandlePeripheralWatch(ByRef thePeripheral As LinkPeripheralToUI, ByVal AddMe As Boolean)
        SyncLock mWatched
            mWatched.Remove(thePeripheral)
            If AddMe Then mWatched.Add(thePeripheral)
        End SyncLock
        If AddMe AndAlso mTargetState = TargetStates.Stopped Then ReadPeripheral(thePeripheral)
    End Sub

    Private Sub ReadPeripheral(ByVal thePeripheral As LinkPeripheralToUI)
        Send(String.Format("read-memory 0x{0:X8} {1}", thePeripheral.AddressLower, thePeripheral.AddressUpper - thePeripheral.AddressLower + 1))
    End Sub

    Private Sub Send(ByVal theLine As String)
        If mPipe.Send(theLine) Then
            Log("IDBE< " & theLine)
        Else
            Log("Not connected to IDBE, not sent: " & theLine)
        End If
    End Sub

    Private Sub Log(ByVal theMessage As String)
        SyncLock mLogFile
            mLogFile.WriteLine(theMessage)
            mLogFile.Flush()
        End SyncLock
        RaiseEvent LogMessage(theMessage)
    End Sub

    Private Sub HandleConnectionStatus(ByVal Status As IDB_Pipe.ConnectionStates) Handles mPipe.ConnectionStatus
        Log("Pipe state " & Status.ToString())
        RaiseEvent ConnectionStatus(Status)
    End Sub

    Private Sub HandleLine(ByVal theLine As String) Handles mPipe.LineReceived
        Log("IDBE> " & theLine)
        Dim theWords As String() = theLine.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If theWords.Length = 0 Then Return
        Try
            HandleReply(theWords)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is IndexOutOfRangeException
            Log("Unreadable line from IDBE: " & theLine)
        End Try
    End Sub

    Private Sub HandleReply(ByVal theWords As String())
        Select Case theWords(0)
            Case "device"
                If mShowsTarget Then ShowDevice(theWords(1))
            Case "running"
                mTargetState = TargetStates.Running
                RaiseEvent TargetStatus(mTargetState)
            Case "stopped"
                mTargetState = TargetStates.Stopped
                RaiseEvent TargetStatus(mTargetState)
                Send("read-registers")
                SyncLock mWatched
                    mWatched.ForEach(AddressOf ReadPeripheral)
                End SyncLock
            Case "register"
                If mShowsTarget Then ShowRegister(CInt(theWords(1)), theWords(2))
            Case "memory"
                If mShowsTarget Then ShowMemory(Convert.ToUInt32(theWords(1), 16), Convert.FromHexString(theWords(2)))
        End Select
    End Sub

    Private Sub ShowDevice(ByVal theDeviceName As String)
        mPeripherals.LoadDevice(theDeviceName)
    End Sub

    Private Sub ShowRegister(ByVal theNumber As Integer, ByVal theValue As String)
        For Each theLink As LinkRegisterToUI In mRegisterLinks
            If theLink.Number = theNumber AndAlso theLink.RegisterControl IsNot Nothing Then theLink.RegisterControl.Value = theValue
        Next
    End Sub

    ''' <summary>
    ''' Each register of a watched peripheral inside the block takes up to four bytes from its
    ''' address, low byte first.
    ''' </summary>
    Private Sub ShowMemory(ByVal theAddress As UInt32, ByVal theBytes As Byte())
        Dim theLinks As LinkPeripheralToUI()
        SyncLock mWatched
            theLinks = mWatched.ToArray()
        End SyncLock
        For Each theLink As LinkPeripheralToUI In theLinks
            For Each theRegister As ioRegister In theLink.DisplayControl.Registers
                Dim theOffset As Long = CLng(theRegister.Address) - theAddress
                If theOffset >= 0 AndAlso theOffset < theBytes.Length Then
                    Dim theValue As UInt32 = 0
                    For i As Integer = CInt(Math.Min(3, theBytes.Length - 1 - theOffset)) To 0 Step -1
                        theValue = (theValue << 8) Or theBytes(CInt(theOffset) + i)
                    Next
                    theRegister.Value = String.Format("0x{0:X8}", theValue)
                End If
            Next
        Next
    End Sub

End Class
