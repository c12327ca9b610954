Imports System.IO
Imports DebugBar.SVD
Imports Xunit

Public Class XMLReaderTests
    ''' <summary>
    ''' The device and mapping files are read from beside the test binaries.
    ''' </summary>
    Private ReadOnly mDevices As String = AppContext.BaseDirectory

    ''' <summary>
    ''' A fresh folder holding a copy of one shipped device file, so that override files stay apart.
    ''' </summary>
    Private Function DeviceFolder(cpuName As String) As String
        ' A random name gives each call its own folder, so overrides saved by one test are not
        ' seen by another.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(mDevices, cpuName & ".xml"), Path.Combine(folder, cpuName & ".xml"))
        Return folder
    End Function

    <Fact>
    Public Sub ArmDeviceIsSortedWithDerivedPeripheralsAndRegisters()
        Dim reader As New XMLReader
        Assert.True(reader.ReadCpuDescriptor(New Uri(Path.Combine(mDevices, "x.dll")).AbsoluteUri.Replace("/x.dll", ""), "STM32F030", "", ""))
        Assert.Equal("STM32F030", reader.getDeviceName())
        Assert.Equal(32UI, reader.DefaultRegisterSize)
        Dim names = Enumerable.Range(0, CInt(reader.PeripheralCount)).Select(Function(i) reader.getPeripheralName(i)).ToArray()
        ' The indexes used below are positions in this list, so they hold only while the order
        ' stays as asserted.
        Assert.Equal({"TIM3", "RCC", "GPIOA", "GPIOB"}, names)

        Dim gpiob As Integer = reader.getPeripheralIndexFromName("GPIOB")
        Assert.Equal(&H48000400UI, reader.getPeripheralBaseAddress(gpiob))
        Assert.Equal("General-purpose I/O port B", reader.getPeripheralDesc(gpiob))
        Assert.Equal(3UI, reader.getPeripheralRegisterCount(gpiob))
        Assert.Equal("ODR", reader.getRegisterName(gpiob, 2))
        Assert.Equal(&H14UI, reader.getRegisterAddressOffset(gpiob, 2))
        Assert.Equal(XMLReader.IDB_ACCESS_TYPE.Read, reader.getRegisterAccess(gpiob, 1))

        Dim tim3 As Integer = reader.getPeripheralIndexFromName("TIM3")
        ' Register index 1 of TIM3 is CCR1, as the override key in the override test shows, and
        ' CCR2 follows at index 2.
        Assert.Equal("CCR2", reader.getRegisterName(tim3, 2))
        Assert.Equal(&H38UI, reader.getRegisterAddressOffset(tim3, 2))
        ' A field can be narrower than its register: here 16 bits of 32.
        Assert.Equal(16UI, reader.getFieldWidth(tim3, 2, 0))
        Assert.Equal(32UI, reader.getRegisterSize(tim3, 2))

        Dim rcc As Integer = reader.getPeripheralIndexFromName("RCC")
        Assert.Equal(3UI, reader.getFieldOffset(rcc, 0, 2))
        Assert.Equal(5UI, reader.getFieldWidth(rcc, 0, 2))
        ' Fields of one register can differ in access: field 1 is read-only and field 0 is
        ' read-write.
        Assert.Equal(XMLReader.IDB_ACCESS_TYPE.Read, reader.getFieldAccess(rcc, 0, 1))
        Assert.Equal(XMLReader.IDB_ACCESS_TYPE.ReadWrite, reader.getFieldAccess(rcc, 0, 0))
    End Sub

    <Fact>
    Public Sub AvrDeviceReportsFamilyMemoriesInterfacesFusesAndLockbits()
        Dim reader As New XMLReader
        Assert.True(reader.ReadCpuDescriptor(mDevices, "ATxmega128A1", "", ""))
        Assert.Equal(XMLReader.IDB_ATMEL_FAMILIES.eXMega, reader.getDeviceFamily())
        Dim start As UInt32, size As UInt32
        reader.getMemorySpace(XMLReader.MemoryTypes.eFlash, start, size)
        ' SimulatedPod sizes its flash and EEPROM arrays from these figures, 0x22000 and 0x800
        ' bytes, filled with 0xFF. Because this is an XMEGA part, it also gets a 512-byte user
        ' signature.
        Assert.Equal(&H22000UI, size)
        reader.getMemorySpace(XMLReader.MemoryTypes.eEEPROM, start, size)
        Assert.Equal(&H800UI, size)
        reader.getMemorySpace(XMLReader.MemoryTypes.eRam, start, size)
        Assert.Equal(&H2000UI, start)
        Assert.Equal({XMLReader.IDB_POD_INTERFACE_TYPE.eInterface_JTAG}, reader.DeviceName.Interfaces)

        Dim fuses = reader.FuseRegisters
        ' Offset 3 has no fuse register. SimulatedPod still makes its fuse array the highest
        ' offset plus one, 6 bytes, so the gap takes a byte too.
        Assert.Equal({0UI, 1UI, 2UI, 4UI, 5UI}, fuses.Select(Function(r) r.dwOffset).ToArray())
        Dim userId = fuses(0).oFuses(0)
        Assert.Equal(&HFFUI, userId.dwMask)
        ' A field without enumerated values has eValues set to Nothing, not an empty array.
        Assert.Null(userId.eValues)
        ' List position 3 is the register at offset 4.
        Dim startup = fuses(3).oFuses(1)
        Assert.Equal("STARTUPTIME", startup.strEnumeration)
        ' The mask 0xC covers bits 2 and 3.
        Assert.Equal(&HCUI, startup.dwMask)
        Assert.Equal("0MS", startup.eValues(2).wcsName)
        Assert.Equal(3UI, startup.eValues(2).dwValue)

        Dim lockbits = reader.LockbitRegisters
        Assert.Single(lockbits)
        Assert.Equal(&HC0UI, lockbits(0).oLockbits(0).dwMask)
        Assert.Equal(4, lockbits(0).oLockbits(0).eValues.Length)
    End Sub

    <Fact>
    Public Sub OverridesSetByNamesAndByIndexesSurviveAReload()
        Dim folder As String = DeviceFolder("STM32F030")
        Dim reader As New XMLReader
        Assert.True(reader.ReadCpuDescriptor(folder, "STM32F030", "1.0", ""))
        ' The same override applied twice must leave only one entry, as the key list after the
        ' reload shows.
        reader.UpdateOverride("RCC", "", "", XMLReader.SVD_Overrides.eOverrides.HidePeripheral, True)
        reader.UpdateOverride("RCC", "", "", XMLReader.SVD_Overrides.eOverrides.HidePeripheral, True)
        Dim tim3 As Integer = reader.getPeripheralIndexFromName("TIM3")
        ' Indexes address the same kind of override as names do: peripheral TIM3, register 1
        ' (CCR1), field 0.
        reader.UpdateOverride(CUInt(tim3), 1UI, 0UI, XMLReader.SVD_Overrides.eOverrides.RenderAsBits, True)

        Dim reloaded As New XMLReader
        ' A new reader shows that the overrides were saved in the folder and not only held in
        ' memory.
        Assert.True(reloaded.ReadCpuDescriptor(folder, "STM32F030", "", ""))
        Assert.True(reloaded.isPeripheralHidden(reloaded.getPeripheralIndexFromName("RCC")))
        Assert.False(reloaded.isPeripheralHidden(reloaded.getPeripheralIndexFromName("GPIOA")))
        ' tim3 comes from the first reader, which works because both loads give the same
        ' peripheral order.
        Assert.True(reloaded.getFieldRenderAsBits(tim3, 1, 0))
        Assert.False(reloaded.getFieldRenderAsBits(tim3, 2, 0))
        ' Keys join the peripheral, register and field names with dashes. An override on a whole
        ' peripheral leaves the last two empty, as in RCC--.
        Assert.Equal({"RCC--", "TIM3-CCR1-CCR"}, reloaded.PeripheralOverrides.Keys.ToArray())

        ' Clearing one override drops it from the file as well.
        reloaded.UpdateOverride("RCC", "", "", XMLReader.SVD_Overrides.eOverrides.HidePeripheral, False)
        Dim third As New XMLReader
        Assert.True(third.ReadCpuDescriptor(folder, "STM32F030", "", ""))
        Assert.Equal({"TIM3-CCR1-CCR"}, third.PeripheralOverrides.Keys.ToArray())

        ' A peripheral without a register array is written without its registers.
        Dim device As New XMLReader.Device
        third.getDeviceData(device)
        ' sRegisters is set to Nothing on the data from getDeviceData before the next override is
        ' saved, and the reload below still has to find both keys.
        device.Peripherals(third.getPeripheralIndexFromName("GPIOA")).sRegisters = Nothing
        third.UpdateOverride("GPIOB", "", "", XMLReader.SVD_Overrides.eOverrides.HidePeripheral, True)
        Dim fourth As New XMLReader
        Assert.True(fourth.ReadCpuDescriptor(folder, "STM32F030", "", ""))
        Assert.Equal({"GPIOB--", "TIM3-CCR1-CCR"}, fourth.PeripheralOverrides.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub MappingFileCountsOnlyTheEntriesItMapped()
        Dim reader As New XMLReader
        ' The shipped mapping file counts two CPUs, but ReadCPUMappingFile returns 1 for it.
        Assert.Equal(1, reader.ReadCPUMappingFile(Path.Combine(mDevices, "cpu_mapping.xml")))
        Assert.Equal(2, reader.CpuCount)

        Dim duplicate As String = Path.GetTempFileName()
        ' Two entries are named A, and one entry has no file element.
        File.WriteAllText(duplicate, "<idb_cpus><cpu><name>A</name><file>a.xml</file></cpu><cpu><name>A</name><file>b.xml</file></cpu><cpu><name>C</name></cpu></idb_cpus>")
        Dim second As New XMLReader
        ' Neither the duplicate A nor C without a file counts as mapped, and only one CPU is
        ' counted.
        Assert.Equal(0, second.ReadCPUMappingFile(duplicate))
        Assert.Equal(1, second.CpuCount)
    End Sub

    <Fact>
    Public Sub MissingOrMalformedDeviceFilesFail()
        Dim reader As New XMLReader
        Assert.False(reader.ReadCpuDescriptor(mDevices, "NoSuchCpu", "", ""))
        ' A mapping file that does not exist gives 0 rather than an exception.
        Assert.Equal(0, reader.ReadCPUMappingFile(Path.Combine(mDevices, "nothing.xml")))

        Dim folder As String = DeviceFolder("STM32F030")
        ' derivedFrom names a peripheral that is not in the file, so the load fails.
        File.WriteAllText(Path.Combine(folder, "Broken.xml"), "<device><name>Broken</name><size>32</size><peripherals><peripheral derivedFrom=""NONE""><name>P</name><baseAddress>0</baseAddress></peripheral></peripherals></device>")
        Assert.False(reader.ReadCpuDescriptor(folder, "Broken", "", ""))
        File.WriteAllText(Path.Combine(folder, "Truncated.xml"), "<device><name>T</name>")
        ' XML cut off before its end tags gives False rather than an exception.
        Assert.False(reader.ReadCpuDescriptor(folder, "Truncated", "", ""))
    End Sub
End Class
