' Groups eight bit buttons into one byte-wide control. Init copies the designer's bit0 to bit7
' into an array and resets them, BaseIndex renumbers their positions and builds the range legend,
' and Value converts between a Byte and the buttons' states. A state change on any of the eight
' buttons raises one data-changed event carrying no data, so listeners read Value to get the new
' byte.
Imports System.Windows.Controls

Partial Public Class byteOfBitButtons
    Inherits UserControl
    Public Event ByteRegisterDataChangedEvent()
    Private mLegend As String                                               'Register Legend for display
    Private mBaseIndex As Integer                                           'starting bit index of the register
    Private mBits() As bitButton

    Public Sub Init(Optional ByVal fCreate As Boolean = False)
        ReDim mBits(7)
        Dim bitPosition As Integer = 7
        ' Array index equals the bit's weight in Value, so bit0 is the least significant bit.
        mBits(0) = bit0
        mBits(1) = bit1
        mBits(2) = bit2

        mBits(3) = bit3
        mBits(4) = bit4
        mBits(5) = bit5
        mBits(6) = bit6
        mBits(7) = bit7

        For thisBit As Integer = 0 To mBits.GetUpperBound(0)
            ' With fCreate set, the array slot gets a fresh button in place of the designer's one.
            If fCreate Then mBits(thisBit) = New bitButton
            With mBits(thisBit)
                .Legend = " "
                .Attribute = bitButton.Attributes.eReserved
                .State = bitButton.States.eFalse
                ' Init numbers positions downward, 7 for index 0 to 0 for index 7.
                .Position = bitPosition
            End With
            bitPosition -= 1
        Next

    End Sub

    ReadOnly Property Legend() As String
        Get
            Return mLegend
        End Get
    End Property

    Property BaseIndex() As Integer
        Get
            Return mBaseIndex
        End Get
        Set(ByVal Value As Integer)
            mBaseIndex = Value
            ' For example, BaseIndex 8 gives the legend "[15...8]" and positions 8 to 15 for
            ' indices 0 to 7.
            mLegend = String.Format("[{0}...{1}]", mBaseIndex + 7, mBaseIndex)
            Dim bitPosition As Integer = BaseIndex
            For index As Integer = 0 To 7
                mBits(index).Position = bitPosition

                bitPosition += 1
            Next
        End Set
    End Property

    Property Bits() As bitButton()
        Get
            Return mBits
        End Get
        Set(ByVal Value As bitButton())
            mBits = Value
        End Set
    End Property

    Property Value() As Byte
        'Convert the Byte Register value the UI looks like into bits
        Get
            Dim byteValue As Byte = 0
            For bitCtr As Integer = 0 To 7
                ' Each set button adds its weight; with bits 0 and 2 set the result is 1 + 4 = 5.
                If mBits(bitCtr).State = bitButton.States.eTrue Then byteValue += (1 << bitCtr)
            Next
            Return byteValue
        End Get
        Set(ByVal value As Byte)
            Dim bitMask As Integer = 1

            For thisBit As Integer = 0 To 7
                ' A nonzero masked result counts as True; for value 5, bits 0 and 2 become eTrue
                ' and the rest eFalse.
                If (value And bitMask) Then
                    mBits(thisBit).State = bitButton.States.eTrue
                Else
                    mBits(thisBit).State = bitButton.States.eFalse
                End If
                bitMask <<= 1
            Next
        End Set
    End Property

    Property Bit(ByVal thisButton As Integer) As bitButton
        Get
            Return mBits(thisButton)
        End Get
        Set(ByVal value As bitButton)
            mBits(thisButton) = value
        End Set
    End Property

    Private Sub HandleBitStateChanges() Handles bit7.BitStateChangedEvent, bit6.BitStateChangedEvent, bit5.BitStateChangedEvent, bit4.BitStateChangedEvent, bit3.BitStateChangedEvent, bit2.BitStateChangedEvent, bit1.BitStateChangedEvent, bit0.BitStateChangedEvent
        RaiseEvent ByteRegisterDataChangedEvent()
    End Sub

    ''' <summary>
    ''' Init must follow InitializeComponent, because that call assigns the bit0 to bit7 fields that
    ''' Init copies into the array.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init()
    End Sub
    

End Class
