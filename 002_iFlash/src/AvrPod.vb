Imports System.IO
Imports AvrPodStandIn
Imports DebugBar.SVD

''' <summary>
''' Drives the debug pod that the project names, and the AVR chip behind it, for MainWindow's device
''' jobs. Results and failures go out as StatusReport texts and ProgressReport steps, and each job
''' returns whether it worked.
''' </summary>
Public Class AvrPod

#Region "Enums"
    ''' <summary>
    ''' Each value is the code of its text in JDB_ErrorText's table.
    ''' </summary>
    Public Enum eErrors As UInteger
        eOK = 0
        IDBE_FileNotFound = 6
        IDBE_CPUDescriptorNotFound = 26
        IDBE_AddressRangeInvalid = 35
        IDBE_PodNotConnected = 37
        IDBE_SpecifiedPodNotFound = 41
        IDBE_UnknownConnectionType = 74
        IDBE_FailedToVerifyFuses = 116
        IDBE_FailedToVerifyFlash = 117
        IDBE_FailedToVerifyEEPROM = 118
    End Enum

    Public Enum eInterfaceType
        Mode_NotSet = 0
        Mode_DebugWire
        Mode_JTagMegaAVR
        Mode_JTagXMega
        Mode_PDIXMega
    End Enum

    Public Enum eEEPROMOptions
        eSaveEEPROM = 0
        eProgramFromPragma
    End Enum

    Public Enum eFlashType
        eApplication = 0
        eBootloader
        eUserSignature
    End Enum

    Public Enum ErasureModes
        eChipErase = 0
        eApplication
        eBoot
        eEEPROM
        eBootSection
        eUserSignature
    End Enum

    Public Enum eProgress
        eStart = 0
        eStep
        eDone
    End Enum

    Public Enum eOperations
        eRead = 0
        eWrite
        eVerify
    End Enum
