' STAND-IN: this is not a driver for a real AVR debug pod. It stands for the pod that iFlash's
' AvrPod talks to and for the AVR chip on the pod's cable: a simulated target, sized from the
' device file, whose flash, EEPROM, user signature, fuse and lock-bit bytes erase to 0xFF and read
' back what was written, with the signature that the device file names and a target voltage.
Imports DebugBar.SVD

Public Class SimulatedPod

    Public Enum MemoryTypes
        Flash
        EEPROM
        UserSignature
        Fuses
        Lockbits
    End Enum

    ''' <summary>
    ''' The pod names that this stand-in answers to.
    ''' </summary>
    Public Shared ReadOnly KnownPods As String() = {"JTAGICE3", "Atmel-ICE", "JTAGICE mkII", "AVR Dragon", "AVRISP mkII"}

    ''' <summary>
    ''' Only XMEGA parts have a user signature row; it is one flash page.
    ''' </summary>
    Private Const cXMegaUserSignatureSize As Integer = 512

    ''' <summary>
    ''' A target keeps its memories between connections, as a chip left on the cable does.
    ''' </summary>
    Private Shared ReadOnly sTargets As New Dictionary(Of String, SimulatedPod)

    Private ReadOnly mMemories As New Dictionary(Of MemoryTypes, Byte())

    Public ReadOnly Property Signature As UInt32

    Public Property TargetVoltage As Double = 3.3

    ''' <summary>
    ''' Returns Nothing for a pod name it does not know or a device file it cannot read.
    ''' </summary>
    Public Shared Function Connect(podName As String, deviceFolder As String, deviceName As String) As SimulatedPod
        If Not KnownPods.Contains(podName, StringComparer.OrdinalIgnoreCase) Then Return Nothing
        SyncLock sTargets
            If Not sTargets.ContainsKey(deviceName) Then
                Dim device As New XMLReader
                If Not device.ReadCpuDescriptor(deviceFolder, deviceName, "", "") Then Return Nothing
                Dim deviceFile As New System.Xml.XmlDocument
                deviceFile.Load(IO.Path.Combine(deviceFolder, device.FileFromName(deviceName)))
                sTargets(deviceName) = New SimulatedPod(device, deviceFile.SelectSingleNode("device/signature").InnerText)
            End If
            Return sTargets(deviceName)
        End SyncLock
    End Function

    Private Sub New(device As XMLReader, signatureText As String)
        Signature = Convert.ToUInt32(signatureText, 16)
        Dim start As UInt32, size As UInt32
        device.getMemorySpace(XMLReader.MemoryTypes.eFlash, start, size)
        mMemories(MemoryTypes.Flash) = New Byte(CInt(size) - 1) {}
        device.getMemorySpace(XMLReader.MemoryTypes.eEEPROM, start, size)
        mMemories(MemoryTypes.EEPROM) = New Byte(CInt(size) - 1) {}
        Dim userSignatureSize As Integer = If(device.getDeviceFamily() = XMLReader.IDB_ATMEL_FAMILIES.eXMega, cXMegaUserSignatureSize, 0)
        mMemories(MemoryTypes.UserSignature) = New Byte(userSignatureSize - 1) {}
        mMemories(MemoryTypes.Fuses) = New Byte(device.FuseRegisters.Select(Function(r) CInt(r.dwOffset) + 1).DefaultIfEmpty(0).Max() - 1) {}
        mMemories(MemoryTypes.Lockbits) = New Byte(device.LockbitRegisters.Select(Function(r) CInt(r.dwOffset) + 1).DefaultIfEmpty(0).Max() - 1) {}
        For Each memory As Byte() In mMemories.Values
            Array.Fill(memory, CByte(&HFF))
        Next
    End Sub

    Public Function Size(memory As MemoryTypes) As Integer
        Return mMemories(memory).Length
    End Function

    Public Function Read(memory As MemoryTypes, address As UInt32, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Array.Copy(mMemories(memory), CLng(address), data, 0, count)
        Return data
    End Function

    Public Sub Write(memory As MemoryTypes, address As UInt32, data As Byte())
        Array.Copy(data, 0, mMemories(memory), CLng(address), data.Length)
    End Sub

    Public Sub [Erase](memory As MemoryTypes, address As UInt32, count As Integer)
        Array.Fill(mMemories(memory), CByte(&HFF), CInt(address), count)
    End Sub

End Class
