Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' One register's view: bit fields laid out in four 8-column rows, bits 31-24 in the top row, with
''' the register value rebuilt from field changes.
''' </summary>
Public Class ioRegister

    Dim mNumberFormat As register32Bit.NumberFormats = register32Bit.NumberFormats.eHex
    ''' <summary>
    ''' The value is kept signed, and its raw bits are reinterpreted as UInt32 through BitConverter
    ''' when fields are merged.
    ''' </summary>
    Dim mValue As Integer
    Dim mAddress As UInt32 = &HFFFFFFFFUI
    Dim mDisplayName As String = "Default Name"
    Dim mKey As String
    Dim mMyIndex As Integer
    Dim mMyPeripheralIndex As Integer
    Dim mDeviceDescription As SVD.XMLReader

    Dim mFieldDisplayDescriptors As SortedList(Of Integer, displayField)

    Class displayField

        Public fieldIndex As Integer
        Public fieldWidth As Integer
        Public displayObject As Object

        ''' <summary>
        ''' Returns the complement of the field's bits, so And-ing with it clears the field. For
        ''' example, width 3 at index 4 gives 0x70 inverted, 0xFFFFFF8F. With noShift the ones sit
        ''' at bit 0. Width 0 gives 0xFFFFFFFF.
        ''' </summary>
        Public Function GetValueMask(ByVal noShift As Boolean) As UInt32


            Dim returnMask As UInt32 = 0

            For i = 1 To Me.fieldWidth

                If i = 1 Then
                    returnMask = 1
                Else
                    returnMask = (returnMask << 1)
                    returnMask += 1
                End If

            Next

            If Not noShift Then
                ' VB masks a UInt32 shift count to its low five bits, so an index of 32 or more
                ' wraps around.
                returnMask = returnMask << Me.fieldIndex
            End If

            returnMask = Not returnMask

            Return returnMask

        End Function


    End Class

    Sub New(ByRef deviceDescription As SVD.XMLReader, ByVal peripheralIndex As Integer, ByVal peripheralBaseAddress As UInt32, ByVal myIndex As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        Dim registerBytes As Integer
        Dim displayName As String

        mMyIndex = myIndex
        mMyPeripheralIndex = peripheralIndex
        mDeviceDescription = deviceDescription

        mAddress = peripheralBaseAddress + mDeviceDescription.getRegisterAddressOffset(peripheralIndex, myIndex)

        displayName = deviceDescription.getRegisterName(peripheralIndex, mMyIndex)
        ' Init does not read the byte count.
        registerBytes = deviceDescription.getRegisterSize(peripheralIndex, mMyIndex) / 8

        Init(displayName, registerBytes, displayName)

    End Sub

    Public Property NumberFormat As register32Bit.NumberFormats
        Get
            Return mNumberFormat
        End Get
        Set(value As register32Bit.NumberFormats)
            ' Undefined enum values are ignored and the previous format is kept.
            If [Enum].IsDefined(GetType(register32Bit.NumberFormats), value) Then mNumberFormat = value
        End Set
    End Property

    Public Property Value() As String
        Get

            If NumberFormat = register32Bit.NumberFormats.eDecimal Then
                Return mValue.ToString
            Else
                ' X8 prints the two's-complement bits, so -1 shows as 0xFFFFFFFF while eDecimal
                ' shows -1.
                Return String.Format("0x{0:X8}", mValue)
            End If

        End Get
        Set(ByVal value As String)
            Dispatcher.Invoke(Sub() DoSetValue(value))
        End Set
    End Property

    ''' <summary>
    ''' Takes the value in the number format and shows each field's bits in its control.
    ''' </summary>
    Private Sub DoSetValue(ByVal value As String)
        Dim theValue As UInt32
        If NumberFormat = register32Bit.NumberFormats.eDecimal Then
            theValue = BitConverter.ToUInt32(BitConverter.GetBytes(Int32.Parse(value)), 0)
        Else
            Dim parseValue = value.ToLower
            If parseValue.StartsWith("0x") Then parseValue = parseValue.Substring(2)
            theValue = UInt32.Parse(parseValue, Globalization.NumberStyles.HexNumber)
        End If
        mValue = BitConverter.ToInt32(BitConverter.GetBytes(theValue), 0)

        For Each oDisplayField As displayField In mFieldDisplayDescriptors.Values
            Dim fieldValue As UInt32 = (theValue And Not oDisplayField.GetValueMask(False)) >> oDisplayField.fieldIndex
            If TypeOf oDisplayField.displayObject Is PeripheralField Then
                Dim oField As PeripheralField = oDisplayField.displayObject
                oField.Value = If(oField.NumberFormat = register32Bit.NumberFormats.eDecimal, fieldValue.ToString, String.Format("0x{0:X}", fieldValue))
            Else
                Dim oBit As bitButton = oDisplayField.displayObject
                oBit.State = If(fieldValue <> 0, bitButton.States.eTrue, bitButton.States.eFalse)
            End If
        Next
    End Sub

    Public Property Address() As UInt32
        Get
            Return mAddress
        End Get
        Set(ByVal value As UInt32)
            mAddress = value
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return mDisplayName
        End Get
        Set(value As String)
            mDisplayName = value
        End Set
    End Property

    Public Property Key As String
        Get
            Return mKey
        End Get
        Set(value As String)
            mKey = value
        End Set
    End Property

    ''' <summary>
    ''' gridColumn is the bit column (0 is the highest bit of the byte) and gridRow picks grid0 to
    ''' grid3.
    ''' </summary>
    Private Sub AddControlToDisplay(ByVal oDisplayField As displayField, ByVal fieldWidth As Integer, ByVal gridColumn As Integer, ByVal gridRow As Integer, ByRef ctrlIndex As Integer)

        Dim gridTemp As Grid

        Select Case gridRow
            Case 0
                gridTemp = grid0
            Case 1
                gridTemp = grid1
            Case 2
                gridTemp = grid2
            Case 3
                gridTemp = grid3
            Case Else
                gridTemp = grid0
        End Select

        gridTemp.Children.Add(oDisplayField.displayObject)

        ' A field that runs past bit 0 of this row is trimmed to the columns left in the row, so
        ' the control stays over its own top bits and never reaches column 8, which holds the
        ' bit-range label.
        If (fieldWidth + gridColumn) > 8 Then

            fieldWidth = 8 - gridColumn

        End If

        Grid.SetColumn(oDisplayField.displayObject, gridColumn)
        Grid.SetRow(oDisplayField.displayObject, 0)

        Grid.SetColumnSpan(oDisplayField.displayObject, fieldWidth)

        If gridTemp.Visibility = Visibility.Collapsed Then
            gridTemp.Visibility = Visibility.Visible
        End If

        ' SortedList.Add throws on a duplicate key, so two descriptors with the same fieldIndex
        ' cannot both be added.
        mFieldDisplayDescriptors.Add(oDisplayField.fieldIndex, oDisplayField)

        ' ByRef, so the next control gets a distinct txtField or btnField name.
        ctrlIndex += 1

    End Sub

    Private Sub Init(ByVal displayName As String, ByVal registerBytes As Integer, ByVal Key As String)

        Dim ctrlIndex As Integer = 0

        Dim bitFieldName As String
        Dim bitFieldIndex As Integer
        Dim bitFieldWidth As Integer
        Dim registerAccessType As SVD.XMLReader.IDB_ACCESS_TYPE
        Dim bitButtonAttributes As bitButton.Attributes

        Dim cellRow As Integer
        Dim cellColumn As Integer

        txtDisplayName.Text = displayName
        mDisplayName = displayName
        mKey = Key

        If mFieldDisplayDescriptors Is Nothing Then
            mFieldDisplayDescriptors = New SortedList(Of Integer, displayField)
        End If

        For m = 0 To mDeviceDescription.getRegisterBitCount(mMyPeripheralIndex, mMyIndex) - 1

            bitFieldIndex = mDeviceDescription.getFieldOffset(mMyPeripheralIndex, mMyIndex, m)
            bitFieldWidth = mDeviceDescription.getFieldWidth(mMyPeripheralIndex, mMyIndex, m)
            bitFieldName = String.Concat(mDeviceDescription.getFieldName(mMyPeripheralIndex, mMyIndex, m), " - ", mDeviceDescription.getFieldDesc(mMyPeripheralIndex, mMyIndex, m))
            registerAccessType = mDeviceDescription.getFieldAccess(mMyPeripheralIndex, mMyIndex, m)
            bitButtonAttributes = bitButton.Attributes.eReserved
            ' Maps a bit position to the grid. For example, bit 10 gives column 7 - 2 = 5 and row
            ' 3 - 1 = 2, which is the 15-8 grid.
            cellColumn = 7 - (bitFieldIndex Mod 8)
            cellRow = 3 - (bitFieldIndex \ 8)

            Select Case registerAccessType
                Case 1, 2 ' DB_ACCESS_WO, DB_ACCESS_WOS      Write-only bits
                    bitButtonAttributes = bitButton.Attributes.eFixed
                Case 3, 4, 5, 6 ' DB_ACCESS_RW, DB_ACCESS_RWS    Read/write bits, DB_ACCESS_RWOS    Read/Write-once/set bits, DB_ACCESS_RWO     Read/Write-Once bits 
                    bitButtonAttributes = bitButton.Attributes.eNormal
                Case Else 'DB_ACCESS_RE
                    bitButtonAttributes = bitButton.Attributes.eReserved
            End Select

            Dim oDisplayField As New displayField
            oDisplayField.fieldWidth = bitFieldWidth
            oDisplayField.fieldIndex = bitFieldIndex

            ' if the field is more than one bit wide then we add a drop down box.
            If bitFieldWidth > 1 Then

                If Not mDeviceDescription.getFieldRenderAsBits(mMyPeripheralIndex, mMyIndex, m) Then

                    ' Create the text box for the value of the bit field
                    Dim oField As New PeripheralField
                    oField.Name = String.Format("txtField{0}", ctrlIndex)

                    oDisplayField.displayObject = oField
                    AddHandler oField.OnValueChanged, AddressOf HandleFieldChanges ' Add a handler to forward changes the calling code

                    oField.DisplayField = oDisplayField

                    ' The box is anchored at its most significant bit so that it spans rightward
                    ' toward lower bits. For example, offset 4 with width 3 has its top bit 6,
                    ' giving column 1 in row 3.
                    Dim topBit As Integer = (bitFieldIndex + bitFieldWidth) - 1
                    cellColumn = 7 - (topBit Mod 8)
                    cellRow = 3 - (topBit \ 8)

                    oField.Value = "0"
                    oField.ToolTip = mDeviceDescription.getFieldName(mMyPeripheralIndex, mMyIndex, m)

                    oField.BorderBrush = Brushes.White
                    oField.Background = Brushes.LightGray

                    AddControlToDisplay(oDisplayField, bitFieldWidth, cellColumn, cellRow, ctrlIndex)

                Else

                    ' Starts at the field's lowest bit and walks upward. Each bit gets its own
                    ' width-1 descriptor keyed by its own position.
                    For j = bitFieldWidth To 1 Step -1

                        ' Create a one bit button for the bit field
                        Dim bitButtonOne As New bitButton
                        bitButtonOne.Name = String.Format("btnField{0}", ctrlIndex)

                        oDisplayField.displayObject = bitButtonOne

                        oDisplayField.fieldWidth = 1
                        oDisplayField.fieldIndex = bitFieldIndex

                        With bitButtonOne
                            .Description = String.Format("{0}{1}", mDeviceDescription.getFieldName(mMyPeripheralIndex, mMyIndex, m), j)

                            .Attribute = bitButtonAttributes

                            .LegendIsState = True
                            .Legend = "0"

                            .DataContext = bitButtonOne

                        End With

                        AddControlToDisplay(oDisplayField, 1, cellColumn, cellRow, ctrlIndex)

                        If j <> 0 Then
                            oDisplayField = New displayField
                            ' which bit is actually displayed in this case
                            bitFieldIndex = bitFieldIndex + 1

                        End If

                        'shift UI grid position
                        If cellColumn <> 0 Then
                            cellColumn = cellColumn - 1
                        Else
                            cellColumn = 7
                            ' Moving past column 0 continues at column 7 of the row above, which
                            ' holds the next higher byte.
                            cellRow = cellRow - 1
                        End If

                    Next

                End If


            Else ' only one bit so render using one toggle button

                Dim bitButtonOne As New bitButton
                bitButtonOne.Name = String.Format("btnField{0}", ctrlIndex)

                oDisplayField.displayObject = bitButtonOne

                With bitButtonOne

                    .Description = bitFieldName
                    .Attribute = bitButtonAttributes
                    .LegendIsState = True
                    .Legend = "0"
                    .DataContext = bitButtonOne

                End With

                AddControlToDisplay(oDisplayField, bitFieldWidth, cellColumn, cellRow, ctrlIndex)

            End If

        Next

    End Sub

    ''' <summary>
    ''' The incoming value must fit in fieldWidth bits. Wider values are not masked here, and the
    ''' addition carries them into neighbouring bits.
    ''' </summary>
    Private Sub HandleFieldChanges(ByRef theField As PeripheralField, ByVal theValue As UInt32)

        ' Get a mask of the bits occupied by the value shifted into place
        Dim theMask As UInt32 = theField.DisplayField.GetValueMask(False)

        ' Shift the value into place in the register
        Dim theValueShifted As UInt32 = theValue << theField.DisplayField.fieldIndex

        ' Get the uint32 sized value
        Dim thisValue As UInt32 = BitConverter.ToUInt32(BitConverter.GetBytes(mValue), 0)

        ' Mask the register bits corresponding to this field
        thisValue = thisValue And theMask

        ' Or in the new bits - Hence masking 0's out the old value 
        thisValue = thisValue + theValueShifted 'put the value into the correct bit positions

        ' Save the value back
        If Not (thisValue = mValue) Then mValue = BitConverter.ToInt32(BitConverter.GetBytes(thisValue), 0)

    End Sub

    ''' <summary>
    ''' Designer-only path: no device description is read, no fields are created and the descriptor
    ''' list stays Nothing.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
