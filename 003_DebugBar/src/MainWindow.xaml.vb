' Runs a small draggable WPF tool window that hosts an IDBE debugger engine and shows its log,
' connection state and target state. On initialization it opens a temp log file, restores the
' saved window geometry, creates and initializes the engine with that log, and starts a background
' thread that watches for a running Codeblocks process. Engine events arrive on other threads and
' are passed with Dispatcher.Invoke to UI-thread handlers that add log lines or swap status
' images. Closing stops and joins the watcher before closing the engine and the log, then saves
' the geometry.
Imports DebugBar.SVD
Imports System.Threading
Imports System.IO.Pipes
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media


''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Public Const WM_CLOSE As Integer = &H10

    <DllImport("user32.dll", EntryPoint:="PostMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function PostMessage(hwnd As Integer, wMsg As Integer, wParam As Integer, lParam As Integer) As Integer

    End Function

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The engine raises RequestUIElements with ByRef arguments, and assigning them here hands it
    ''' the register control's CPU model and the peripherals control.
    ''' </summary>
    Private Sub HandleRequestUIElements(ByRef theCPU As CPU, ByRef thePeripherals As cPeripherals) Handles mDebugger.RequestUIElements
        theCPU = ctrlCoreRegisters.TheCpu
        thePeripherals = ctrlPeripherals
    End Sub

    Private WithEvents mDebugger As IDBE

    Private mCodeblocksMonitor As Thread

    ''' <summary>
    ''' The watcher loop polls this flag. Closing clears it to end the loop, and the watcher also
    ''' clears it after it requests an automatic close.
    ''' </summary>
    Private mKeepRunning As Boolean = True

    ''' <summary>
    ''' Created in Initialized and given to both the engine and the watcher thread. It is closed
    ''' last in Closing, after the watcher has been joined and the engine closed.
    ''' </summary>
    Private mLogFile As System.IO.StreamWriter

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Me.DragMove()
    End Sub

    Private Sub OnThreadsClick(sender As Object, e As RoutedEventArgs)
        mDebugger.GetThreadInfo()
        DoAddMessageToLogView("Send thread-info command to IDBE")
    End Sub

    Private Sub OnExitClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub OnResetClick(sender As Object, e As RoutedEventArgs)
        DoAddMessageToLogView("Send target-reset command to IDBE")
        mDebugger.Reset()
    End Sub

    ''' <summary>
    ''' Order matters here. The watcher is joined first, so it cannot log or queue a close during
    ''' teardown. The engine is then closed before the log file it was given.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not mCodeblocksMonitor Is Nothing Then
            mKeepRunning = False
            ' Join can wait through up to one 500 ms sleep before the loop sees the cleared flag.
            mCodeblocksMonitor.Join()
        End If
        mDebugger.Close()
        If Not mLogFile Is Nothing Then mLogFile.Close()

        ' Top is stored in the point's X and Left in its Y, and Initialized reads them back with
        ' the same mapping.
        My.Settings.TopLeft = New System.Drawing.Point(Top, Left)
        My.Settings.Width = Width
        My.Settings.Height = Height
        My.Settings.Save()
    End Sub

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' Pulls in settings saved by an earlier application version, so the geometry read below
        ' survives upgrades.
        My.Settings.Upgrade()

        Dim LogFilePath As String = System.IO.Path.GetTempPath
        LogFilePath = System.IO.Path.Combine(LogFilePath, "DebugBar.log")
        ' Append is False, so each start overwrites DebugBar.log in the temp folder.
        mLogFile = New System.IO.StreamWriter(LogFilePath, False)
        mLogFile.WriteLine("DebugBar LogFile")

        ' Geometry is restored only when both stored sizes are nonzero. Otherwise the XAML
        ' position and size stay.
        If (My.Settings.Width <> 0 And My.Settings.Height <> 0) Then
            Dim tmpTopLeft As System.Drawing.Point = My.Settings.TopLeft
            Top = tmpTopLeft.X
            Left = tmpTopLeft.Y
            Width = My.Settings.Width
            Height = My.Settings.Height
        End If

        DoAddMessageToLogView("Starting Pipe Server")

        DoAddMessageToLogView("DebugBar version " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)

        ' The engine must exist before the watcher starts, because an automatic close leads to
        ' Closing, which calls mDebugger.Close.
        mDebugger = New IDBE(mLogFile)
        mDebugger.Init()

        mCodeblocksMonitor = New Thread(AddressOf MonitorCodeblocks)
        mCodeblocksMonitor.Name = "Codeblocks Monitor"
        mCodeblocksMonitor.Start()
    End Sub

    Private Sub HandleLogMessages(strLogMessage As String) Handles mDebugger.LogMessage
        ' Invoke blocks the engine's thread until the UI thread has added the line, so lines
        ' appear in the order they were raised.
        Dispatcher.Invoke(New DelegateHandleLogMessages(AddressOf DoAddMessageToLogView), strLogMessage)
    End Sub

    Private Sub HandleConnectionStatus(Status As IDB_Pipe.ConnectionStates) Handles mDebugger.ConnectionStatus
        Dispatcher.Invoke(New DelegateHandleConnectionStatus(AddressOf DoHandleConnectionStatus), Status)
    End Sub

    Private Sub HandleTargetStatus(Status As IDBE.TargetStates) Handles mDebugger.TargetStatus
        Dispatcher.Invoke(New DelegateHandleTargetStatus(AddressOf DoHandleTargetStatus), Status)
    End Sub

    Private Delegate Sub DelegateHandleLogMessages(ByVal strLogMessage As String)

    Private Delegate Sub DelegateHandleConnectionStatus(ByVal Status As IDB_Pipe.ConnectionStates)

    Private Delegate Sub DelegateHandleTargetStatus(ByVal Status As IDBE.TargetStates)

    Private Delegate Sub DelegateCloseMe()

    Private Sub CloseMe()
        Dispatcher.BeginInvoke(New DelegateCloseMe(AddressOf DoCloseMe))
    End Sub

    ''' <summary>
    ''' WM_CLOSE is posted rather than calling Close here. CloseMe queues this with
    ''' Dispatcher.BeginInvoke and does not wait for it, so the monitor thread can end while
    ''' Closing joins it.
    ''' </summary>
    Private Sub DoCloseMe()
        PostMessage(New System.Windows.Interop.WindowInteropHelper(Me).Handle.ToInt32(), WM_CLOSE, 0, 0)
    End Sub

    ''' <summary>
    ''' The loop sleeps before each check, so the first check comes about 500 ms after start. With
    ''' AutoClose off, it keeps polling until Closing clears mKeepRunning. With AutoClose on, the
    ''' first poll that finds no Codeblocks process logs the event, queues a close and ends the
    ''' loop.
    ''' </summary>
    Private Sub MonitorCodeblocks()
        While mKeepRunning
            Thread.Sleep(500)
            Dim tmpProcesses() As Process
            tmpProcesses = Process.GetProcessesByName("Codeblocks")
            If tmpProcesses.Count = 0 Then
                If My.Settings.AutoClose Then
                    mLogFile.WriteLine("DebugBar closing ... Codeblocks closed")
                    CloseMe()
                    mKeepRunning = False
                End If
            End If
        End While
    End Sub


#Region "Messages form IDBE"
    Private Sub DoAddMessageToLogView(strResponse As String)
        lstLog.Items.Add(strResponse)
        lstLog.ScrollIntoView(strResponse)
    End Sub

    ''' <summary>
    ''' Red covers thread-created and any unlisted state, yellow covers waiting for IDB, and green
    ''' shows only for a connected pipe. ImageSourceConverter turns the pack URI into an image.
    ''' </summary>
    Private Sub DoHandleConnectionStatus(Status As IDB_Pipe.ConnectionStates)
        Dim tmpImgURL As String
        Select Case Status
            Case IDB_Pipe.ConnectionStates.CONNECTION_THREAD_CREATED
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_red.png"
            Case IDB_Pipe.ConnectionStates.CONNECTION_WAIT_FOR_IDB
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_yellow.png"
            Case IDB_Pipe.ConnectionStates.CONNECTION_PIPE_CONNECTED
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_green.png"
            Case Else
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_red.png"
        End Select
        Dim tmpBSC As New ImageSourceConverter
        imgConnected.Source = tmpBSC.ConvertFromString(tmpImgURL)
    End Sub

    ''' <summary>
    ''' Only Running shows green, while Stopped and any other state show red.
    ''' </summary>
    Private Sub DoHandleTargetStatus(Status As IDBE.TargetStates)
        Dim tmpImgURL As String
        Select Case Status
            Case IDBE.TargetStates.Stopped
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_red.png"
            Case IDBE.TargetStates.Running
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_green.png"
            Case Else
                tmpImgURL = "pack://application:,,,/Images/bullet_ball_glass_red.png"
        End Select
        Dim tmpBSC As New ImageSourceConverter
        imgTargetState.Source = tmpBSC.ConvertFromString(tmpImgURL)
    End Sub

#End Region

End Class