#End Region

    ''' <summary>
    ''' eStart carries minimum, maximum and step, eStep the position, eDone non-zero for a pass.
    ''' </summary>
    Public Event ProgressReport(theState As eProgress, parameter1 As UInt32, parameter2 As UInt32, parameter3 As UInt32, Operation As eOperations)
    Public Event StatusReport(theStatus As String)

    Private Const cPageSize As Integer = 256

    Private mTarget As SimulatedPod
    Private mDevice As XMLReader
    Private mInterface As eInterfaceType = eInterfaceType.Mode_NotSet

    Public Property TextStartAddress As UInt32
    Public Property EraseMode As ErasureModes = ErasureModes.eChipErase
    Public Property xMega As Boolean
    Public Property BootLoader As Boolean
    Public Property EraseEEPROM As Boolean

    Public ReadOnly Property InterfaceType As eInterfaceType
        Get
            Return mInterface
        End Get
    End Property

    Public ReadOnly Property UserSignatureByteCount As UInt32
        Get
            Return If(mTarget Is Nothing, 0UI, CUInt(mTarget.Size(SimulatedPod.MemoryTypes.UserSignature)))
        End Get
    End Property

#Region "Connection"
    ''' <summary>
    ''' Reads the device file from the program's folder and connects to the pod. With Mode_NotSet
    ''' the first interface that the device file lists and the pod can use is taken.
    ''' </summary>
    Public Function Init(theDevice As String, thePodType As String, theJtagFrequency As UInt32, theInterface As eInterfaceType) As eErrors
        Dim theFolder As String = AppContext.BaseDirectory
        mTarget = Nothing
        mDevice = New XMLReader
        If Not mDevice.ReadCpuDescriptor(theFolder, theDevice, "", "") Then Return Failed(eErrors.IDBE_CPUDescriptorNotFound)

        If theInterface = eInterfaceType.Mode_NotSet Then
            For Each theDeviceInterface As XMLReader.IDB_POD_INTERFACE_TYPE In mDevice.DeviceName.Interfaces
                Select Case theDeviceInterface
                    Case XMLReader.IDB_POD_INTERFACE_TYPE.eInterface_JTAG
                        theInterface = If(IsXMegaDevice(), eInterfaceType.Mode_JTagXMega, eInterfaceType.Mode_JTagMegaAVR)
                    Case XMLReader.IDB_POD_INTERFACE_TYPE.eInterface_ISP, XMLReader.IDB_POD_INTERFACE_TYPE.eInterface_DebugWire
                        theInterface = eInterfaceType.Mode_DebugWire
                End Select
                If theInterface <> eInterfaceType.Mode_NotSet Then Exit For
            Next
            If theInterface = eInterfaceType.Mode_NotSet Then Return Failed(eErrors.IDBE_UnknownConnectionType)
        End If

        mTarget = SimulatedPod.Connect(thePodType, theFolder, theDevice)
        If mTarget Is Nothing Then Return Failed(eErrors.IDBE_SpecifiedPodNotFound)
        mInterface = theInterface
        RaiseEvent StatusReport(String.Format("Connected to {0} for {1} over {2}, JTAG clock {3} Hz", thePodType, theDevice, theInterface, theJtagFrequency))
        Return eErrors.eOK
    End Function

    Public Sub ShutDown()
        mTarget = Nothing
    End Sub

    Public Function GetSignatureAndTargetVoltage(ByRef theSignature As String, ByRef theVoltage As String) As eErrors
        If mTarget Is Nothing Then Return Failed(eErrors.IDBE_PodNotConnected)
        theSignature = String.Format("0x{0:X6}", mTarget.Signature)
        theVoltage = String.Format("{0:0.00} V", mTarget.TargetVoltage)
        RaiseEvent StatusReport(String.Format("Signature {0}, target voltage {1}", theSignature, theVoltage))
        Return eErrors.eOK
    End Function
#End Region

#Region "Fuses and lock bits"
    ''' <summary>
    ''' The collection is the lock bits when its controls are, else the fuses.
    ''' </summary>
    Private Function FuseMemory(theFuses As Fuses) As SimulatedPod.MemoryTypes
        Return If(theFuses.Any(Function(x) x.IsLockbits), SimulatedPod.MemoryTypes.Lockbits, SimulatedPod.MemoryTypes.Fuses)
    End Function

    Private Function LoadFuseBytes(theFuses As Fuses) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        Dim theMemory As SimulatedPod.MemoryTypes = FuseMemory(theFuses)
        Dim theBytes As Byte() = mTarget.Read(theMemory, 0, mTarget.Size(theMemory))
        theFuses.FuseByteCount = CUInt(theBytes.Length)
        For i As Integer = 0 To theBytes.Length - 1
            theFuses.FuseByte(CUInt(i)) = theBytes(i)
        Next
        Return True
    End Function

    Public Function ReadFuses(theFuses As Fuses) As Boolean
        If Not LoadFuseBytes(theFuses) Then Return False
        theFuses.FuseBytesRead = True
        Return Done("Read {0}", FuseMemory(theFuses))
    End Function

    ''' <summary>
    ''' Writes the bytes of the device file's fuse (or lock-bit) registers as the controls set them.
    ''' </summary>
    Public Function WriteFuses(theFuses As Fuses, verify As Boolean) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        Dim theMemory As SimulatedPod.MemoryTypes = FuseMemory(theFuses)
        Dim theOffsets = If(theMemory = SimulatedPod.MemoryTypes.Lockbits,
                            mDevice.LockbitRegisters.Select(Function(r) r.dwOffset),
                            mDevice.FuseRegisters.Select(Function(r) r.dwOffset))
        For Each theOffset As UInt32 In theOffsets
            mTarget.Write(theMemory, theOffset, {theFuses.FuseByte(theOffset)})
        Next
        If verify Then Return VerifyFuses(theFuses)
        Return Done("Wrote {0}", theMemory)
    End Function

    ''' <summary>
    ''' Reads the target into the controls in verify mode, so that they compare rather than take
    ''' the values. After a failure the controls give their values back to the bytes.
    ''' </summary>
    Public Function VerifyFuses(theFuses As Fuses) As Boolean
        theFuses.VerifyFailed = False
        theFuses.VerifyMode = True
        Dim loaded As Boolean = LoadFuseBytes(theFuses)
        theFuses.VerifyMode = False
        If Not loaded Then Return False
        Dim passed As Boolean = Not theFuses.VerifyFailed
        theFuses.RefreshOnFailed()
        If Not passed Then Return Fail(eErrors.IDBE_FailedToVerifyFuses)
        Return Done("Verified {0}", FuseMemory(theFuses))
    End Function
#End Region

#Region "Flash, EEPROM and user signature"
    Private Function IsXMegaDevice() As Boolean
        Return mDevice.getDeviceFamily() = XMLReader.IDB_ATMEL_FAMILIES.eXMega
    End Function

    ''' <summary>
    ''' XMEGA flash is an application section whose size is a power of two, followed by the boot
    ''' section. Other parts are taken as one application section.
    ''' </summary>
    Private Function ApplicationSize() As Integer
        Dim theSize As Integer = mTarget.Size(SimulatedPod.MemoryTypes.Flash)
        If Not IsXMegaDevice() Then Return theSize
        Dim theApplication As Integer = 1
        While theApplication * 2 <= theSize
            theApplication *= 2
        End While
        Return theApplication
    End Function

    Private Function FlashMemory(theType As eFlashType) As SimulatedPod.MemoryTypes
        Return If(theType = eFlashType.eUserSignature, SimulatedPod.MemoryTypes.UserSignature, SimulatedPod.MemoryTypes.Flash)
    End Function

    ''' <summary>
    ''' Application and boot loader images go to TextStartAddress, a user signature to the start of
    ''' its row.
    ''' </summary>
    Private Function FlashAddress(theType As eFlashType) As UInt32
        Return If(theType = eFlashType.eUserSignature, 0UI, TextStartAddress)
    End Function

    Public Function ReadFlash(theFile As String, theType As eFlashType) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        Dim theStart As Integer = If(theType = eFlashType.eBootloader, ApplicationSize(), 0)
        Dim theEnd As Integer = If(theType = eFlashType.eApplication, ApplicationSize(), mTarget.Size(FlashMemory(theType)))
        Return ReadToFile(FlashMemory(theType), CUInt(theStart), theEnd - theStart, theFile)
    End Function

    ''' <summary>
    ''' Erasing first uses EraseMode.
    ''' </summary>
    Public Function ProgramFlash(theFile As String, eraseFirst As Boolean, verify As Boolean, theType As eFlashType) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        If eraseFirst AndAlso EraseAction(EraseMode, 0) <> eErrors.eOK Then Return False
        Return WriteFromFile(FlashMemory(theType), FlashAddress(theType), theFile, verify)
    End Function

    Public Function VerifyFlash(theFile As String, theType As eFlashType) As Boolean
        Return VerifyFile(FlashMemory(theType), FlashAddress(theType), theFile)
    End Function

    Public Function ReadEEPROM(theFile As String) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        Return ReadToFile(SimulatedPod.MemoryTypes.EEPROM, 0, mTarget.Size(SimulatedPod.MemoryTypes.EEPROM), theFile)
    End Function

    ''' <summary>
    ''' Erases the EEPROM first when EraseEEPROM is set.
    ''' </summary>
    Public Function ProgramEEPROM(theFile As String, verify As Boolean) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        If EraseEEPROM AndAlso EraseAction(ErasureModes.eEEPROM, 0) <> eErrors.eOK Then Return False
        Return WriteFromFile(SimulatedPod.MemoryTypes.EEPROM, 0, theFile, verify)
    End Function

    Public Function VerifyEEPROM(theFile As String) As Boolean
        Return VerifyFile(SimulatedPod.MemoryTypes.EEPROM, 0, theFile)
    End Function

    ''' <summary>
    ''' Parts other than XMEGA erase their flash only with a chip erase, which also clears the
    ''' EEPROM and the lock bits.
    ''' </summary>
    Public Function EraseAction(theMode As ErasureModes, theParameter As UInt32) As eErrors
        If mTarget Is Nothing Then Return Failed(eErrors.IDBE_PodNotConnected)
        Dim theFlashSize As Integer = mTarget.Size(SimulatedPod.MemoryTypes.Flash)
        If Not IsXMegaDevice() AndAlso theMode <> ErasureModes.eEEPROM AndAlso theMode <> ErasureModes.eUserSignature Then
            theMode = ErasureModes.eChipErase
        End If
        Select Case theMode
            Case ErasureModes.eChipErase
                mTarget.Erase(SimulatedPod.MemoryTypes.Flash, 0, theFlashSize)
                mTarget.Erase(SimulatedPod.MemoryTypes.EEPROM, 0, mTarget.Size(SimulatedPod.MemoryTypes.EEPROM))
                mTarget.Erase(SimulatedPod.MemoryTypes.Lockbits, 0, mTarget.Size(SimulatedPod.MemoryTypes.Lockbits))
            Case ErasureModes.eApplication
                mTarget.Erase(SimulatedPod.MemoryTypes.Flash, 0, ApplicationSize())
            Case ErasureModes.eBoot, ErasureModes.eBootSection
                mTarget.Erase(SimulatedPod.MemoryTypes.Flash, CUInt(ApplicationSize()), theFlashSize - ApplicationSize())
            Case ErasureModes.eEEPROM
                mTarget.Erase(SimulatedPod.MemoryTypes.EEPROM, 0, mTarget.Size(SimulatedPod.MemoryTypes.EEPROM))
            Case ErasureModes.eUserSignature
                mTarget.Erase(SimulatedPod.MemoryTypes.UserSignature, 0, mTarget.Size(SimulatedPod.MemoryTypes.UserSignature))
        End Select
        RaiseEvent StatusReport(String.Format("Erase done: {0}", theMode))
        Return eErrors.eOK
    End Function
#End Region

#Region "Transfers"
    Private Function ReadToFile(theMemory As SimulatedPod.MemoryTypes, theAddress As UInt32, theCount As Integer, theFile As String) As Boolean
        Dim theData(theCount - 1) As Byte
        Transfer(eOperations.eRead, theMemory, theAddress, theData)
        File.WriteAllBytes(theFile, theData)
        Return Done("Read {0} to " & theFile, theMemory)
    End Function

    ''' <summary>
    ''' The file's bytes, or Nothing after a failure report when the file is missing or does not
    ''' fit in the memory from theAddress.
    ''' </summary>
    Private Function ReadImage(theMemory As SimulatedPod.MemoryTypes, theAddress As UInt32, theFile As String) As Byte()
        If Not File.Exists(theFile) Then
            Fail(eErrors.IDBE_FileNotFound)
            Return Nothing
        End If
        Dim theData As Byte() = File.ReadAllBytes(theFile)
        If theAddress + theData.Length > mTarget.Size(theMemory) Then
            Fail(eErrors.IDBE_AddressRangeInvalid)
            Return Nothing
        End If
        Return theData
    End Function

    Private Function WriteFromFile(theMemory As SimulatedPod.MemoryTypes, theAddress As UInt32, theFile As String, verify As Boolean) As Boolean
        Dim theData As Byte() = ReadImage(theMemory, theAddress, theFile)
        If theData Is Nothing Then Return False
        Transfer(eOperations.eWrite, theMemory, theAddress, theData)
        If verify Then Return CompareImage(theMemory, theAddress, theData, theFile)
        Return Done("Programmed {0} from " & theFile, theMemory)
    End Function

    Private Function VerifyFile(theMemory As SimulatedPod.MemoryTypes, theAddress As UInt32, theFile As String) As Boolean
        If mTarget Is Nothing Then Return Fail(eErrors.IDBE_PodNotConnected)
        Dim theData As Byte() = ReadImage(theMemory, theAddress, theFile)
        If theData Is Nothing Then Return False
        Return CompareImage(theMemory, theAddress, theData, theFile)
    End Function

    Private Function CompareImage(theMemory As SimulatedPod.MemoryTypes, theAddress As UInt32, theData As Byte(), theFile As String) As Boolean
        If Not Transfer(eOperations.eVerify, theMemory, theAddress, theData) Then
            Return Fail(If(theMemory = SimulatedPod.MemoryTypes.EEPROM, eErrors.IDBE_FailedToVerifyEEPROM, eErrors.IDBE_FailedToVerifyFlash))
        End If
        Return Done("Verified {0} against " & theFile, theMemory)
    End Function

    ''' <summary>
    ''' Reads into theData, writes it or compares it, a page at a time, reporting progress. Returns
    ''' False when a compare finds a difference.
    ''' </summary>
    Private Function Transfer(theOperation As eOperations, theMemory As SimulatedPod.MemoryTypes, theAddress As UInt32, theData As Byte()) As Boolean
        RaiseEvent ProgressReport(eProgress.eStart, 0, CUInt(theData.Length), cPageSize, theOperation)
        For theOffset As Integer = 0 To theData.Length - 1 Step cPageSize
            Dim theCount As Integer = Math.Min(cPageSize, theData.Length - theOffset)
            Dim thePage As UInt32 = theAddress + CUInt(theOffset)
            Select Case theOperation
                Case eOperations.eRead
                    Array.Copy(mTarget.Read(theMemory, thePage, theCount), 0, theData, theOffset, theCount)
                Case eOperations.eWrite
                    mTarget.Write(theMemory, thePage, theData.Skip(theOffset).Take(theCount).ToArray())
                Case eOperations.eVerify
                    If Not mTarget.Read(theMemory, thePage, theCount).SequenceEqual(theData.Skip(theOffset).Take(theCount)) Then Return False
            End Select
            RaiseEvent ProgressReport(eProgress.eStep, CUInt(theOffset + theCount), 0, 0, theOperation)
        Next
        Return True
    End Function

    Private Function Done(theFormat As String, theMemory As SimulatedPod.MemoryTypes) As Boolean
        RaiseEvent StatusReport(String.Format(theFormat, theMemory))
        RaiseEvent ProgressReport(eProgress.eDone, 1, 0, 0, eOperations.eRead)
        Return True
    End Function

    Private Function Failed(theError As eErrors) As eErrors
        RaiseEvent StatusReport(JDB_ErrorText.getErrorText(theError))
        RaiseEvent ProgressReport(eProgress.eDone, 0, 0, 0, eOperations.eRead)
        Return theError
    End Function

    Private Function Fail(theError As eErrors) As Boolean
        Failed(theError)
        Return False
    End Function
#End Region

End Class
