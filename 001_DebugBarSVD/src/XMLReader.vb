' Loads microcontroller descriptions from XML files and serves them to callers by index.
' ReadCPUMappingFile fills a map from cpu name to file. ReadCpuDescriptor parses one device file
' into the shared sDevice structure (memories, interfaces, peripherals with registers and bit
' fields, fuses and lock bits) and then replays any override file stored beside it. The get
' members read sDevice by peripheral, register and field index, and the peripheral index follows
' the order after sorting by base address. Overrides (hidden peripherals and fields rendered as
' bits) go through UpdateOverride, which sets the flags in sDevice, records them in mOverrides
' under GetOverrideKey keys and rewrites the override file after each change made outside the
' replay.
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.Linq

Imports System.Math
Imports System.String
Imports System.Runtime.InteropServices


Public Class XMLReader
    Public Const IDB_REG_SHORT_NAME_LENGTH = 16
    Public Const IDB_REG_NAME_LENGTH = 128
    Public Const IDB_MAX_BIT_DEFS = 8
    Private Const IDB_MAX_CPU_REG_DEFS = 256
    Private Const IDB_MAX_GROUP_REG_DEFS = 64
    Public Const IDB_CPU_NAME_LENGTH = 32
    Public Const IDB_MAX_CPUS = 256

    ''' <summary>
    ''' Path of the override file, set by ReadCpuDescriptor to the cpu name plus ".ovd" in the
    ''' device folder. OutputOverrideFile writes to it, so it must be set before any override is
    ''' saved.
    ''' </summary>
    Private mOVD_Filename As String
    ''' <summary>
    ''' Version written into the override file; when the caller passes an empty one,
    ''' ReadOverrideFile takes it from the existing file.
    ''' </summary>
    Private mOVD_Version As String
    ''' <summary>
    ''' Filled the same way as mOVD_Version, but the override file written out carries a description
    ''' built from the device name instead.
    ''' </summary>
    Private mOVD_Description As String
    ''' <summary>
    ''' Parsed from the device family text by putting "e" in front and ignoring case, so "mega" and
    ''' "MEGA" both give eMega; an unmatched text leaves 0, which is eTiny.
    ''' </summary>
    Private mFamily As IDB_ATMEL_FAMILIES

    ''' <summary>
    ''' Active overrides keyed by GetOverrideKey. Only overrides set to True are kept, so the mere
    ''' presence of a key means the override is on, which isPeripheralHidden relies on.
    ''' </summary>
    Private mOverrides As SortedList(Of String, SVD_Overrides) = New SortedList(Of String, SVD_Overrides)

    ''' <summary>
    ''' Cpu name to device file entries from ReadCPUMappingFile; SortedList keeps the keys unique
    ''' and in sorted order.
    ''' </summary>
    Private sCpuFileMapping As SortedList(Of String, IDB_CPU_FILE_MAP) = New SortedList(Of String, IDB_CPU_FILE_MAP)
    ''' <summary>
    ''' The device currently loaded; ReadCpuDescriptor replaces it on each call, and every getter
    ''' and override setter works on it. Before any load its arrays are Nothing.
    ''' </summary>
    Private sDevice As Device = New Device
    Private mCPU_Count As Integer
    Private mCpuIndex As Integer = 0
    ''' <summary>
    ''' True while ReadOverrideFile replays the file, so SaveOverride records overrides without
    ''' rewriting the file it is reading.
    ''' </summary>
    Private mReadingOverrides As Boolean = False

    ''' <summary>
    ''' One recorded override: its type plus the peripheral, register and field names it applies to.
    ''' A peripheral-level override carries empty register and field names.
    ''' </summary>
    Public Class SVD_Overrides
        Public Enum eOverrides
            RenderAsBits = &H1
            HidePeripheral = &H2
        End Enum

        Public overrideType As eOverrides
        Public thePeripheral As String
        Public theRegister As String
        Public theField As String
    End Class

    ''' <summary>
    ''' GetAccessType produces only NotSet, Read, Write and ReadWrite; the two once variants are
    ''' never derived from file text here.
    ''' </summary>
    Public Enum IDB_ACCESS_TYPE
        NotSet = 0
        Read = 1
        Write = 2
        ReadWrite = 3
        WriteOnce = 4
        ReadWriteOnce = 5
    End Enum

    ''' <summary>
    ''' Registers read from a device file all get eIO_Type, and a derived register takes the type of
    ''' its source.
    ''' </summary>
    Public Enum IDB_REG_TYPE
        eAll_Types = 0
        eCPU_Type
        eIO_Type
        eGPR_Type
    End Enum

    ''' <summary>
    ''' Interface text from the file is matched by putting "eInterface_" in front and ignoring case,
    ''' so "jtag" gives eInterface_JTAG.
    ''' </summary>
    Public Enum IDB_POD_INTERFACE_TYPE
        eInterface_Unknown = -1
        eInterface_ISP = 0
        eInterface_HVPP
        eInterface_JTAG
        eInterface_DebugWire
    End Enum

    Public Enum IDB_ATMEL_FAMILIES
        eTiny
        eMega
        eXMega
        eAT90CAN
        eAT90PWM
    End Enum

    ''' <summary>
    ''' One name/file pair from the mapping file; either part is an empty string when its element is
    ''' missing.
    ''' </summary>
    Private Structure IDB_CPU_FILE_MAP
        Dim wcsCPUName As String
        Dim wcsFile As String
    End Structure

    ''' <summary>
    ''' Selects which of the three memory spaces getMemorySpace reports.
    ''' </summary>
    Public Enum MemoryTypes
        eRam
        eEEPROM
        eFlash
    End Enum

    ''' <summary>
    ''' Returns 1 when at least one cpu entry is read, and 0 when there are none or any exception
    ''' occurs. A load failure and a duplicate cpu name (SortedList.Add throws) both count as
    ''' exceptions. mCPU_Count is the number of mapped entries, also after an exception. Entries
    ''' added before the failure stay in the list.
    ''' </summary>
    Public Function ReadCPUMappingFile(theMappingFile As String) As Integer
        Dim rv = 0
        Dim xDoc As New XmlDocument
        Try
            xDoc.Load(theMappingFile)
            ' Each cpu element directly under the idb_cpus root is one entry; a missing name or
            ' file child becomes an empty string.
            Dim nList As XmlNodeList = xDoc.SelectNodes("idb_cpus/cpu")
            If (nList.Count) > 0 Then
                For Each oNode As XmlNode In nList
                    Dim thisCPUFile As New IDB_CPU_FILE_MAP
                    thisCPUFile.wcsCPUName = GetNodeValue(oNode, "name")
                    thisCPUFile.wcsFile = GetNodeValue(oNode, "file")
                    ' Entries end up sorted by cpu name whatever their order in the file.
                    sCpuFileMapping.Add(thisCPUFile.wcsCPUName, thisCPUFile)
                Next
                rv = 1
            Else
                rv = 0
            End If
        Catch ex As Exception

        End Try
        mCPU_Count = sCpuFileMapping.Count

        Return rv
    End Function

    ''' <summary>
    ''' Loads the device file of cpuName (FileFromName) from theFolder, which may also come as a
    ''' file: URI, and then the override file beside it (the cpu name with ".ovd") when there is
    ''' one. overrideVersion and overrideDescription describe the override file; where they are
    ''' empty, the values that the override file holds are kept. Returns False when the device file
    ''' is missing or malformed.
    ''' </summary>
    Public Function ReadCpuDescriptor(theFolder As String, cpuName As String, overrideVersion As String, overrideDescription As String) As Boolean
        If theFolder.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then
            theFolder = theFolder.Substring(5).TrimStart("/"c, "\"c)
            If Not Path.IsPathRooted(theFolder) Then theFolder = Path.DirectorySeparatorChar & theFolder
        End If
        Dim xDoc As New XmlDocument
        Try
            ' The device file is the cpu name plus ".xml" in that folder. Any load or parse error,
            ' here or further down, lands in the Catch and returns False.
            xDoc.Load(Path.Combine(theFolder, FileFromName(cpuName)))
            Dim oDevice As XmlNode = xDoc.SelectSingleNode("device")
            ' A fresh Device is made before reading, so nothing from a previous cpu survives; if
            ' reading fails later, sDevice keeps whatever was read up to that point.
            sDevice = New Device
            sDevice.Name = GetNodeValue(oDevice, "name")
            sDevice.Description = GetNodeValue(oDevice, "description")
            ' Size has no default: a missing size element reaches UInt32.Parse as an empty string,
            ' throws and fails the whole load. The value also serves as the default register size
            ' for peripherals.
            sDevice.Size = Get32BitValue(GetNodeValue(oDevice, "size"))
            [Enum].TryParse("e" & GetNodeValue(oDevice, "family"), True, mFamily)
            ' A missing memory element gives Nothing, which GetNodeValue treats as empty, so that
            ' space reads as start 0 and size 0.
            sDevice.ramSpace = ReadMemorySpace(oDevice.SelectSingleNode("memories/ram"))
            sDevice.eepromSpace = ReadMemorySpace(oDevice.SelectSingleNode("memories/eeprom"))
            sDevice.flashSpace = ReadMemorySpace(oDevice.SelectSingleNode("memories/flash"))

            ' Arrays start empty rather than Nothing because Append reads their Length.
            sDevice.Interfaces = New IDB_POD_INTERFACE_TYPE() {}
            For Each oInterface As XmlNode In oDevice.SelectNodes("interfaces/interface")
                Dim thisInterface As IDB_POD_INTERFACE_TYPE = IDB_POD_INTERFACE_TYPE.eInterface_Unknown
                [Enum].TryParse("eInterface_" & oInterface.InnerText, True, thisInterface)
                Append(sDevice.Interfaces, thisInterface)
            Next

            ' A derived peripheral copies one that comes before it in the file and takes its own
            ' name, base address and, where it has one, description.
            sDevice.Peripherals = New Peripheral() {}
            For Each oPeri As XmlNode In oDevice.SelectNodes("peripherals/peripheral")
                Dim thisPeri As New Peripheral
                Dim derivedFrom As String = GetNodeAttribute(oPeri, "derivedFrom")
                If derivedFrom <> "" Then
                    ' The source is searched among the peripherals read so far, which are still in
                    ' file order because sorting happens after the loop. A derivedFrom name that
                    ' matches none gives UInt32.MaxValue, the indexing throws and the load returns
                    ' False.
                    CopyPeripheral(thisPeri, sDevice.Peripherals(FindThisPeripheral(derivedFrom)))
                    If GetNodeValue(oPeri, "description") <> "" Then thisPeri.wcsDescription = GetNodeValue(oPeri, "description")
                Else
                    thisPeri.wcsDescription = GetNodeValue(oPeri, "description")
                    ' Peripheral size falls back to the device size and is then passed on as the
                    ' default size of its registers.
                    thisPeri.dwSize = GetNodeNumber(oPeri, "size", sDevice.Size)
                    thisPeri.dwAddressRange = GetNodeNumber(oPeri, "addressRange", 0)
                    thisPeri.eAccess = GetAccessType(GetNodeAttribute(oPeri, "access"))
                    thisPeri.sRegisters = ReadRegisters(oPeri, thisPeri.dwSize)
                End If
                ' Name and base address are set after either branch, overwriting what
                ' CopyPeripheral took from the source.
                thisPeri.wcsName = GetNodeValue(oPeri, "name")
                thisPeri.dwBaseAddress = Get32BitValue(GetNodeValue(oPeri, "baseAddress"))
                Append(sDevice.Peripherals, thisPeri)
            Next
            ' After this sort every peripheral index used by the getters refers to base-address
            ' order, not file order.
            Array.Sort(sDevice.Peripherals, New SortPeripheralByAddress)

            sDevice.FuseRegisters = New FuseRegister() {}
            For Each oReg As XmlNode In oDevice.SelectNodes("fuses/register")
                Dim thisReg As New FuseRegister
                thisReg.wcsName = GetNodeValue(oReg, "name")
                thisReg.dwOffset = GetNodeNumber(oReg, "offset", 0)
                thisReg.oFuses = ReadFuses(oReg)
                Append(sDevice.FuseRegisters, thisReg)
            Next

            sDevice.LockbitRegisters = New LockbitRegister() {}
            For Each oReg As XmlNode In oDevice.SelectNodes("lockbits/register")
                Dim thisReg As New LockbitRegister
                thisReg.wcsName = GetNodeValue(oReg, "name")
                thisReg.dwOffset = GetNodeNumber(oReg, "offset", 0)
                thisReg.oLockbits = New Lockbit() {}
                ' Lock bits use the same element layout as fuses, so they are read with ReadFuses
                ' and copied field by field into Lockbit values.
                For Each aFuse As Fuse In ReadFuses(oReg)
                    Append(thisReg.oLockbits, New Lockbit With {.wcsName = aFuse.wcsName, .wcsCaption = aFuse.wcsCaption,
                           .strEnumeration = aFuse.strEnumeration, .dwMask = aFuse.dwMask, .eValues = aFuse.eValues})
                Next
                Append(sDevice.LockbitRegisters, thisReg)
            Next

            ' Overrides from any earlier cpu are dropped before the new override file, if present,
            ' is replayed. An error in that file also makes the call return False.
            mOVD_Filename = Path.Combine(theFolder, cpuName & ".ovd")
            mOVD_Version = overrideVersion
            mOVD_Description = overrideDescription
            mOverrides.Clear()
            If File.Exists(mOVD_Filename) Then ReadOverrideFile()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Applies what OutputOverrideFile wrote, through UpdateOverride, without writing the file again.
    ''' </summary>
    Private Sub ReadOverrideFile()
        Dim oOVD As New XmlDocument
        oOVD.Load(mOVD_Filename)
        ' Empty caller values are filled from the file. GetNodeValue on the document itself
        ' resolves these paths from the root.
        If mOVD_Version = "" Then mOVD_Version = GetNodeValue(oOVD, "device/version")
        If mOVD_Description = "" Then mOVD_Description = GetNodeValue(oOVD, "device/description")
        ' Set before the replay so that SaveOverride skips writing; the Finally clears it even
        ' when a replay call throws.
        mReadingOverrides = True
        Try
            For Each oPeri As XmlNode In oOVD.SelectNodes("device/peripherals/peripheral")
                Dim strPeri As String = GetNodeValue(oPeri, "name")
                ' Any non-empty HidePeripheral text counts as set; the value itself is not parsed.
                If GetNodeValue(oPeri, "HidePeripheral") <> "" Then
                    UpdateOverride(strPeri, String.Empty, String.Empty, SVD_Overrides.eOverrides.HidePeripheral, True)
                End If
                For Each oReg As XmlNode In oPeri.SelectNodes("registers/register")
                    For Each oField As XmlNode In oReg.SelectNodes("fields/field")
                        If GetNodeValue(oField, "RenderAsBits") <> "" Then
                            ' Fields are matched by name against the loaded device. Names that no
                            ' longer exist are still recorded in mOverrides but change no flag.
                            UpdateOverride(strPeri, GetNodeValue(oReg, "name"), GetNodeValue(oField, "name"), SVD_Overrides.eOverrides.RenderAsBits, True)
                        End If
                    Next
                Next
            Next
        Finally
            mReadingOverrides = False
        End Try
    End Sub

    ''' <summary>
    ''' Both numbers default to 0 when the element or the node is absent.
    ''' </summary>
    Private Function ReadMemorySpace(oNode As XmlNode) As MemorySpace
        Dim thisSpace As New MemorySpace
        thisSpace.startAddress = GetNodeNumber(oNode, "start", 0)
        thisSpace.size = GetNodeNumber(oNode, "size", 0)
        Return thisSpace
    End Function

    ''' <summary>
    ''' A derived register copies one that comes before it in the same peripheral and takes its own
    ''' name and offset.
    ''' </summary>
    Private Function ReadRegisters(oPeri As XmlNode, defaultSize As UInt32) As Reg()
        ' A temporary Peripheral holds the registers read so far, so FindThisRegister can search
        ' them for derivedFrom sources.
        Dim thisPeri As New Peripheral
        thisPeri.sRegisters = New Reg() {}
        For Each oReg As XmlNode In oPeri.SelectNodes("registers/register")
            Dim thisReg As New Reg
            Dim derivedFrom As String = GetNodeAttribute(oReg, "derivedFrom")
            If derivedFrom <> "" Then
                ' As with peripherals, an unknown source name makes the indexing throw, and the
                ' device load fails.
                CopyRegister(thisReg, thisPeri.sRegisters(FindThisRegister(thisPeri, derivedFrom)))
            Else
                thisReg.wcsDescription = GetNodeValue(oReg, "description")
                thisReg.eType = IDB_REG_TYPE.eIO_Type
                ' Register size falls back to the peripheral size passed in.
                thisReg.dwSize = GetNodeNumber(oReg, "size", defaultSize)
                thisReg.eAccess = GetAccessType(GetNodeAttribute(oReg, "access"))
                thisReg.sBits = New Field() {}
                For Each oField As XmlNode In oReg.SelectNodes("fields/field")
                    Dim thisField As New Field
                    thisField.wcsName = GetNodeValue(oField, "name")
                    thisField.wcsDescription = GetNodeValue(oField, "description")
                    thisField.dwOffset = GetNodeNumber(oField, "bitOffset", 0)
                    ' A field without bitWidth is one bit wide, and a field without bitOffset sits
                    ' at bit 0.
                    thisField.dwWidth = GetNodeNumber(oField, "bitWidth", 1)
                    thisField.eAccess = GetAccessType(GetNodeAttribute(oField, "access"))
                    Append(thisReg.sBits, thisField)
                Next
            End If
            ' Name and offset come from this element in both branches, overriding the copied ones.
            thisReg.wcsName = GetNodeValue(oReg, "name")
            thisReg.dwAddressOffset = GetNodeNumber(oReg, "addressOffset", 0)
            Append(thisPeri.sRegisters, thisReg)
        Next
        Return thisPeri.sRegisters
    End Function

    ''' <summary>
    ''' A fuse without an enumeration keeps eValues as Nothing.
    ''' </summary>
    Private Function ReadFuses(oReg As XmlNode) As Fuse()
        Dim theFuses As Fuse() = New Fuse() {}
        ' Fuse elements are direct children of the register element.
        For Each oFuse As XmlNode In oReg.SelectNodes("fuse")
            Dim thisFuse As New Fuse
            thisFuse.wcsName = GetNodeValue(oFuse, "name")
            thisFuse.wcsCaption = GetNodeValue(oFuse, "caption")
            ' The mask is required: an empty mask throws in Get32BitValue and fails the load.
            thisFuse.dwMask = Get32BitValue(GetNodeValue(oFuse, "mask"))
            Dim oEnumeration As XmlNode = oFuse.SelectSingleNode("enumeration")
            If oEnumeration IsNot Nothing Then
                thisFuse.strEnumeration = GetNodeAttribute(oEnumeration, "name")
                thisFuse.eValues = New FuseEmum() {}
                For Each oValue As XmlNode In oEnumeration.SelectNodes("value")
                    ' Each enumeration value's number is required in the same way as the mask.
                    Append(thisFuse.eValues, New FuseEmum With {.wcsName = GetNodeValue(oValue, "name"),
                           .wcsCaption = GetNodeValue(oValue, "caption"), .dwValue = Get32BitValue(GetNodeValue(oValue, "value"))})
                Next
            End If
            Append(theFuses, thisFuse)
        Next
        Return theFuses
    End Function

    ''' <summary>
    ''' Only missing or empty text takes the default. Any other text goes through Get32BitValue, so
    ''' "0x10" gives 16 and malformed text throws.
    ''' </summary>
    Private Function GetNodeNumber(oNode As XmlNode, ID As String, defaultValue As UInt32) As UInt32
        Dim text As String = GetNodeValue(oNode, ID)
        If text = String.Empty Then Return defaultValue
        Return Get32BitValue(text)
    End Function

    ''' <summary>
    ''' Grows the array by one: ReDim Preserve with the old Length as the new upper bound keeps the
    ''' elements and adds one slot, which receives the item. Each call copies the array, and items
    ''' must not be Nothing.
    ''' </summary>
    Private Shared Sub Append(Of T)(ByRef items As T(), item As T)
        ReDim Preserve items(items.Length)
        items(items.Length - 1) = item
    End Sub

    ''' <summary>
    ''' Resolves the indices to names and applies the override as the string overload does. Indices
    ''' are zero-based.
    ''' </summary>
    Public Sub UpdateOverride(thisPeripheral As UInt32, thisRegister As UInt32, thisField As UInt32, thisOverride As SVD_Overrides.eOverrides, theOverrideValue As Object)
        ' All three indices are looked up whatever the override type, so each one must be in range
        ' for the loaded device, even for HidePeripheral.
        Dim strPeri As String = getPeripheralName(thisPeripheral)
        Dim strReg As String = getRegisterName(thisPeripheral, thisRegister)
        Dim strField As String = getFieldName(thisPeripheral, thisRegister, thisField)
        UpdateOverride(strPeri, strReg, strField, thisOverride, theOverrideValue)
    End Sub

    Public Sub UpdateOverride(thisPeripheral As String, _
                              thisRegister As String, thisField As String, _
                              thisOverride As SVD_Overrides.eOverrides, theOverrideValue As Object)


        ' Any type other than RenderAsBits is handled as HidePeripheral. The flag is set in
        ' sDevice before SaveOverride runs, which matters because OutputOverrideFile builds the
        ' file from those flags.
        Select Case thisOverride
            Case SVD_Overrides.eOverrides.RenderAsBits
                setFieldRenderAsBits(thisPeripheral, thisRegister, thisField, CBool(theOverrideValue))
            Case Else
                setPeripheralHidden(thisPeripheral, CBool(theOverrideValue))
        End Select

        SaveOverride(thisOverride, theOverrideValue, thisPeripheral, thisRegister, thisField)
    End Sub

    ''' <summary>
    ''' Device is a structure, so the caller gets a copy of its fields. Its arrays are still shared
    ''' with this reader, so changes to their elements show up here.
    ''' </summary>
    Public Sub getDeviceData(ByRef theDevice As Device)
        theDevice = sDevice
    End Sub

    Public Function getDeviceName() As String
        Return sDevice.Name
    End Function

    Public Function getDeviceDesc() As String
        Return sDevice.Description
    End Function

    Public Function getDeviceFamily() As IDB_ATMEL_FAMILIES
        Return mFamily
    End Function

    Public Sub getMemorySpace(memoryType As MemoryTypes, ByRef startAddress As UInt32, ByRef size As UInt32)
        Select Case memoryType
            Case MemoryTypes.eRam
                startAddress = sDevice.ramSpace.startAddress
                size = sDevice.ramSpace.size
            Case MemoryTypes.eFlash
                startAddress = sDevice.flashSpace.startAddress
                size = sDevice.flashSpace.size
            Case MemoryTypes.eEEPROM
                startAddress = sDevice.eepromSpace.startAddress
                size = sDevice.eepromSpace.size
            ' Reached only with a value outside the three MemoryTypes members.
            Case Else
                startAddress = 0
                size = 0
        End Select
    End Sub

    Public Function getPeripheralName(thisPeripheral As Integer) As String
        Return sDevice.Peripherals(thisPeripheral).wcsName
    End Function

    ''' <summary>
    ''' Returns the sorted index of the first peripheral with exactly that name. When none matches,
    ''' the result equals the peripheral count, one past the last valid index; for example, three
    ''' peripherals and no match give 3.
    ''' </summary>
    Public Function getPeripheralIndexFromName(theName As String) As Integer
        Dim Index As Integer = 0
        For Each thisPeripheral As Peripheral In sDevice.Peripherals
            If (thisPeripheral.wcsName = theName) Then
                Exit For
            End If
            Index += 1
        Next
        Return Index
    End Function

    Public Function isPeripheralHidden(thisPeripheral As Integer) As Boolean
        ' Checks mOverrides rather than the isHidden flag. A peripheral key has empty register and
        ' field parts, so for "PORTB" the key is "PORTB--".
        Dim thisKey As String = GetOverrideKey(getPeripheralName(thisPeripheral), String.Empty, String.Empty)
        Return mOverrides.ContainsKey(thisKey)
    End Function

    Public Sub setPeripheralHidden(thisPeripheral As String, theState As Boolean)
        Dim Index As Integer = 0
        For Each thisPeri As Peripheral In sDevice.Peripherals
            If (thisPeri.wcsName = thisPeripheral) Then
                ' The array element is written by index because the For Each variable is a copy of
                ' the structure, and setting the copy would leave the array unchanged. Only the
                ' first peripheral with that name changes; an unknown name changes nothing.
                sDevice.Peripherals(Index).isHidden = theState
                Exit For
            End If
            Index += 1
        Next
    End Sub

    Public Function getPeripheralDesc(thisPeripheral As Integer) As String
        Return sDevice.Peripherals(thisPeripheral).wcsDescription
    End Function

    Public Function getPeripheralBaseAddress(thisPeripheral As Integer) As UInt32
        Return sDevice.Peripherals(thisPeripheral).dwBaseAddress
    End Function

    ''' <summary>
    ''' Reports the address range, while the peripheral's size field is the default register size
    ''' that getDefaultRegisterSize returns.
    ''' </summary>
    Public Function getPeripheralSize(thisPeripheral As Integer) As UInt32
        Return sDevice.Peripherals(thisPeripheral).dwAddressRange
    End Function

    Public Function getDefaultRegisterSize(thisPeripheral As Integer) As UInt32
        Return sDevice.Peripherals(thisPeripheral).dwSize
    End Function

    Public Function getPeripheralAccess(thisPeripheral As Integer) As IDB_ACCESS_TYPE
        Return sDevice.Peripherals(thisPeripheral).eAccess
    End Function

    Public Function getPeripheralRegisterCount(thisPeripheral As Integer) As UInt32
        If (sDevice.Peripherals(thisPeripheral).sRegisters Is Nothing) Then
            Return 0
        Else
            Return CUInt(sDevice.Peripherals(thisPeripheral).sRegisters.Count)
        End If
    End Function

    Public Function getRegisterName(thisPeripheral As Integer, thisRegister As Integer) As String
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).wcsName
    End Function

    Public Function getRegisterDesc(thisPeripheral As Integer, thisRegister As Integer) As String
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).wcsDescription
    End Function

    Public Function getRegisterType(thisPeripheral As Integer, thisRegister As Integer) As IDB_REG_TYPE
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).eType
    End Function

    Public Function getRegisterAddressOffset(thisPeripheral As Integer, thisRegister As Integer) As UInt32
        Return CUInt(sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).dwAddressOffset)
    End Function

    Public Function getRegisterSize(thisPeripheral As Integer, thisRegister As Integer) As UInt32
        Return CUInt(sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).dwSize)
    End Function

    Public Function getRegisterAccess(thisPeripheral As Integer, thisRegister As Integer) As IDB_ACCESS_TYPE
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).eAccess
    End Function

    Public Function getRegisterBitCount(thisPeripheral As Integer, thisRegister As Integer) As UInt32
        If (sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits Is Nothing) Then
            Return 0
        Else
            Return CUInt(sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits.Count)
        End If
    End Function


    Public Function getFieldName(thisPeripheral As Integer, thisRegister As Integer, thisBit As Integer) As String
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits(thisBit).wcsName
    End Function

    Public Function getFieldDesc(thisPeripheral As Integer, thisRegister As Integer, thisBit As Integer) As String
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits(thisBit).wcsDescription
    End Function

    Public Function getFieldOffset(thisPeripheral As Integer, thisRegister As Integer, thisBit As Integer) As UInt32
        Return CUInt(sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits(thisBit).dwOffset)
    End Function

    Public Function getFieldWidth(thisPeripheral As Integer, thisRegister As Integer, thisBit As Integer) As UInt32
        Return CUInt(sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits(thisBit).dwWidth)
    End Function

    Public Function getFieldAccess(thisPeripheral As Integer, thisRegister As Integer, thisBit As Integer) As IDB_ACCESS_TYPE
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits(thisBit).eAccess
    End Function

    Public Function getFieldRenderAsBits(thisPeripheral As Integer, thisRegister As Integer, thisBit As Integer) As Boolean
        Return sDevice.Peripherals(thisPeripheral).sRegisters(thisRegister).sBits(thisBit).fRenderAsBits
    End Function

    ''' <summary>
    ''' Walks the names down to the first matching peripheral, register and field, counting indices
    ''' on the way so that the flag can be written into the array element itself and not into a For
    ''' Each copy. The search stops at the first peripheral or register whose name matches even if
    ''' the next level has no match, and then nothing changes.
    ''' </summary>
    Public Sub setFieldRenderAsBits(strPeripheral As String, strRegister As String, strField As String, theState As Boolean)
        Dim ThisPeripheralIndex As Integer = 0
        Dim ThisRegisterIndex As Integer = 0
        Dim ThisFieldIndex As Integer = 0
        For Each ThisPeripheral In sDevice.Peripherals
            If (ThisPeripheral.wcsName = strPeripheral) Then
                For Each thisReg In ThisPeripheral.sRegisters
                    If (thisReg.wcsName = strRegister) Then
                        For Each ThisField In thisReg.sBits
                            If (ThisField.wcsName = strField) Then
                                sDevice.Peripherals(ThisPeripheralIndex).sRegisters(ThisRegisterIndex).sBits(ThisFieldIndex).fRenderAsBits = theState
                                Exit For
                            End If
                            ThisFieldIndex += 1
                        Next
                        Exit For
                    End If
                    ThisRegisterIndex += 1
                Next
                Exit For
            End If
            ThisPeripheralIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the whole override file from the isHidden and fRenderAsBits flags in sDevice, not
    ''' from mOverrides. The layout matches what ReadOverrideFile reads: device with name, version
    ''' and description, then peripherals/peripheral with name, an optional HidePeripheral, and
    ''' registers/register/fields/field entries carrying RenderAsBits.
    ''' </summary>
    Private Sub OutputOverrideFile()
        Dim tempFile As String = System.IO.Path.GetTempFileName()
        Dim oOVD As XDocument = New XDocument

        Dim PeriOvrd As XElement
        Dim RegOvrd As XElement
        Dim FieldOvrd As XElement
        Dim oDevice As XElement = New XElement("device")
        oDevice.Add(New XElement("name", sDevice.Name))
        oDevice.Add(New XElement("version", mOVD_Version))
        ' The description written is always built from the device name.
        oDevice.Add(New XElement("description", String.Format("Override file for {0}", sDevice.Name)))

        Dim oPeripherals As XElement = New XElement("peripherals")
        Dim foundPeripherals As Boolean = False
        Dim foundPeriOverrides As Boolean = False
        ' The registers and fields containers are reused. Each is attached only once something was
        ' added to it, and it is then replaced by a fresh element so the next register or
        ' peripheral starts empty.
        Dim oRegisters As XElement = New XElement("registers")
        Dim foundRegisters As Boolean = False
        Dim foundRegOverrides As Boolean = False
        Dim oFields As XElement = New XElement("fields")
        Dim foundFldOverrides As Boolean = False


        If (sDevice.Peripherals.Count <> 0) Then
            For Each thisPeri As Peripheral In sDevice.Peripherals
                PeriOvrd = New XElement("peripheral")
                PeriOvrd.Add(New XElement("name", thisPeri.wcsName))
                If (thisPeri.isHidden) Then
                    Dim xeHide As New XElement("HidePeripheral", "True")
                    PeriOvrd.Add(xeHide)
                    foundPeriOverrides = True
                End If
                ' Only registers with at least one flagged field, and only peripherals that are
                ' hidden or hold such a register, are written. A device with no override still
                ' yields a file holding just the device header.
                If (Not thisPeri.sRegisters Is Nothing) AndAlso (thisPeri.sRegisters.Count <> 0) Then
                    For Each thisReg As Reg In thisPeri.sRegisters
                        RegOvrd = New XElement("register")
                        RegOvrd.Add(New XElement("name", thisReg.wcsName))
                        If (Not thisReg.sBits Is Nothing) Then
                            If (thisReg.sBits.Count <> 0) Then
                                For Each thisField As Field In thisReg.sBits
                                    FieldOvrd = New XElement("field")
                                    FieldOvrd.Add(New XElement("name", thisField.wcsName))
                                    If (thisField.fRenderAsBits) Then
                                        ' XElement writes the Boolean as "true"; ReadOverrideFile
                                        ' only checks that the text is non-empty.
                                        FieldOvrd.Add(New XElement("RenderAsBits", True))
                                        oFields.Add(FieldOvrd)
                                        foundFldOverrides = True
                                    End If
                                Next

                                If (foundFldOverrides) Then
                                    RegOvrd.Add(oFields)

                                    oFields = New XElement("fields")
                                    foundFldOverrides = False
                                    foundRegOverrides = True
                                End If
                            End If
                        End If

                        If (foundRegOverrides) Then
                            oRegisters.Add(RegOvrd)
                            foundRegOverrides = False
                            foundRegisters = True
                        End If

                    Next

                    If (foundRegisters) Then
                        PeriOvrd.Add(oRegisters)
                        oRegisters = New XElement("registers")
                        foundRegisters = False
                        foundPeriOverrides = True
                    End If
                End If

                If (foundPeriOverrides) Then
                    oPeripherals.Add(PeriOvrd)
                    foundPeriOverrides = False
                    foundPeripherals = True
                End If

            Next
        End If

        If (foundPeripherals) Then
            oDevice.Add(oPeripherals)
        End If

        oOVD.Add(oDevice)
        ' The document goes to a temporary file first. The old override file is then deleted, the
        ' temporary file copied into its place and afterwards removed.
        oOVD.Save(tempFile)

        If (System.IO.File.Exists(mOVD_Filename)) Then
            System.IO.File.Delete(mOVD_Filename)
        End If
        System.IO.File.Copy(tempFile, mOVD_Filename)
        System.IO.File.Delete(tempFile)
    End Sub

    ''' <summary>
    ''' False removes the key and does nothing if it is absent. True records it, replacing an
    ''' override already recorded under the same key. The override file is rewritten on every call.
    ''' </summary>
    Private Sub SaveOverride(theType As SVD_Overrides.eOverrides, theOverrideValue As Object, strPeripheral As String, strRegister As String, strField As String)

        ' The key comes from the names, for example "PORTB-DDRB-DDB0" for a field or "PORTB--" for
        ' a peripheral.
        Dim thisKey As String = GetOverrideKey(strPeripheral, strRegister, strField)

        If (Not CBool(theOverrideValue)) Then
            If (mOverrides.ContainsKey(thisKey)) Then
                mOverrides.Remove(thisKey)
            End If
        Else
            Dim thisOverride As New SVD_Overrides
            With thisOverride
                .thePeripheral = strPeripheral
                .theRegister = strRegister
                .theField = strField
                .overrideType = theType
            End With
            mOverrides(thisKey) = thisOverride
        End If

        ' During the replay the file is left alone, since it is the source being read.
        If Not mReadingOverrides Then OutputOverrideFile()
    End Sub

    Public Shared Function GetOverrideKey(thePeripheral As String, theRegister As String, theField As String) As String
        Return String.Format("{0}-{1}-{2}", thePeripheral, theRegister, theField)
    End Function

    ''' <summary>
    ''' Accepts three forms after lower-casing: "0x" hexadecimal, "#" bit strings and plain decimal.
    ''' Empty text reaches UInt32.Parse and throws, which is why GetNodeNumber handles empty text
    ''' first.
    ''' </summary>
    Private Function Get32BitValue(input As String) As UInt32
        Dim pos As Integer
        Dim ch As Integer
        Dim length As Integer
        Dim rv As UInt32 = 0
        ' first check lower case input string
        input = input.ToLower()
        ' check for 0x type value
        If (input.StartsWith("0x")) Then
            ' IndexOf finds the x at position 1, so "0x1F" parses "1f" as hexadecimal and gives
            ' 31.
            pos = input.IndexOf("x")
            rv = UInt32.Parse(input.Substring(pos + 1), Globalization.NumberStyles.HexNumber)
        Else
            ' check for #FFFFFFFF type value
            If (input.StartsWith("#")) Then
                ' Reads the characters from last to first, with i equal to the bit number plus
                ' one, and each character whose Val is nonzero sets that bit. The loop bound is
                ' fixed when the loop starts, so decrementing length only moves the read position.
                ' Example: "#101" sets bit 0 from the final 1, skips the 0, sets bit 2, and the
                ' "#" adds nothing, giving 5.
                length = Len(input)
                For i As Integer = 1 To length
                    ch = CInt(Val(Mid(input, length, 1)))
                    length = length - 1
                    ' check bit set, if so set output BIT
                    If (ch <> 0) Then
                        rv = CUInt(rv + Pow(2, (i - 1)))
                    End If
                Next
            Else
                ' check for 65535 type value, regular decimal #
                rv = UInt32.Parse(input, Globalization.NumberStyles.Integer)
            End If
        End If

        Return rv

    End Function

    Private Function GetAccessType(AccessType As String) As IDB_ACCESS_TYPE
        Dim eAccess As IDB_ACCESS_TYPE
        ' The match is case-sensitive, so "rw" gives NotSet. A missing attribute arrives as an
        ' empty string and counts as ReadWrite.
        Select Case AccessType
            Case "R"
                eAccess = IDB_ACCESS_TYPE.Read
            Case "W"
                eAccess = IDB_ACCESS_TYPE.Write
            Case "RW", ""
                eAccess = IDB_ACCESS_TYPE.ReadWrite
            Case Else
                eAccess = IDB_ACCESS_TYPE.NotSet
        End Select
        Return eAccess
    End Function

    ' A function to pull a value out of a node
    Private Function GetNodeValue(oNode As XmlNode, ID As String) As String
        Dim oElement As XmlNode
        If (oNode IsNot Nothing) Then
            ' ID is an XPath relative to oNode, so it may be a path such as "memories/ram". The
            ' text of the first match is returned, including the text of nested elements.
            oElement = oNode.SelectSingleNode(ID)
            If (oElement IsNot Nothing) Then
                Return oElement.InnerText
            End If
        End If
        Return String.Empty
    End Function

    ' A function to pull an attribute value out of a node
    Private Function GetNodeAttribute(oNode As XmlNode, ID As String) As String
        Dim oAttribute As XmlNode
        If (oNode IsNot Nothing) Then
            ' The attribute is looked up by exact name. A missing attribute returns an empty
            ' string, which callers read as "not derived" or as the default access.
            oAttribute = oNode.Attributes.GetNamedItem(ID)
            If (oAttribute IsNot Nothing) Then
                Return oAttribute.Value
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the index of the first match among sDevice.Peripherals, or UInt32.MaxValue when none
    ''' matches. ReadCpuDescriptor calls it while the array is still in file order.
    ''' </summary>
    Private Function FindThisPeripheral(name As String) As UInt32

        Dim Count As Integer = sDevice.Peripherals.Count
        FindThisPeripheral = UInt32.MaxValue
        If Count <> 0 Then
            For n As Integer = 0 To (Count - 1)
                If sDevice.Peripherals(n).wcsName = name Then
                    FindThisPeripheral = CUInt(n)
                    Exit For
                End If
            Next
        End If
        Return FindThisPeripheral
    End Function

    ''' <summary>
    ''' The same search over the given peripheral's registers; from ReadRegisters that means the
    ''' registers read so far.
    ''' </summary>
    Private Function FindThisRegister(thisPeripheral As Peripheral, registerName As String) As UInt32

        Dim Count As Integer = thisPeripheral.sRegisters.Count
        FindThisRegister = UInt32.MaxValue
        If Count <> 0 Then
            For n As Integer = 0 To (Count - 1)
                If (thisPeripheral.sRegisters(n).wcsName = registerName) Then
                    FindThisRegister = CUInt(n)
                    Exit For
                End If
            Next
        End If
        Return FindThisRegister
    End Function

    ''' <summary>
    ''' Copies the scalar fields and rebuilds the register array element by element, so the copy
    ''' gets its own register and field arrays and later flag changes on one peripheral leave the
    ''' other alone. isHidden is not copied.
    ''' </summary>
    Private Sub CopyPeripheral(ByRef dst As Peripheral, ByRef src As Peripheral)
        dst.wcsName = src.wcsName
        dst.wcsDescription = src.wcsDescription
        dst.dwBaseAddress = src.dwBaseAddress
        dst.eAccess = src.eAccess
        dst.dwSize = src.dwSize
        dst.dwAddressRange = src.dwAddressRange

        If (Not src.sRegisters Is Nothing) Then
            ' With an empty source, ReDim to upper bound -1 gives an empty array rather than
            ' Nothing.
            ReDim dst.sRegisters(src.sRegisters.Count - 1)
            For i As Integer = 0 To (src.sRegisters.Count - 1)
                CopyRegister(dst.sRegisters(i), src.sRegisters(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' The same pattern one level down. Name and offset are copied here, but ReadRegisters
    ''' overwrites them afterwards.
    ''' </summary>
    Private Sub CopyRegister(ByRef dst As Reg, ByRef src As Reg)
        dst.wcsName = src.wcsName
        dst.wcsDescription = src.wcsDescription
        dst.eType = src.eType
        dst.dwAddressOffset = src.dwAddressOffset
        dst.dwSize = src.dwSize
        dst.eAccess = src.eAccess

        If (Not src.sBits Is Nothing) Then
            ReDim dst.sBits(src.sBits.Count - 1)
            For i As Integer = 0 To (src.sBits.Count - 1)
                CopyBitField(dst.sBits(i), src.sBits(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' fRenderAsBits is not copied, so a derived field starts unflagged until an override sets it.
    ''' </summary>
    Private Sub CopyBitField(ByRef dst As Field, ByRef src As Field)
        dst.wcsDescription = src.wcsDescription
        dst.wcsName = src.wcsName
        dst.dwOffset = src.dwOffset
        dst.dwWidth = src.dwWidth
        dst.eAccess = src.eAccess

    End Sub

    ''' <summary>
    ''' One named value of a fuse enumeration together with its number.
    ''' </summary>
    Public Structure FuseEmum
        Dim wcsName As String
        Dim wcsCaption As String
        Dim dwValue As UInt32
    End Structure

    ''' <summary>
    ''' strEnumeration also stays Nothing when the fuse has no enumeration.
    ''' </summary>
    Public Structure Fuse
        Dim wcsName As String
        Dim wcsCaption As String
        Dim strEnumeration As String
        Dim dwMask As UInt32
        Dim eValues() As FuseEmum
    End Structure


    ''' <summary>
    ''' dwOffset defaults to 0 when the offset element is absent.
    ''' </summary>
    Public Structure FuseRegister
        Dim wcsName As String
        Dim dwOffset As UInt32
        Dim oFuses() As Fuse
    End Structure

    ''' <summary>
    ''' Same members as Fuse, filled by copying each Fuse read from a lockbits register.
    ''' </summary>
    Public Structure Lockbit
        Dim wcsName As String
        Dim wcsCaption As String
        Dim strEnumeration As String
        Dim dwMask As UInt32
        Dim eValues() As FuseEmum
    End Structure

    Public Structure LockbitRegister
        Dim wcsName As String
        Dim dwOffset As UInt32
        Dim oLockbits() As Lockbit
    End Structure


    Public Structure MemorySpace
        Dim startAddress As UInt32
        Dim size As UInt32
    End Structure

    ''' <summary>
    ''' The arrays stay Nothing until ReadCpuDescriptor sets them; Size is the value reported by
    ''' DefaultRegisterSize.
    ''' </summary>
    Public Structure Device
        Dim Name As String
        Dim Description As String
        Dim Size As UInt32
        Dim Peripherals() As Peripheral
        Dim Interfaces() As IDB_POD_INTERFACE_TYPE
        Dim FuseRegisters() As FuseRegister
        Dim LockbitRegisters() As LockbitRegister
        Dim ramSpace As MemorySpace
        Dim eepromSpace As MemorySpace
        Dim flashSpace As MemorySpace
    End Structure

    ''' <summary>
    ''' dwSize is the default size for the peripheral's registers, dwAddressRange is what
    ''' getPeripheralSize reports, and isHidden mirrors the HidePeripheral override.
    ''' </summary>
    Public Structure Peripheral
        Dim wcsName As String
        Dim isHidden As Boolean
        Dim wcsDescription As String
        Dim dwBaseAddress As UInt32
        Dim dwAddressRange As UInt32
        Dim dwSize As UInt32
        Dim eAccess As IDB_ACCESS_TYPE
        Dim sRegisters() As Reg
        ReadOnly Property MyAddress() As UInt32
            Get
                Return dwBaseAddress
            End Get
        End Property
    End Structure

    Public Structure Reg
        Dim wcsName As String
        Dim wcsDescription As String
        Dim eType As IDB_REG_TYPE
        Dim dwAddressOffset As Int32
        Dim dwSize As Int32
        Dim eAccess As IDB_ACCESS_TYPE
        Dim sBits() As Field
    End Structure

    Public Structure Instance
        Dim Name As String
        Dim NameInModule As String
        Dim Address As UInt32
    End Structure

    ''' <summary>
    ''' Filled from bitOffset and bitWidth. fRenderAsBits mirrors the RenderAsBits override and is
    ''' the only member changed after loading.
    ''' </summary>
    Public Structure Field
        Dim wcsDescription As String
        Dim wcsName As String
        Dim dwOffset As Int32
        Dim dwWidth As Int32
        Dim fRenderAsBits As Boolean
        Dim eAccess As IDB_ACCESS_TYPE
    End Structure

    ''' <summary>
    ''' Compares with relational operators, because subtracting UInt32 values could overflow.
    ''' Array.Sort is not stable, so peripherals that share a base address may come out in any
    ''' order.
    ''' </summary>
    Public Class SortPeripheralByAddress
        Implements IComparer
        Public Function Compare(firstObject As Object, secondObject As Object) As Integer Implements IComparer.Compare
            Dim a = CType(firstObject, Peripheral)
            Dim b = CType(secondObject, Peripheral)
            Dim rv As Integer
            If (a.dwBaseAddress > b.dwBaseAddress) Then
                rv = 1
            ElseIf (a.dwBaseAddress = b.dwBaseAddress) Then
                rv = 0
            Else
                rv = -1
            End If
            Return rv
        End Function
    End Class

    ''' <summary>
    ''' Counts all entries in the map, which also keeps the entries from earlier calls.
    ''' </summary>
    Public ReadOnly Property CpuCount As Integer
        Get
            Return mCPU_Count
        End Get
    End Property

    ''' <summary>
    ''' Default property, so reader("cpu1") gives "cpu1.xml"; ReadCpuDescriptor uses it to name the
    ''' device file.
    ''' </summary>
    Default Public ReadOnly Property FileFromName(strName As String) As String
        Get
            Return (strName & ".xml")
        End Get
    End Property

    ''' <summary>
    ''' Returns the whole Device, not its name, with the same copy semantics as getDeviceData.
    ''' </summary>
    Public ReadOnly Property DeviceName As Device
        Get
            Return sDevice
        End Get
    End Property


    Public ReadOnly Property FuseRegisters As FuseRegister()
        Get
            Return sDevice.FuseRegisters
        End Get
    End Property

    Public ReadOnly Property LockbitRegisters As LockbitRegister()
        Get
            Return sDevice.LockbitRegisters
        End Get
    End Property

    ''' <summary>
    ''' 0 before any device is loaded, while the array is still Nothing.
    ''' </summary>
    Public ReadOnly Property PeripheralCount As UInt32
        Get
            If (sDevice.Peripherals Is Nothing) Then
                Return 0
            Else
                Return CUInt(sDevice.Peripherals.Count)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The live list, not a copy; changes made through it bypass the device flags and the override
    ''' file.
    ''' </summary>
    Public ReadOnly Property PeripheralOverrides As SortedList(Of String, SVD_Overrides)
        Get
            Return mOverrides
        End Get
    End Property

    Public ReadOnly Property DefaultRegisterSize As UInt32
        Get
            Return sDevice.Size
        End Get
    End Property

End Class
