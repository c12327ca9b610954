' A WPF text box that shows and edits one unsigned 32-bit value, either as decimal or as
' 0x-prefixed hex padded to the display field's width. Its text is bound to its own Value
' property, so the getter formats mValue for display and the setter parses any text the binding
' writes back. Typed characters are filtered in PreviewTextInput before they reach the text.
' TextChanged then parses the whole text into mValue. Both paths share mValue and raise
' OnValueChanged only when the number actually changes, so a value already taken in by one path is
' not reported again by the other.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Public Class PeripheralField
    Inherits TextBox
    Implements INotifyPropertyChanged

#Region "Events"
    Public Delegate Sub OnValueChangedEventHandler(ByRef theField As PeripheralField, theValue As UInt32)
    Public Event OnValueChanged As OnValueChangedEventHandler

    ' Implement notification for INotifyPropertyChanged
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Properties"
    ''' <summary>
    ''' Hex is the starting format; it decides how Value formats and parses, and which keystrokes
    ''' ValidateFieldValue admits.
    ''' </summary>
    Private mNumberFormat As register32Bit.NumberFormats = register32Bit.NumberFormats.eHex
    ''' <summary>
    ''' Supplies the digit count for hex display and the mask that limits typed values.
    ''' </summary>
    Private mDisplayField As ioRegister.displayField
    Private mValue As UInt32 = 0
    Public Sub New()
        ' Bind textbox to an output string
        AddHandler TextChanged, AddressOf HandleFieldChanges
        AddHandler PreviewTextInput, AddressOf ValidateFieldValue

        Dim regValueBinding As New Binding("Value")
        regValueBinding.Source = Me
        SetBinding(TextProperty, regValueBinding)
    End Sub

    Public Property Value As String
        Get
            If NumberFormat = register32Bit.NumberFormats.eDecimal Then
                Return mValue.ToString
            Else
                ' With fieldWidth 4 and mValue 255 this gives "0x00FF"; without a display field
                ' eight digits are used, giving "0x000000FF".
                Return String.Format(If(mDisplayField IsNot Nothing, "0x{0:X" + mDisplayField.fieldWidth.ToString + "}", "0x{0:X8}"), mValue)
            End If
        End Get
        Set(ByVal aValue As String)
            Dim oldValue As UInt32 = mValue      ' Copy for quick comparison
            If NumberFormat = register32Bit.NumberFormats.eDecimal Then
                mValue = UInt32.Parse(aValue, Globalization.NumberStyles.Integer)
            Else
                ' Lower-casing lets a "0X" prefix and upper-case digits parse alike; text that is
                ' not a valid number makes UInt32.Parse throw.
                Dim parseValue = aValue.ToLower
                If parseValue.StartsWith("0x") Then parseValue = parseValue.Substring(2)
                mValue = UInt32.Parse(parseValue, Globalization.NumberStyles.HexNumber)
            End If
            ' Comparing with the old value keeps a write-back of text already taken in by
            ' HandleFieldChanges from raising OnValueChanged a second time.
            If mValue <> oldValue Then
                OnPropertyChanged("Value")
                RaiseEvent OnValueChanged(Me, mValue)
            End If
        End Set
    End Property

    Public Property NumberFormat As register32Bit.NumberFormats
        Get
            Return mNumberFormat
        End Get
        Set(ByVal value As register32Bit.NumberFormats)
            ' Values outside the enum are ignored, leaving the format unchanged.
            If [Enum].IsDefined(GetType(register32Bit.NumberFormats), value) Then
                mNumberFormat = value
            End If
        End Set
    End Property

    Public Property DisplayField As ioRegister.displayField
        Get
            Return mDisplayField
        End Get
        Set(ByVal value As ioRegister.displayField)
            mDisplayField = value
        End Set
    End Property
#End Region

#Region "Control"

    Private Sub OnPropertyChanged(ByVal theValue As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(theValue))
    End Sub

    ''' <summary>
    ''' Text that is no unsigned 32-bit number, such as "12x" or nine hex digits, gives Nothing.
    ''' </summary>
    Private Function ConvertFieldValue(theValue As String) As UInt32?
        Dim theResult As UInt32 = 0
        If NumberFormat = register32Bit.NumberFormats.eDecimal Then
            ' Empty text fails TryParse here and gives Nothing, whereas in hex it gives 0.
            If Not UInt32.TryParse(theValue, Globalization.NumberStyles.Integer, CultureInfo.CurrentCulture, theResult) Then Return Nothing
        Else
            ' For example "0X1f" becomes "1f" and gives 31; a bare "0x" leaves nothing to parse
            ' and gives 0.
            Dim parseValue = theValue.ToLower
            If parseValue.StartsWith("0x") Then parseValue = parseValue.Substring(2)
            If parseValue <> "" Then
                If Not UInt32.TryParse(parseValue, Globalization.NumberStyles.HexNumber, CultureInfo.CurrentCulture, theResult) Then Return Nothing
            End If
        End If
        Return theResult
    End Function

    Private Sub HandleFieldChanges(sender As Object, e As TextChangedEventArgs)
        ' Empty text, or text that is no number, keeps the last value instead of resetting it to 0.
        If sender.Text <> "" Then
            Dim newValue = ConvertFieldValue(sender.Text)
            ' Only mValue is updated here and no PropertyChanged is raised, so the text being
            ' typed is not reformatted through the binding.
            If newValue.HasValue AndAlso newValue.Value <> mValue Then
                mValue = newValue.Value
                RaiseEvent OnValueChanged(Me, mValue)
            End If
        End If
    End Sub

    Private Sub ValidateFieldValue(sender As Object, e As TextCompositionEventArgs)
        Dim fieldValue = CStr(sender.Text)
        ' e.Text holds only the newly typed characters; setting e.Handled to True drops them
        ' before they reach the text.
        Select Case mNumberFormat
            Case register32Bit.NumberFormats.eDecimal
                e.Handled = Not Int32.TryParse(e.Text, Globalization.NumberStyles.Integer, CultureInfo.CurrentCulture, Nothing)
            Case register32Bit.NumberFormats.eHex
                e.Handled = Not Int32.TryParse(e.Text, Globalization.NumberStyles.HexNumber, CultureInfo.CurrentCulture, Nothing)
                If e.Handled Then
                    ' An "x" is let through so that the 0x prefix can be typed.
                    If e.Text.ToLower = "x" Then e.Handled = False
                End If
            Case Else
                e.Handled = True
        End Select

        If Not e.Handled Then
            ' Is it over the maximum? As a number
            fieldValue += e.Text
            Dim maxValue = mDisplayField.GetValueMask(True)
            Dim textValue = ConvertFieldValue(fieldValue)
            ' Reject the keystroke when the candidate is no number or shares any set bit with the mask.
            If Not textValue.HasValue OrElse (textValue.Value And maxValue) Then
                e.Handled = True
            Else
                e.Handled = False
            End If
        End If
    End Sub
#End Region
End Class
