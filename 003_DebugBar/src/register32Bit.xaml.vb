Imports System.ComponentModel
Imports System.Windows.Input

''' <summary>
''' One CPU register: its name and its value, shown in hex and, with showBits, as bit buttons.
''' Values from the target come in through Value, which marks the register as changed when it
''' differs; an edit by the user goes out as UpdateTargetRegister.
''' </summary>
Partial Public Class register32Bit
    Implements INotifyPropertyChanged

    Public Enum NumberFormats
        eHex = 0
        eDecimal
    End Enum

    Public Event UpdateTargetRegister(ByVal registerKey As String, ByVal registerValue As String)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private mKey As String
    Private mValue As UInt32 = 0
    Private mShowBits As Boolean
    Private mIsChanged As Boolean = False
    ''' <summary>
    ''' mBytes(n) holds bits 8n to 8n + 7.
    ''' </summary>
    Private mBytes As New List(Of byteOfBitButtons)

    Public Sub New(ByVal displayName As String, ByVal byteSize As Integer, ByVal showBits As Boolean, ByVal key As String, ByVal theTag As Object)
        InitializeComponent()
        txtName.Text = displayName
        mShowBits = showBits
        mKey = key
        Tag = theTag
        If showBits Then
            For byteIndex As Integer = byteSize - 1 To 0 Step -1
                Dim theByte As New byteOfBitButtons
                theByte.BaseIndex = 8 * byteIndex
                theByte.txtBitRange.Text = theByte.Legend
                For Each theBit As bitButton In theByte.Bits
                    theBit.LegendIsState = True
                    theBit.Legend = "0"
                Next
                AddHandler theByte.ByteRegisterDataChangedEvent, AddressOf HandleBitChanges
                mBytes.Insert(0, theByte)
                stackBits.Children.Add(theByte)
            Next
        End If
        ShowValue()
    End Sub

    Public ReadOnly Property Key As String
        Get
            Return mKey
        End Get
    End Property

    Public ReadOnly Property ShowBits As Boolean
        Get
            Return mShowBits
        End Get
    End Property

    Public ReadOnly Property IsChanged As Boolean
        Get
            Return mIsChanged
        End Get
    End Property

    ''' <summary>
    ''' Takes "0x" hex or decimal text; the setter can be called from any thread.
    ''' </summary>
    Public Property Value As String
        Get
            Return String.Format("0x{0:X8}", mValue)
        End Get
        Set(value As String)
            Dim theValue As UInt32 = ParseValue(value)
            Dispatcher.Invoke(Sub()
                                  mIsChanged = (theValue <> mValue)
                                  mValue = theValue
                                  ShowValue()
                                  RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChanged"))
                              End Sub)
        End Set
    End Property

    Private Shared Function ParseValue(ByVal theText As String) As UInt32
        theText = theText.Trim().ToLower()
        If theText.StartsWith("0x") Then Return UInt32.Parse(theText.Substring(2), Globalization.NumberStyles.HexNumber)
        Return UInt32.Parse(theText)
    End Function

    Private Sub ShowValue()
        txtValue.Text = Value
        For byteIndex As Integer = 0 To mBytes.Count - 1
            mBytes(byteIndex).Value = CByte((mValue >> (8 * byteIndex)) And &HFF)
        Next
    End Sub

    Private Sub UserSetsValue(ByVal theValue As UInt32)
        mValue = theValue
        ShowValue()
        RaiseEvent UpdateTargetRegister(mKey, Value)
    End Sub

    Private Sub HandleBitChanges()
        Dim theValue As UInt32 = 0
        For byteIndex As Integer = 0 To mBytes.Count - 1
            theValue = theValue Or (CUInt(mBytes(byteIndex).Value) << (8 * byteIndex))
        Next
        UserSetsValue(theValue)
    End Sub

    ''' <summary>
    ''' Enter or leaving the box sends an edited value; text that is not a number is put back.
    ''' </summary>
    Private Sub txtValue_KeyDown(sender As Object, e As KeyEventArgs) Handles txtValue.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then CommitEdit()
    End Sub

    Private Sub txtValue_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtValue.LostFocus
        CommitEdit()
    End Sub

    Private Sub CommitEdit()
        If txtValue.Text = Value Then Return
        Try
            UserSetsValue(ParseValue(txtValue.Text))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            ShowValue()
        End Try
    End Sub

End Class
