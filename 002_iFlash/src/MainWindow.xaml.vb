' Code-behind for a WPF window that reads, programs and verifies an AVR device's flash, EEPROM,
' user signature, fuses and lock bits through an AvrPod debug pod. A project path comes from the
' command line or an open dialog. initializeProject then loads the matching ELF, parses the .prj
' key=value file, builds erase choices and fuse or lock bit controls from the CPU descriptor, and
' tries to connect, with a 5 second timer retrying while disconnected. Every device button handler
' first calls PrepareForCommand, which connects if needed and reads the signature and voltage
' once. Pod progress and status events, and updates made from timer ticks, reach the UI through
' Dispatcher.Invoke wrappers around Do* methods.
Imports System.IO
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports JDB_Elf
Imports Microsoft.Win32
Imports DebugBar.SVD
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Diagnostics
Imports System.Windows.Controls.Primitives

Partial Public Class MainWindow

#Region "Enums"

    Enum IDBE_ERROR
        eOK = 0
    End Enum

    ''' <summary>
    ''' Chooses the result lamp in DoShowResult: passed is green, failed is red, and unknown (set
    ''' while a command is being prepared) is yellow.
    ''' </summary>
    Public Enum eResults As Integer
        eUnknown = 0
        ePassed = 1
        eFailed = 2
    End Enum

#End Region 'Enums

#Region "Member variables"

    ''' <summary>
    ''' One FuseControl per fuse field from the descriptor, bound to lstFuses and handed to the
    ''' pod's fuse read, write and verify calls while the Fuses tab is selected.
    ''' </summary>
    Private mFuses As Fuses
    ''' <summary>
    ''' Same structure as mFuses, but built from lock bit registers with IsLockbits set, and used
    ''' while the Lock Bits tab is selected.
    ''' </summary>
    Private mLockbits As Fuses


    ''' <summary>
    ''' Becomes True after a successful mPod.Init. PrepareForCommand skips re-initialising while it
    ''' is set, DoControlUI enables controls from it, and the timer retries only while it is False.
    ''' </summary>
    Private mPodConnected As Boolean

    Private mDeviceName As String
    Private mPodType As String
    Private mClockSpeed As String
    ''' <summary>
    ''' JTAG clock in Hz, mapped from the project's clock text; it stays 0 when the project has no
    ''' recognised value.
    ''' </summary>
    Private mJTAG_Frequency As UInt32
    ''' <summary>
    ''' Taken from Debug_ATxmegaProtocol, then forced to Mode_NotSet for any device name not
    ''' starting with "atx".
    ''' </summary>
    Dim mPodInterface As AvrPod.eInterfaceType
    Private mBinaryFilename As String
    Private mEEPROMFilename As String
    Private mUserSignatureFilename As String
    ''' <summary>
    ''' Reset to 0 on each parse and set from DevConfFlashOffset; CUInt throws on a non-numeric
    ''' value.
    ''' </summary>
    Private lFlashStartOffset As UInt32
    ''' <summary>
    ''' Latched True after the first successful signature and voltage read so later commands do not
    ''' repeat it.
    ''' </summary>
    Private mDeviceSignatureAndVoltageRead As Boolean = False
    Private mEEPromAction As AvrPod.eEEPROMOptions = AvrPod.eEEPROMOptions.eSaveEEPROM

    ''' <summary>
    ''' Both flags come from the project file; the flash handlers look at mIsBootLoader only when
    ''' mIsXMega is True.
    ''' </summary>
    Private mIsBootLoader As Boolean = False
    Private mIsXMega As Boolean = False

    Private mElf As Elf
    ''' <summary>
    ''' .text start address from the ELF, passed to the pod as TextStartAddress; it keeps its
    ''' previous value (0 at first) when the ELF does not load.
    ''' </summary>
    Private mTextSectionStart As UInt32

    ''' <summary>
    ''' WithEvents lets the ProgressReport and StatusReport handlers below attach to this instance.
    ''' </summary>
    Private WithEvents mPod As New AvrPod
    Private mDeviceFamily As DebugBar.SVD.XMLReader.IDB_ATMEL_FAMILIES


    ''' <summary>
    ''' Elapsed on System.Timers.Timer runs on a thread-pool thread, so everything it touches in the
    ''' UI goes through Dispatcher.Invoke.
    ''' </summary>
    Private WithEvents mConnectionTimer As System.Timers.Timer

    ''' <summary>
    ''' Remembers whether the expanded status list or the compact status line is shown, so a tab
    ''' change can apply the same layout again.
    ''' </summary>
    Private mShowStatusList As Boolean = False


#End Region 'Member variables

    ''' <summary>
    ''' Entry from stand-alone mode: on OK the file prompt is replaced by the tool pane and the
    ''' project is loaded. initializeProject swaps the extension, so picking demo.cbp reads demo.prj
    ''' and demo.elf from the same folder.
    ''' </summary>
    Private Sub OnProjectFileOpen(sender As Object, e As RoutedEventArgs)
        Dim dlg As OpenFileDialog
        Dim result As Boolean

        dlg = New OpenFileDialog
        dlg.Title = "Select a CodeBlocks project file"

        dlg.Filter = "Project files (.cbp, .prj)|*.cbp; *.prj"
        dlg.RestoreDirectory = True
        dlg.Multiselect = False

        result = dlg.ShowDialog()

        If result Then
            borderFileOpenPrompt.Visibility = Visibility.Hidden
            borderToolLeft.Visibility = Visibility.Visible
            initializeProject(dlg.FileName)
        End If

    End Sub

#Region "Line level button handlers"

    ''' <summary>
    ''' Sets the lamp to yellow, asks the pod for signature and target voltage using the two text
    ''' boxes, and turns the lamp green or red. The error is returned either way, so
    ''' PrepareForCommand can stop on a failed read.
    ''' </summary>
    Private Function DoOnReadSignatureAndVoltage() As AvrPod.eErrors
        Dim theError As AvrPod.eErrors

        ShowResult(MainWindow.eResults.eUnknown)

        theError = mPod.GetSignatureAndTargetVoltage(txtDeviceSignature.Text, txtTargetVoltage.Text)
        If theError = AvrPod.eErrors.eOK Then
            mDeviceSignatureAndVoltageRead = True
            ShowResult(MainWindow.eResults.ePassed)
            Return theError
        Else
            ShowResult(MainWindow.eResults.eFailed)
        End If

        Return theError
    End Function


    ''' <summary>
    ''' Runs the read on the UI thread so that PrepareForCommand can be called from the timer
    ''' thread. Relaxed delegate conversion lets the parameterless Do method fit the two-argument
    ''' delegate; sender and e are dropped.
    ''' </summary>
    Private Function OnReadSignatureAndVoltage(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As AvrPod.eErrors
        Return Dispatcher.Invoke(New DelegateOnReadSignatureAndVoltage(AddressOf DoOnReadSignatureAndVoltage),
                                 {sender, e})
    End Function
    ''' <summary>
    ''' Reads the controls of whichever of the Fuses or Lock Bits tabs is selected; with the
    ''' Memories tab selected nothing is read.
    ''' </summary>
    Private Sub OnReadClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If tabFuses.IsSelected Then
            If Not mPod.ReadFuses(mFuses) Then
            End If
        ElseIf tabLockBits.IsSelected Then
            If Not mPod.ReadFuses(mLockbits) Then
            End If

        End If


        Return
    End Sub

    ''' <summary>
    ''' An xMega bootloader project reads the boot section and sets the pod's erase mode and
    ''' BootLoader flag to match. Any other project reads the application section; for non-xMega
    ''' parts the BootLoader flag is left as it was.
    ''' </summary>
    Private Sub OnReadFlashClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        Dim theFlashType As AvrPod.eFlashType = AvrPod.eFlashType.eApplication

        If mIsXMega Then
            mPod.xMega = True

            If mIsBootLoader Then
                theFlashType = AvrPod.eFlashType.eBootloader
                mPod.EraseMode = AvrPod.ErasureModes.eBootSection
                mPod.BootLoader = True
            Else
                mPod.BootLoader = False
            End If
        Else
            mPod.xMega = False
        End If

        If Not mPod.ReadFlash(txtFlashFilename.Text, theFlashType) Then
        End If

        Return
    End Sub

    Private Sub OnWriteFlashClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The file check comes before PrepareForCommand, so a missing file only posts a status
        ' line and never opens the pod connection.
        If Not CheckFileExists(txtFlashFilename.Text) Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If


        ' Application erase is the default; an xMega bootloader project replaces it with boot
        ' section erase below.
        mPod.EraseMode = AvrPod.ErasureModes.eApplication

        Dim theFlashType As AvrPod.eFlashType = AvrPod.eFlashType.eApplication

        If mIsXMega Then
            mPod.xMega = True

            If mIsBootLoader Then
                theFlashType = AvrPod.eFlashType.eBootloader
                mPod.EraseMode = AvrPod.ErasureModes.eBootSection
                mPod.BootLoader = True
            Else
                mPod.BootLoader = False
            End If
        Else
            mPod.xMega = False
        End If

        ' Whether to erase before programming and whether to verify afterwards come from the check
        ' boxes, which the settings handlers keep in sync with stored preferences.
        If Not mPod.ProgramFlash(txtFlashFilename.Text,
                                 checkEraseDevice.IsChecked.Value,
                                 checkVerifyFlash.IsChecked.Value,
                                 theFlashType) Then
        End If

        Return
    End Sub

    ''' <summary>
    ''' Uses the same flash type selection as read and program, so a bootloader project verifies
    ''' against the boot section.
    ''' </summary>
    Private Sub OnVerifyFlashClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not CheckFileExists(txtFlashFilename.Text) Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        Dim theFlashType As AvrPod.eFlashType = AvrPod.eFlashType.eApplication

        If mIsXMega Then
            mPod.xMega = True

            If mIsBootLoader Then
                theFlashType = AvrPod.eFlashType.eBootloader

                mPod.EraseMode = AvrPod.ErasureModes.eBootSection
                mPod.BootLoader = True
            Else
                mPod.BootLoader = False
            End If
        Else
            mPod.xMega = False
        End If

        If Not mPod.VerifyFlash(txtFlashFilename.Text, theFlashType) Then
        End If

        Return
    End Sub


    ''' <summary>
    ''' No existence check, because reading creates the file at this path.
    ''' </summary>
    Private Sub OnReadUserSignatureClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If Not mPod.ReadFlash(txtUserSignature.Text, AvrPod.eFlashType.eUserSignature) Then
        End If

        Return
    End Sub

    Private Sub OnWriteUserSignatureClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not CheckFileExists(txtUserSignature.Text) Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        ' The erase mode targets only the user signature area, so programming it leaves
        ' application flash untouched.
        mPod.EraseMode = AvrPod.ErasureModes.eUserSignature

        If Not mPod.ProgramFlash(txtUserSignature.Text,
                                 checkUserSignatureErase.IsChecked.Value,
                                 checkUserSignatureVerify.IsChecked.Value,
                                 AvrPod.eFlashType.eUserSignature) Then
        End If


        Return
    End Sub

    Private Sub OnVerifyUserSignatureClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not CheckFileExists(txtUserSignature.Text) Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If Not mPod.VerifyFlash(txtUserSignature.Text, AvrPod.eFlashType.eUserSignature) Then
        End If

        Return
    End Sub

    Private Sub OnReadEEPromClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If Not mPod.ReadEEPROM(txtEEPROMFilename.Text) Then
        End If

        Return
    End Sub

    Private Sub OnWriteEEPromClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not CheckFileExists(txtEEPROMFilename.Text) Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        'Now write the eeprom.
        mPod.EraseEEPROM = checkEEPROMErase.IsChecked
        If Not mPod.ProgramEEPROM(txtEEPROMFilename.Text, checkEEPROMVerify.IsChecked) Then
        End If

        Return
    End Sub

    Private Sub OnVerifyEEPromClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not CheckFileExists(txtEEPROMFilename.Text) Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If Not mPod.VerifyEEPROM(txtEEPROMFilename.Text) Then
        End If

        Return
    End Sub

#End Region 'Line level button handlers

#Region "Global tool button handlers"

    ''' <summary>
    ''' Writes the selected tab's fuse or lock bit values; the Auto_Verify setting decides whether
    ''' the pod verifies after writing.
    ''' </summary>
    Private Sub OnWriteClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If tabFuses.IsSelected Then
            If Not mPod.WriteFuses(mFuses, My.Settings.Auto_Verify) Then
            End If
        ElseIf tabLockBits.IsSelected Then
            If Not mPod.WriteFuses(mLockbits, My.Settings.Auto_Verify) Then
            End If
        End If


        Return
    End Sub

    ''' <summary>
    ''' Compares the device's fuses or lock bits with the values held in the selected tab's
    ''' controls.
    ''' </summary>
    Private Sub OnVerifyClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        If tabFuses.IsSelected Then
            If Not mPod.VerifyFuses(mFuses) Then
            End If
        ElseIf tabLockBits.IsSelected Then
            If Not mPod.VerifyFuses(mLockbits) Then
            End If
        End If


        Return
    End Sub

    ''' <summary>
    ''' Erases using the ErasureModes value stored in the chosen combo item, and sets the lamp
    ''' directly from the returned code.
    ''' </summary>
    Private Sub OnEraseClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nameValue As FuseControl.NameValuePair

        ' Checked before connecting, so with no erase choice (families with an empty list) nothing
        ' reaches the pod.
        If cmboEraseType.SelectedIndex = -1 Then
            Return
        End If

        If PrepareForCommand() <> AvrPod.eErrors.eOK Then
            Return
        End If

        nameValue = CType(cmboEraseType.Items(cmboEraseType.SelectedIndex), FuseControl.NameValuePair)

        If mPod.EraseAction(nameValue.Value, 0) = AvrPod.eErrors.eOK Then
            ShowResult(eResults.ePassed)
        Else
            ShowResult(eResults.eFailed)
        End If


    End Sub

#End Region 'Tool button handlers

#Region "Tab level layout"

    ''' <summary>
    ''' The Memories tab has its own per-line buttons, so the global Read, Write and Verify buttons
    ''' are hidden there and shown for the fuse and lock bit tabs. Either way the status pane layout
    ''' is applied again.
    ''' </summary>
    Private Sub OnTabControlMain_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If tabMemories.IsSelected Then
            btnRead.Visibility = Windows.Visibility.Hidden
            btnWrite.Visibility = Windows.Visibility.Hidden
            btnVerify.Visibility = Windows.Visibility.Hidden
            ControlStatusPanes()
        ElseIf tabFuses.IsSelected Or tabLockBits.IsSelected Then
            btnRead.Visibility = Windows.Visibility.Visible
            btnWrite.Visibility = Windows.Visibility.Visible
            btnVerify.Visibility = Windows.Visibility.Visible
            ControlStatusPanes()
        End If
    End Sub


#End Region 'Tab level layout

#Region "Other handlers"

    ''' <summary>
    ''' Each option check box writes its value to user settings and saves at once; initializeProject
    ''' copies these settings back into the boxes when a project loads.
    ''' </summary>
    Private Sub checkAutoRead_Click(sender As Object, e As RoutedEventArgs) Handles checkAutoRead.Click
        ' Auto_Read makes the window read fuses right after connecting, both at startup and on a
        ' timer reconnect.
        My.Settings.Auto_Read = checkAutoRead.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkAutoVerify_Click(sender As Object, e As RoutedEventArgs) Handles checkAutoVerify.Click
        My.Settings.Auto_Verify = checkAutoVerify.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkEEPROMErase_Click(sender As Object, e As RoutedEventArgs) Handles checkEEPROMErase.Click
        My.Settings.EEPROM_EraseBeforeProgram = checkEEPROMErase.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkEEPROMVerify_Click(sender As Object, e As RoutedEventArgs) Handles checkEEPROMVerify.Click
        My.Settings.Auto_Verify_EEPROM = checkEEPROMVerify.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkEraseDevice_Click(sender As Object, e As RoutedEventArgs) Handles checkEraseDevice.Click
        My.Settings.Auto_Erase_Flash = checkEraseDevice.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkUserSignatureErase_Click(sender As Object, e As RoutedEventArgs) Handles checkUserSignatureErase.Click
        My.Settings.UserSig_EraseBeforeProgram = checkUserSignatureErase.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkUserSignatureVerify_Click(sender As Object, e As RoutedEventArgs) Handles checkUserSignatureVerify.Click
        My.Settings.Auto_Verify_UserSig = checkUserSignatureVerify.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub checkVerifyFlash_Click(sender As Object, e As RoutedEventArgs) Handles checkVerifyFlash.Click
        My.Settings.Auto_Verify_Flash = checkVerifyFlash.IsChecked
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Closing the window raises Closing, which stops the timer, shuts the pod down and saves
    ''' window settings.
    ''' </summary>
    Private Sub onDoneClick(sender As Object, e As RoutedEventArgs)
        Me.Close() 'Request close
    End Sub

#End Region 'Other handlers

#Region "Show status and Results"

    ''' <summary>
    ''' Appends the text to the status list and status line. Only a failed result beeps; the default
    ''' ePassed keeps plain messages silent. The result lamp is not changed here.
    ''' </summary>
    Private Sub ShowStatus(theStatus As String, Optional theResult As eResults = eResults.ePassed)

        DoHandleStatusReport(theStatus)
        If theResult = eResults.eFailed Then
            System.Media.SystemSounds.Beep.Play()
        End If
    End Sub


    ''' <summary>
    ''' Turns a pod error code into its message text and posts it as a silent status line.
    ''' </summary>
    Private Sub ShowStatus(theStatusCode As AvrPod.eErrors)
        Dim theStatus As String

        theStatus = JDB_ErrorText.getErrorText(theStatusCode)
        ShowStatus(theStatus)
    End Sub

    ''' <summary>
    ''' Applies the stored layout by calling the expand and collapse handlers directly; they do not
    ''' use their arguments, so Nothing is passed.
    ''' </summary>
    Private Sub ControlStatusPanes()
        If mShowStatusList Then
            OnExpand(Nothing, Nothing)
        Else
            OnCollapse(Nothing, Nothing)
        End If
    End Sub

#End Region 'Show status and Results

#Region "Checks"

    ''' <summary>
    ''' Example: a missing app.bin posts "iFlash cannot find the file - app.bin" and beeps, and the
    ''' caller stops before connecting.
    ''' </summary>
    Private Function CheckFileExists(ByRef theFilename As String) As Boolean
        Dim theExists As Boolean = File.Exists(theFilename)

        If Not theExists Then
            Dim theStatus As String

            theStatus = String.Format("iFlash cannot find the file - {0}", theFilename)
            ShowStatus(theStatus, eResults.eFailed)

        End If

        Return theExists
    End Function

#End Region 'Checks

    ''' <summary>
    ''' Run first by every device command. If not yet connected, it initialises the pod and, on
    ''' failure, reports the reason, updates the controls, shows red and returns the code. Once
    ''' connected, it reads the signature and voltage on the first command only, then shows yellow
    ''' while the command runs.
    ''' </summary>
    Private Function PrepareForCommand() As AvrPod.eErrors
        Dim theError As AvrPod.eErrors
        If Not mPodConnected Then
            theError = mPod.Init(mDeviceName, mPodType, mJTAG_Frequency, mPodInterface)
            If theError <> AvrPod.eErrors.eOK Then
                mPodConnected = False
                ' A pod-not-found code gets its own message; any other init failure points at
                ' cable and target voltage.
                If theError = AvrPod.eErrors.IDBE_SpecifiedPodNotFound Then
                    ShowStatus("Debug pod selection not support at this time", eResults.eFailed)
                Else
                    ShowStatus("Failed to connect to the debug pod, please check cable and target voltage", eResults.eFailed)
                End If
                ControlUI()
                ShowResult(eResults.eFailed)

                Return theError
            End If
            mPodConnected = True
        End If

        ' This block runs whenever the connection step passed, even if the signature read then
        ' fails. The lamp ends yellow and the returned error is what makes callers stop.
        If theError = AvrPod.eErrors.eOK Then
            If Not mDeviceSignatureAndVoltageRead Then
                theError = OnReadSignatureAndVoltage(Nothing, Nothing)
            End If

            ShowResult(eResults.eUnknown)
        End If

        Return theError
    End Function

#Region "Update UI"

    ''' <summary>
    ''' Matches OnReadSignatureAndVoltage so the call can be queued on the dispatcher with its
    ''' argument array.
    ''' </summary>
    Private Delegate Function DelegateOnReadSignatureAndVoltage(sender As Object, e As RoutedEventArgs) As AvrPod.eErrors

    Private Delegate Sub DelegateShowPodConnectionState(theState As Boolean)
    ''' <summary>
    ''' Besides the state icon, this reveals the memories pane that stand-alone mode hides, and
    ''' enables the global buttons only while the pod is connected.
    ''' </summary>
    Private Sub DoShowPodConnectionState(theState As Boolean)
        Dim theResourceString As String
        If theState Then
            theResourceString = "pack://application:,,,/Images/bullet_ball_glass_green.png"
        Else
            theResourceString = "pack://application:,,,/Images/bullet_ball_glass_red.png"
        End If
        ' Green means connected and red means disconnected; the same images serve as the result
        ' lamp in DoShowResult.
        imgToolState.Source = New BitmapImage(New Uri(theResourceString, UriKind.RelativeOrAbsolute))

        scrollMemories.Visibility = Windows.Visibility.Visible
        btnRead.IsEnabled = theState
        btnWrite.IsEnabled = theState
        btnVerify.IsEnabled = theState
    End Sub
    ''' <summary>
    ''' Called from initializeProject and from timer ticks, so the update is marshalled to the UI
    ''' thread.
    ''' </summary>
    Private Sub ShowPodConnectionState(ByVal theState As Boolean)
        Dispatcher.Invoke(New DelegateShowPodConnectionState(AddressOf DoShowPodConnectionState),
                          {theState})
    End Sub

    Private Delegate Sub DelegateShowResult(theResult As eResults)
    ''' <summary>
    ''' Anything other than passed or failed, including eUnknown, shows the yellow lamp.
    ''' </summary>
    Private Sub DoShowResult(theResult As eResults)
        Dim theResourceString As String
        Select Case theResult
            Case eResults.ePassed
                theResourceString = "pack://application:,,,/Images/bullet_ball_glass_green.png"
            Case eResults.eFailed
                theResourceString = "pack://application:,,,/Images/bullet_ball_glass_red.png"
            Case Else
                theResourceString = "pack://application:,,,/Images/bullet_ball_glass_yellow.png"
        End Select

        imgLastActionResult.Source = New BitmapImage(New Uri(theResourceString, UriKind.RelativeOrAbsolute))
    End Sub
    ''' <summary>
    ''' Dispatcher.Invoke blocks until the lamp is updated, so this is safe to call from the timer
    ''' or pod threads.
    ''' </summary>
    Private Sub ShowResult(ByVal theResult As eResults)
        Dispatcher.Invoke(New DelegateShowResult(AddressOf DoShowResult),
                          {theResult})
    End Sub
#End Region 'Update UI

    Private Sub Init()
    End Sub

    ''' <summary>
    ''' No-op target for Refresh; only its dispatch priority matters.
    ''' </summary>
    Private Sub EmptyMethod()
    End Sub

    ''' <summary>
    ''' Invoking a no-op at Render priority returns only after queued work at that priority or
    ''' higher, including layout and rendering, has run, so the element redraws immediately.
    ''' </summary>
    Public Sub Refresh(ByVal uiElement As UIElement)
        uiElement.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render, New Action(AddressOf EmptyMethod))
    End Sub

    Private Sub initializeProject(ByVal strprojectFilename As String)
        Dim lPos As Integer
        Dim elfFilename As String

        ' Example: demo.cbp becomes demo.elf and demo.prj. A path with no dot gives -1 here, and
        ' Substring then throws.
        lPos = strprojectFilename.LastIndexOf(".")
        elfFilename = strprojectFilename.Substring(0, lPos) & ".elf"

        strprojectFilename = strprojectFilename.Substring(0, lPos) & ".prj"

        mElf = New Elf
        If mElf.Load(elfFilename) Then
            ' Only the .text start is taken from the ELF; it is passed to the pod after Init
            ' below.
            mElf.GetSectionStart(".text", mTextSectionStart)
        End If

        ' parseProjectFile fails only when the .prj file is missing, and the window then closes.
        If Not (parseProjectFile(strprojectFilename)) Then
            Close()
            Return
        End If

        Dim appFolder As String
        Dim theXML As XMLReader

        ' The folder of the running assembly is handed to the descriptor reader together with the
        ' device name.
        appFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
        theXML = New XMLReader()
        ' If the descriptor cannot be read, the erase list and both fuse collections stay unfilled
        ' and the lock bit tab stays visible.
        If theXML.ReadCpuDescriptor(appFolder, mDeviceName, "", "") Then
            mDeviceFamily = theXML.getDeviceFamily

            Dim theItem As FuseControl.NameValuePair

            ' Erase choices depend on the family. AT90CAN gets chip erase, preselected. AT90PWM
            ' gets it only when an interface is set. XMEGA gets four choices with none selected,
            ' so the erase button waits for a pick. Any other family gets an empty list.
            Select Case mDeviceFamily
                Case XMLReader.IDB_ATMEL_FAMILIES.eAT90CAN
                    theItem = New FuseControl.NameValuePair
                    theItem.Name = "Chip erase"
                    theItem.Value = AvrPod.ErasureModes.eChipErase
                    cmboEraseType.Items.Add(theItem)
                    cmboEraseType.SelectedIndex = 0
                Case XMLReader.IDB_ATMEL_FAMILIES.eAT90PWM
                    ' parseProjectFile sets Mode_NotSet for every device name not starting with
                    ' "atx", and such names end up in the branch that hides the erase controls.
                    If mPodInterface <> AvrPod.eInterfaceType.Mode_NotSet Then
                        theItem = New FuseControl.NameValuePair
                        theItem.Name = "Chip erase"
                        theItem.Value = AvrPod.ErasureModes.eChipErase
                        cmboEraseType.Items.Add(theItem)
                        cmboEraseType.SelectedIndex = 0
                    Else
                        cmboEraseType.Visibility = Visibility.Hidden
                        btnEraseNow.Visibility = Visibility.Hidden
                    End If
                Case XMLReader.IDB_ATMEL_FAMILIES.eXMEGA
                    ' Handle ATXMEGA devices
                    theItem = New FuseControl.NameValuePair
                    theItem.Name = "Chip erase"
                    theItem.Value = AvrPod.ErasureModes.eChipErase
                    cmboEraseType.Items.Add(theItem)
                    theItem = New FuseControl.NameValuePair
                    theItem.Name = "Application erase"
                    theItem.Value = AvrPod.ErasureModes.eApplication
                    cmboEraseType.Items.Add(theItem)
                    theItem = New FuseControl.NameValuePair
                    theItem.Name = "Boot erase"
                    theItem.Value = AvrPod.ErasureModes.eBoot
                    cmboEraseType.Items.Add(theItem)
                    theItem = New FuseControl.NameValuePair
                    theItem.Name = "EEPROM erase"
                    theItem.Value = AvrPod.ErasureModes.eEEPROM
                    cmboEraseType.Items.Add(theItem)
            End Select

            ' For each field, the control is configured with SuppressUpdates on and released only
            ' after it joins the collection. A field with enumerated values gets a combo box.
            ' Otherwise a field whose Width (read after Mask is set) is 1 gets a check box, and
            ' any wider field gets a text box.
            mFuses = New Fuses
            Dim registersdefined As Integer = theXML.FuseRegisters.Count

            ' Unlike lock bits, the Fuses tab is not hidden when the descriptor defines no fuse
            ' registers; the list is then simply left unbound.
            If registersdefined <> 0 Then
                For Each FuseRegister As DebugBar.SVD.XMLReader.FuseRegister In theXML.FuseRegisters
                    For Each aFuse As DebugBar.SVD.XMLReader.Fuse In FuseRegister.oFuses
                        Dim theFuseControl As New FuseControl
                        theFuseControl.SuppressUpdates = True
                        theFuseControl.Offset = FuseRegister.dwOffset
                        theFuseControl.FuseName = aFuse.wcsName
                        theFuseControl.Mask = aFuse.dwMask
                        theFuseControl.Description = aFuse.wcsCaption
                        theFuseControl.TargetValue = -1
                        If aFuse.eValues IsNot Nothing Then
                            theFuseControl.UserControlType = FuseControl.eControlType.eComboBox
                            For Each theValue As DebugBar.SVD.XMLReader.FuseEmum In aFuse.eValues
                                theFuseControl.Add(theValue.wcsName, theValue.dwValue)
                            Next
                        Else
                            If theFuseControl.Width = 1 Then
                                theFuseControl.UserControlType = FuseControl.eControlType.eCheckBox
                            Else
                                theFuseControl.UserControlType = FuseControl.eControlType.eTextBox
                            End If
                        End If
                        theFuseControl.IsLockbits = False
                        mFuses.Add(theFuseControl)
                        theFuseControl.SuppressUpdates = False
                    Next
                Next
                lstFuses.ItemsSource = mFuses
            End If

            mLockbits = New Fuses
            registersdefined = theXML.LockbitRegisters.Count
            If registersdefined <> 0 Then
                For Each LockbitRegister As DebugBar.SVD.XMLReader.LockbitRegister In theXML.LockbitRegisters
                    For Each aLockbit As DebugBar.SVD.XMLReader.Lockbit In LockbitRegister.oLockbits
                        Dim theFuseControl As New FuseControl
                        theFuseControl.SuppressUpdates = True
                        theFuseControl.Offset = LockbitRegister.dwOffset
                        theFuseControl.FuseName = aLockbit.wcsName
                        theFuseControl.Mask = aLockbit.dwMask
                        theFuseControl.Description = aLockbit.wcsCaption
                        theFuseControl.TargetValue = -1
                        If aLockbit.eValues IsNot Nothing Then
                            theFuseControl.UserControlType = FuseControl.eControlType.eComboBox
                            For Each theValue As DebugBar.SVD.XMLReader.FuseEmum In aLockbit.eValues
                                theFuseControl.Add(theValue.wcsName, theValue.dwValue)
                            Next
                        Else
                            If theFuseControl.Width = 1 Then
                                theFuseControl.UserControlType = FuseControl.eControlType.eCheckBox
                            Else
                                theFuseControl.UserControlType = FuseControl.eControlType.eTextBox
                            End If
                        End If
                        theFuseControl.IsLockbits = True
                        mLockbits.Add(theFuseControl)
                        theFuseControl.SuppressUpdates = False
                    Next
                Next
                lstLockbits.ItemsSource = mLockbits
            Else
                ' A device with no lock bit registers loses the Lock Bits tab entirely.
                tabLockBits.Visibility = Windows.Visibility.Collapsed
            End If
        End If

        ' The connection is attempted whether or not the descriptor loaded; its result is handled
        ' after the check boxes and labels are set.
        Dim theError = mPod.Init(mDeviceName, mPodType, mJTAG_Frequency, mPodInterface)

        mPod.TextStartAddress = mTextSectionStart

        'Make sure the menus match the current settings.
        checkEraseDevice.IsChecked = My.Settings.Auto_Erase_Flash
        checkVerifyFlash.IsChecked = My.Settings.Auto_Verify_Flash
        checkEEPROMErase.IsChecked = My.Settings.EEPROM_EraseBeforeProgram
        checkEEPROMVerify.IsChecked = My.Settings.Auto_Verify_EEPROM

        checkUserSignatureErase.IsChecked = My.Settings.UserSig_EraseBeforeProgram
        checkUserSignatureVerify.IsChecked = My.Settings.Auto_Verify_UserSig

        checkAutoVerify.IsChecked = My.Settings.Auto_Verify
        checkAutoRead.IsChecked = My.Settings.Auto_Read


        ' The interface label follows the pod's InterfaceType after Init, not mPodInterface; any
        ' unlisted mode leaves it blank.
        Select Case mPod.InterfaceType
            Case AvrPod.eInterfaceType.Mode_DebugWire
                txtInterface.Text = "ISP"
            Case AvrPod.eInterfaceType.Mode_JTagMegaAVR, AvrPod.eInterfaceType.Mode_JTagXMega
                txtInterface.Text = "JTAG"
            Case AvrPod.eInterfaceType.Mode_PDIXMega
                txtInterface.Text = "PDI"
            Case Else
                txtInterface.Text = ""
        End Select

        ' A non-zero byte count converts to True, so the user signature group appears only for
        ' devices that have those bytes.
        If mPod.UserSignatureByteCount Then
            grpUserSignature.Visibility = Windows.Visibility.Visible
        Else
            grpUserSignature.Visibility = Windows.Visibility.Collapsed
        End If


        ' When connected, controls are enabled and, with Auto_Read, fuses are read after
        ' PrepareForCommand has done the one-time signature read. When not connected, controls are
        ' disabled and the timer below keeps retrying.
        If theError = AvrPod.eErrors.eOK Then
            mPodConnected = True

            ControlUI()

            If My.Settings.Auto_Read Then
                If PrepareForCommand() = AvrPod.eErrors.eOK Then
                    mPod.ReadFuses(mFuses)
                End If
            End If
        Else
            ShowStatus("Failed to connect to the debug pod, please check cable and target voltage", eResults.eFailed)
            mPodConnected = False
            ControlUI()
        End If
        ShowPodConnectionState(mPodConnected)

        ' 5000 ms reconnect poll, started in both cases. When the pod is already connected, the
        ' first tick only switches the timer off.
        mConnectionTimer = New Timers.Timer(5000)
        mConnectionTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Reads key=value lines; key matching is case-sensitive and unknown keys are ignored. It
    ''' returns False only when the file is missing, but the flash, user signature and EEPROM paths
    ''' below are derived either way.
    ''' </summary>
    Private Function parseProjectFile(ByVal theFilename As String) As Boolean
        Dim firstline As String
        Dim splitline(1) As String
        Dim theReader As StreamReader
        Dim theResult As Boolean = False
        Dim theOutputFolder As String = ""

        If (File.Exists(theFilename)) Then
            theReader = New StreamReader(theFilename)

            lFlashStartOffset = 0
            ' The file is closed also when a value below fails to convert.
            Try
                While theReader.Peek <> -1

                    firstline = theReader.ReadLine()

                    ' Text after a second "=" is dropped, because only elements 0 and 1 are read.
                    splitline = Split(firstline, "=")
                    Select Case splitline(0)
                        ' This key is recognised but deliberately ignored.
                        Case "DebugSectionsPlaced"
                        Case "BootOptTypeLoader"
                            mIsBootLoader = CBool(splitline(1))
                        Case "Debug_EEPROMprogramming"
                            If splitline(1).ToLower.Contains("pragma eeprom") Then
                                mEEPromAction = AvrPod.eEEPROMOptions.eProgramFromPragma
                            Else
                                mEEPromAction = AvrPod.eEEPROMOptions.eSaveEEPROM
                            End If
                        Case "DevConfFlashOffset"
                            lFlashStartOffset = CUInt(splitline(1))
                        Case "OutputDirectory"
                            theOutputFolder = splitline(1)
                        Case "Debug_ATxmegaProtocol"
                            Select Case splitline(1)
                                Case "JTAG"
                                    mPodInterface = AvrPod.eInterfaceType.Mode_JTagXMega
                                Case "PDI"
                                    mPodInterface = AvrPod.eInterfaceType.Mode_PDIXMega
                            End Select
                        Case "DevConfDeviceName"
                            mDeviceName = splitline(1)
                            txtDevice.Text = mDeviceName

                            mIsXMega = False
                            ' The xMega flag needs the "atxm" prefix, while the interface check
                            ' after parsing uses the broader "atx" prefix.
                            If mDeviceName.ToLower.StartsWith("atxm") Then
                                mIsXMega = True
                                'This just forces us to start off using the xMega interface.
                            End If
                        Case "Debug_Pod"
                            mPodType = splitline(1)
                            txtTool.Text = mPodType
                        ' Example: "Debug_PodJTAGClockSpeed=1 MHz" sets 1000000. Any text not
                        ' listed leaves the previous value unchanged.
                        Case "Debug_PodJTAGClockSpeed"
                            Select Case splitline(1)
                                Case "32 KHz"
                                    mJTAG_Frequency = 32000
                                Case "100 KHz"
                                    mJTAG_Frequency = 100000
                                Case "200 KHz"
                                    mJTAG_Frequency = 200000
                                Case "250 KHz"
                                    mJTAG_Frequency = 250000
                                Case "1 MHz"
                                    mJTAG_Frequency = 1000000
                                Case "1.5 MHz"
                                    mJTAG_Frequency = 1500000
                                Case "2 MHz"
                                    mJTAG_Frequency = 2000000
                            End Select
                    End Select

                End While
            Finally
                theReader.Close()
            End Try

            Trace.WriteLine("Device name is " & mDeviceName)
            theResult = True

            ' A project without a DevConfDeviceName line leaves mDeviceName Nothing, and ToLower
            ' then throws here. Non-"atx" devices also lose the EEPROM erase option.
            If Not mDeviceName.ToLower.StartsWith("atx") Then
                mPodInterface = AvrPod.eInterfaceType.Mode_NotSet
                checkEEPROMErase.Visibility = Windows.Visibility.Collapsed
            End If

        Else
            Trace.WriteLine("Project file not found " & theFilename)
        End If

        ' Example: folder p with OutputDirectory=out and project demo.prj gives p\out\demo.bin.
        mBinaryFilename = IO.Path.GetDirectoryName(theFilename)
        mBinaryFilename = IO.Path.Combine(mBinaryFilename, theOutputFolder)
        Dim theBinaryName As String = Path.GetFileName(theFilename)
        theBinaryName = Path.ChangeExtension(theBinaryName, "bin")
        mBinaryFilename = IO.Path.Combine(mBinaryFilename, theBinaryName)

        txtFlashFilename.Text = mBinaryFilename
        ' ChangeExtension swaps .bin, so demo.bin gives demo.user_signatures.bin. An empty box
        ' disables the user signature buttons in DoControlUI.
        mUserSignatureFilename = Path.ChangeExtension(mBinaryFilename, "user_signatures.bin")

        If Not File.Exists(mUserSignatureFilename) Then
            txtUserSignature.Text = ""
        Else
            txtUserSignature.Text = mUserSignatureFilename
        End If

        If mEEPromAction = AvrPod.eEEPROMOptions.eProgramFromPragma Then
            mEEPROMFilename = Path.ChangeExtension(mBinaryFilename, "eeprom.bin")

            If Not File.Exists(mEEPROMFilename) Then
                txtEEPROMFilename.Text = ""
            Else
                txtEEPROMFilename.Text = mEEPROMFilename
            End If
        Else
            txtEEPROMFilename.Text = ""
        End If

        Return theResult
    End Function

    ''' <summary>
    ''' With the pod connected, browse buttons are enabled and each memory's action buttons follow
    ''' whether its file box has text. Disconnected, the flash and EEPROM controls are disabled. The
    ''' global buttons and the erase combo always follow the connection state.
    ''' </summary>
    Private Sub DoControlUI()

        If mPodConnected Then
            btnEEPROMBrowse.IsEnabled = True

            btnFlashBrowse.IsEnabled = True

            btnUserSignatureBrowse.IsEnabled = True


            If txtEEPROMFilename.Text = "" Then
                btnProgramEEPROM.IsEnabled = False
                btnVerifyEEPROM.IsEnabled = False
                btnReadEEPROM.IsEnabled = False
            Else
                btnEEPROMBrowse.IsEnabled = True
                btnProgramEEPROM.IsEnabled = True
                btnVerifyEEPROM.IsEnabled = True
                btnReadEEPROM.IsEnabled = True
            End If

            If txtFlashFilename.Text = "" Then
                btnReadFlash.IsEnabled = False
                btnVerifyFlash.IsEnabled = False
                btnProgram.IsEnabled = False
            Else
                btnReadFlash.IsEnabled = True
                btnVerifyFlash.IsEnabled = True
                btnProgram.IsEnabled = True
            End If

            If txtUserSignature.Text = "" Then
                btnReadUserSignature.IsEnabled = False
                btnProgramUserSignature.IsEnabled = False
                btnVerifyUserSignature.IsEnabled = False
            Else
                btnReadUserSignature.IsEnabled = True
                btnProgramUserSignature.IsEnabled = True
                btnVerifyUserSignature.IsEnabled = True
            End If
        Else
            btnEEPROMBrowse.IsEnabled = False
            btnProgramEEPROM.IsEnabled = False
            btnVerifyEEPROM.IsEnabled = False
            btnReadEEPROM.IsEnabled = False

            btnFlashBrowse.IsEnabled = False
            btnReadFlash.IsEnabled = False
            btnVerifyFlash.IsEnabled = False
            btnProgram.IsEnabled = False

            btnUserSignatureBrowse.IsEnabled = False
        End If

        btnEraseNow.IsEnabled = mPodConnected
        btnRead.IsEnabled = mPodConnected
        btnReadSignature.IsEnabled = mPodConnected
        btnReadVoltage.IsEnabled = mPodConnected
        btnVerify.IsEnabled = mPodConnected
        btnWrite.IsEnabled = mPodConnected
        cmboEraseType.IsEnabled = mPodConnected
    End Sub


    Private Delegate Sub DelegateControlUI()
    ''' <summary>
    ''' Marshalled because the timer reconnect path calls it from a worker thread.
    ''' </summary>
    Private Sub ControlUI()
        Dispatcher.Invoke(New DelegateControlUI(AddressOf DoControlUI))
    End Sub

#Region "Timer control"

    Private Sub HandleConnectionTimer(sender As Object, e As ElapsedEventArgs) Handles mConnectionTimer.Elapsed
        ' Disabled on entry so a slow Init cannot overlap the next tick; it is enabled again only
        ' after a failed attempt.
        mConnectionTimer.Enabled = False

        If Not mPodConnected Then
            If mPod.Init(mDeviceName, mPodType, mJTAG_Frequency, mPodInterface) = AvrPod.eErrors.eOK Then
                ' Clearing the WithEvents field detaches this handler; Closing's Nothing check
                ' then skips Dispose.
                mConnectionTimer = Nothing
                mPodConnected = True

                ControlUI()
                ShowPodConnectionState(mPodConnected)

                If My.Settings.Auto_Read Then
                    If PrepareForCommand() = AvrPod.eErrors.eOK Then
                        mPod.ReadFuses(mFuses)
                    End If
                End If
            Else
                mConnectionTimer.Enabled = True
            End If
        End If
    End Sub

#End Region 'Timer control

#Region "Event Handlers"

    ''' <summary>
    ''' The parameters mean different things per state. On start they give the bar's minimum,
    ''' maximum and large change, on step the current value, and on done a pass flag where non-zero
    ''' means passed. Example: start(0, 1024, 64) then step 512 shows a half-full bar. While
    ''' progress shows, the result label and lamp are hidden, and they return on done.
    ''' </summary>
    Private Sub DoHandleProgressReport(theState As AvrPod.eProgress,
                                       parameter1 As UInt32,
                                       parameter2 As UInt32,
                                       parameter3 As UInt32,
                                       Operation As AvrPod.eOperations)

        Select Case theState
            Case AvrPod.eProgress.eDone
                If parameter1 Then
                    ShowResult(MainWindow.eResults.ePassed)
                Else
                    ShowResult(MainWindow.eResults.eFailed)
                End If
                prgBar.Value = 0
                lblLastActionResult.Visibility = Windows.Visibility.Visible
                imgLastActionResult.Visibility = Windows.Visibility.Visible
                gridProgress.Visibility = Windows.Visibility.Collapsed
            Case AvrPod.eProgress.eStart
                prgBar.Minimum = parameter1
                prgBar.Maximum = parameter2
                prgBar.LargeChange = parameter3
                lblLastActionResult.Visibility = Windows.Visibility.Collapsed
                imgLastActionResult.Visibility = Windows.Visibility.Collapsed
                Select Case Operation
                    Case AvrPod.eOperations.eRead
                        txtProgress.Text = "Read"
                    Case AvrPod.eOperations.eVerify
                        txtProgress.Text = "Verify"
                    Case AvrPod.eOperations.eWrite
                        txtProgress.Text = "Program"
                End Select
                gridProgress.Visibility = Windows.Visibility.Visible
            Case AvrPod.eProgress.eStep
                prgBar.Value = parameter1
        End Select
    End Sub

    Private Delegate Sub DelegateHandleProgressReport(theState As AvrPod.eProgress,
                                                      parameter1 As UInt32,
                                                      parameter2 As UInt32,
                                                      parameter3 As UInt32,
                                                      Operation As AvrPod.eOperations)
    Private Sub HandleProgressReport(theState As AvrPod.eProgress,
                                     parameter1 As UInt32,
                                     parameter2 As UInt32,
                                     parameter3 As UInt32,
                                     Operation As AvrPod.eOperations) Handles mPod.ProgressReport
        ' Dispatcher.Invoke lets the pod raise this event from any thread; the call blocks until
        ' the UI has applied the update.
        Dispatcher.Invoke(New DelegateHandleProgressReport(AddressOf DoHandleProgressReport),
                          {theState, parameter1, parameter2, parameter3, Operation})

    End Sub

    Private Sub DoHandleStatusReport(theStatus As String)
        lstStatus.Items.Add(theStatus)
        ' Auto-scrolls by walking the list's template, first a Border and then its ScrollViewer.
        ' Before the template is applied there are no children, so early messages such as those
        ' from Initialized skip the scroll.
        If VisualTreeHelper.GetChildrenCount(lstStatus) > 0 Then
            Dim vChild As Visual = CType(VisualTreeHelper.GetChild(lstStatus, 0), Visual)
            Dim sv As ScrollViewer = CType(VisualTreeHelper.GetChild(CType(vChild, Border), 0), ScrollViewer)
            sv.ScrollToBottom()
        End If

        ' The compact status line always shows only the newest message.
        txtStatus.Text = theStatus

    End Sub

    Private Delegate Sub DelegateHandleStatusReports(theStatus As String)
    Private Sub HandleStatusReports(theStatus As String) Handles mPod.StatusReport
        Dispatcher.Invoke(New DelegateHandleStatusReports(AddressOf DoHandleStatusReport),
                          {theStatus})
    End Sub

#End Region 'Event Handlers

#Region "Status Panes"

    ''' <summary>
    ''' The status list takes rows 2 and 3 and hides the results and options panes; collapsing puts
    ''' it back in row 3 alone.
    ''' </summary>
    Private Sub OnExpand(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        mShowStatusList = True
        borderResults.Visibility = Visibility.Collapsed
        borderOptions.Visibility = Visibility.Collapsed
        Grid.SetRow(borderStatus, 2)
        Grid.SetRowSpan(borderStatus, 2)
        imgCollapse.Visibility = Visibility.Visible
        imgExpand.Visibility = Visibility.Hidden
        txtStatus.Visibility = Visibility.Hidden
        lstStatus.Visibility = Visibility.Visible
    End Sub

    Private Sub OnCollapse(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        mShowStatusList = False

        Grid.SetRow(borderStatus, 3)
        Grid.SetRowSpan(borderStatus, 1)
        borderResults.Visibility = Visibility.Visible
        borderOptions.Visibility = Visibility.Visible
        imgCollapse.Visibility = Visibility.Hidden
        imgExpand.Visibility = Visibility.Visible
        txtStatus.Visibility = Visibility.Visible
        lstStatus.Visibility = Visibility.Hidden
    End Sub


#End Region 'Status Panes

#Region "Controls event handlers"
    ''' <summary>
    ''' The erase button is enabled only while an erase choice is selected.
    ''' </summary>
    Private Sub cmboEraseType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmboEraseType.SelectionChanged
        If cmboEraseType.SelectedIndex <> -1 Then
            btnEraseNow.IsEnabled = True
        Else
            btnEraseNow.IsEnabled = False
        End If
    End Sub

    Private Sub txtFlashFilename_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFlashFilename.TextChanged
        Dim theTextbox As TextBox = CType(sender, TextBox)

        ' Count is the number of characters, and any non-zero count converts to True. This runs on
        ' every change, including those made by parseProjectFile, regardless of connection; a
        ' later ControlUI call is what disables these buttons while disconnected.
        If theTextbox.Text.Count Then
            btnReadFlash.IsEnabled = True
            btnProgram.IsEnabled = True
            btnVerifyFlash.IsEnabled = True
        Else
            btnReadFlash.IsEnabled = False
            btnProgram.IsEnabled = False
            btnVerifyFlash.IsEnabled = False
        End If
    End Sub

    Private Sub txtEEPROMFilename_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtEEPROMFilename.TextChanged
        Dim theTextbox As TextBox = CType(sender, TextBox)

        If theTextbox.Text.Count Then
            btnReadEEPROM.IsEnabled = True
            btnProgramEEPROM.IsEnabled = True
            btnVerifyEEPROM.IsEnabled = True
        Else
            btnReadEEPROM.IsEnabled = False
            btnProgramEEPROM.IsEnabled = False
            btnVerifyEEPROM.IsEnabled = False
        End If

    End Sub

#End Region

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The reconnect poll stops first, then the pod is shut down before the window settings are
        ' saved.
        If mConnectionTimer IsNot Nothing Then mConnectionTimer.Dispose()
        mPod.ShutDown()

        ' The tab index and window bounds saved here are restored in MainWindow_Initialized.
        My.Settings.ActiveTAB = tabControlMain.SelectedIndex

        My.Settings.Main_Height = Me.Height
        My.Settings.Main_Width = Me.Width
        My.Settings.Main_Top = Me.Top
        My.Settings.Main_Left = Me.Left
        My.Settings.Save()
    End Sub

    Private Sub MainWindow_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        ' The assembly version is appended to the title.
        Me.Title = Me.Title & " (v" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & ")"

        Trace.WriteLine("Main window entry")
        DoHandleStatusReport("iFlash-AVR")


        ' Saved bounds are applied only when both width and height are non-zero, which keeps a
        ' first run at the default size.
        If My.Settings.Main_Width Then
            If My.Settings.Main_Height Then
                Me.Top = My.Settings.Main_Top
                Me.Left = My.Settings.Main_Left
                Me.Width = My.Settings.Main_Width
                Me.Height = My.Settings.Main_Height
            End If
        End If

        tabControlMain.SelectedIndex = My.Settings.ActiveTAB

        Dim args As String() = Environment.GetCommandLineArgs
        'First test is the number of args. Should be at least 2.
        If args.Count >= 2 Then
            'We've initialized with a specific project
            borderToolLeft.Visibility = System.Windows.Visibility.Visible
            borderFileOpenPrompt.Visibility = System.Windows.Visibility.Hidden
            scrollMemories.Visibility = Windows.Visibility.Visible
            ' args(0) is the executable path, so the project path is the first argument after it.
            ' initializeProject runs during initialisation, including the synchronous pod
            ' connection attempt.
            Dim theProjectFilename As String = args(1)
            DoHandleStatusReport("Using project file " & theProjectFilename)
            initializeProject(theProjectFilename)
        Else
            ' Stand-alone mode hides the memories pane and disables the global buttons until a
            ' project is opened; DoShowPodConnectionState shows the pane again once a project
            ' loads.
            DoHandleStatusReport("No project file, entering stand-alone mode")
            borderToolLeft.Visibility = System.Windows.Visibility.Hidden
            borderFileOpenPrompt.Visibility = System.Windows.Visibility.Visible
            scrollMemories.Visibility = Windows.Visibility.Hidden
            btnRead.IsEnabled = False
            btnWrite.IsEnabled = False
            btnVerify.IsEnabled = False
        End If
    End Sub


End Class
