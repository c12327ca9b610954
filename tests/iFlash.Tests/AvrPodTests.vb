Imports System.IO
Imports iFlash
Imports JDB_Elf
Imports Xunit

''' <summary>
''' AvrPod driving the pod stand-in, for the shipped XMEGA device. The stand-in keeps one target
''' per device, so these tests run one at a time.
''' </summary>
<Collection("Pod")>
Public Class AvrPodTests
    ''' <summary>
    ''' Every status text the pod raises is appended here in order, so a test reads the newest
    ''' message with Last().
    ''' </summary>
    Private ReadOnly mStatus As New List(Of String)
    ''' <summary>
    ''' Holds the first progress parameter of each eDone report; the tests expect 1 after a
    ''' successful program-and-verify and 0 after a failed verify.
    ''' </summary>
    Private ReadOnly mDone As New List(Of UInt32)
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this instance, and xUnit builds a new
    ''' class instance for each test, so each test starts with an unconnected pod and empty lists.
    ''' </summary>
    Private WithEvents mPod As New AvrPod

    Private Sub OnStatus(theStatus As String) Handles mPod.StatusReport
        mStatus.Add(theStatus)
    End Sub

    ''' <summary>
    ''' Only eDone reports are kept, and p2, p3 and op are ignored.
    ''' </summary>
    Private Sub OnProgress(theState As AvrPod.eProgress, p1 As UInt32, p2 As UInt32, p3 As UInt32, op As AvrPod.eOperations) Handles mPod.ProgressReport
        If theState = AvrPod.eProgress.eDone Then mDone.Add(p1)
    End Sub

    ''' <summary>
    ''' The pod's program and verify calls take file paths rather than arrays, so test bytes are
    ''' written to a new temporary file first.
    ''' </summary>
    Private Shared Function TempFile(data As Byte()) As String
        Dim theFile As String = Path.GetTempFileName()
        File.WriteAllBytes(theFile, data)
        Return theFile
    End Function

    ''' <summary>
    ''' Passing Mode_NotSet leaves the interface choice to Init, and the first test expects it to
    ''' resolve to Mode_JTagXMega.
    ''' </summary>
    Private Sub Connect()
        Assert.Equal(AvrPod.eErrors.eOK, mPod.Init("ATxmega128A1", "JTAGICE3", 1000000, AvrPod.eInterfaceType.Mode_NotSet))
    End Sub

    <Fact>
    Public Sub ConnectsThroughTheDeviceFileInterfaceAndReadsTheSignature()
        Connect()
        Assert.Equal(AvrPod.eInterfaceType.Mode_JTagXMega, mPod.InterfaceType)
        Assert.Equal(512UI, mPod.UserSignatureByteCount)
        Dim signature As String = "", voltage As String = ""
        Assert.Equal(AvrPod.eErrors.eOK, mPod.GetSignatureAndTargetVoltage(signature, voltage))
        Assert.Equal("0x1E974C", signature)
        Assert.Equal("3.30 V", voltage)
    End Sub

    <Fact>
    Public Sub UnknownPodOrDeviceIsRefused()
        Assert.Equal(AvrPod.eErrors.IDBE_SpecifiedPodNotFound, mPod.Init("ATxmega128A1", "NoSuchPod", 0, AvrPod.eInterfaceType.Mode_PDIXMega))
        Assert.Equal("Specified pod not found", mStatus.Last())
        Assert.Equal(AvrPod.eErrors.IDBE_CPUDescriptorNotFound, mPod.Init("ATnothing", "JTAGICE3", 0, AvrPod.eInterfaceType.Mode_PDIXMega))
        Dim signature As String = "", voltage As String = ""
        ' Both Init calls above failed, so no connection exists: the signature read returns
        ' IDBE_PodNotConnected and ReadEEPROM returns False.
        Assert.Equal(AvrPod.eErrors.IDBE_PodNotConnected, mPod.GetSignatureAndTargetVoltage(signature, voltage))
        Assert.False(mPod.ReadEEPROM(Path.GetTempFileName()))
    End Sub

    <Fact>
    Public Sub FlashIsProgrammedAtTheTextStartVerifiedAndReadBack()
        Connect()
        ' Byte values run 0 to 250 and then wrap, so byte 251 is 0, and a shifted or truncated
        ' read-back would not match.
        Dim image As Byte() = Enumerable.Range(0, 700).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim imageFile As String = TempFile(image)
        mPod.TextStartAddress = &H100
        mPod.EraseMode = AvrPod.ErasureModes.eApplication
        Assert.True(mPod.ProgramFlash(imageFile, True, True, AvrPod.eFlashType.eApplication))
        Assert.Equal(1UI, mDone.Last())

        Dim readFile As String = Path.GetTempFileName()
        Assert.True(mPod.ReadFlash(readFile, AvrPod.eFlashType.eApplication))
        Dim flash As Byte() = File.ReadAllBytes(readFile)
        ' Read-back covers the whole application section of 0x20000 bytes, whatever the image
        ' size. The image sits at 0x100 to 0x3BB, and byte 0xFF just before it still reads 0xFF.
        Assert.Equal(&H20000, flash.Length)
        Assert.Equal(image, flash.Skip(&H100).Take(700).ToArray())
        Assert.Equal(CByte(&HFF), flash(&HFF))

        ' Flipping the low bit of one byte makes the verify fail, shown both by the status text
        ' and by an eDone value of 0.
        image(650) = CByte(image(650) Xor 1)
        Assert.False(mPod.VerifyFlash(TempFile(image), AvrPod.eFlashType.eApplication))
        Assert.Equal("Failed to verify flash", mStatus.Last())
        Assert.Equal(0UI, mDone.Last())

        ' An image that runs past the end of flash is refused before anything is written.
        mPod.TextStartAddress = &H21F00
        ' With 700 bytes starting at 0x21F00, the image would end at 0x221BB.
        Assert.False(mPod.ProgramFlash(imageFile, False, False, AvrPod.eFlashType.eBootloader))
        Assert.Equal("Address range invalid", mStatus.Last())
    End Sub

    <Fact>
    Public Sub BootEraseKeepsTheApplicationAndChipEraseClearsAll()
        Connect()
        Dim image As Byte() = {1, 2, 3, 4}
        ' The application image goes at address 0 and the bootloader image at 0x20000, the same
        ' address the Elf test below reads as the .text start of boot.elf.
        mPod.TextStartAddress = 0
        Assert.True(mPod.ProgramFlash(TempFile(image), False, False, AvrPod.eFlashType.eApplication))
        mPod.TextStartAddress = &H20000
        Assert.True(mPod.ProgramFlash(TempFile(image), False, False, AvrPod.eFlashType.eBootloader))

        ' The eBoot erase clears only the bootloader section, so the boot verify fails while the
        ' application bytes at 0 still match.
        Assert.Equal(AvrPod.eErrors.eOK, mPod.EraseAction(AvrPod.ErasureModes.eBoot, 0))
        Assert.False(mPod.VerifyFlash(TempFile(image), AvrPod.eFlashType.eBootloader))
        mPod.TextStartAddress = 0
        Assert.True(mPod.VerifyFlash(TempFile(image), AvrPod.eFlashType.eApplication))

        ' A chip erase clears the application section too, so its first four bytes read back as
        ' 0xFF.
        Assert.Equal(AvrPod.eErrors.eOK, mPod.EraseAction(AvrPod.ErasureModes.eChipErase, 0))
        Assert.True(mPod.VerifyFlash(TempFile({&HFF, &HFF, &HFF, &HFF}), AvrPod.eFlashType.eApplication))
    End Sub

    <Fact>
    Public Sub EepromAndUserSignatureAreProgrammedVerifiedAndErased()
        Connect()
        ' Values count down from 255 to 56 and repeat: i=0 gives 255, i=199 gives 56, and i=200
        ' gives 255 again.
        Dim data As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(255 - (i Mod 200))).ToArray()
        Dim dataFile As String = TempFile(data)
        mPod.EraseEEPROM = True
        Assert.True(mPod.ProgramEEPROM(dataFile, True))
        Assert.True(mPod.VerifyEEPROM(dataFile))
        ' After the eEEPROM erase the contents no longer match the file, so the verify fails.
        Assert.Equal(AvrPod.eErrors.eOK, mPod.EraseAction(AvrPod.ErasureModes.eEEPROM, 0))
        Assert.False(mPod.VerifyEEPROM(dataFile))
        Assert.Equal("Failed to verify EEPROM", mStatus.Last())

        ' Without the erase, bytes past the file keep what the EEPROM held.
        Assert.True(mPod.ProgramEEPROM(TempFile(New Byte(599) {}), False))
        mPod.EraseEEPROM = False
        Assert.True(mPod.ProgramEEPROM(dataFile, False))
        Dim readFile As String = Path.GetTempFileName()
        Assert.True(mPod.ReadEEPROM(readFile))
        Dim eeprom As Byte() = File.ReadAllBytes(readFile)
        Assert.Equal(data, eeprom.Take(300).ToArray())
        ' Byte 400 lies beyond the 300-byte file, so it still holds the zero written by the
        ' earlier 600-byte image.
        Assert.Equal(CByte(0), eeprom(400))

        Assert.True(mPod.ProgramFlash(dataFile, True, True, AvrPod.eFlashType.eUserSignature))
        Assert.True(mPod.ReadFlash(readFile, AvrPod.eFlashType.eUserSignature))
        ' The 300-byte file fits the user signature, and read-back always returns the full 512
        ' bytes that UserSignatureByteCount reported.
        Assert.Equal(512, File.ReadAllBytes(readFile).Length)
        ' New Byte(600) holds 601 bytes, which is more than the 512-byte user signature, so
        ' programming is refused.
        Assert.False(mPod.ProgramFlash(TempFile(New Byte(600) {}), False, False, AvrPod.eFlashType.eUserSignature))
    End Sub
End Class

Public Class ElfAndErrorTextTests
    <Fact>
    Public Sub TextStartComesFromTheElfFile()
        Dim theElf As New Elf
        ' Seeded with 7 so the test shows that a successful lookup overwrites the value and a
        ' failed one leaves the last value in place.
        Dim theStart As UInt32 = 7
        Assert.True(theElf.Load(Path.Combine(AppContext.BaseDirectory, "boot.elf")))
        Assert.True(theElf.GetSectionStart(".text", theStart))
        Assert.Equal(&H20000UI, theStart)
        Assert.False(theElf.GetSectionStart(".bootloader", theStart))
        Assert.Equal(&H20000UI, theStart)

        Assert.False(theElf.Load(Path.Combine(AppContext.BaseDirectory, "missing.elf")))
        ' An XML file does not load as ELF, and after that failed load even the .text lookup
        ' fails.
        Assert.False(theElf.Load(Path.Combine(AppContext.BaseDirectory, "ATxmega128A1.xml")))
        Assert.False(theElf.GetSectionStart(".text", theStart))
    End Sub

    <Fact>
    Public Sub ErrorTextForACodeInTheTableAndOnePastIt()
        Assert.Equal("OK", JDB_ErrorText.getErrorText(AvrPod.eErrors.eOK))
        Assert.Equal("Specified pod not found", JDB_ErrorText.getErrorText(AvrPod.eErrors.IDBE_SpecifiedPodNotFound))
        ' Plain integer codes are accepted: 121 is the last code with its own text, and 122, one
        ' past it, falls back to "Unknown error code".
        Assert.Equal("Failed to program EEPROM", JDB_ErrorText.getErrorText(121))
        Assert.Equal("Unknown error code", JDB_ErrorText.getErrorText(122))
    End Sub
End Class
