' Maps a Boolean-like binding value to a Visibility, with settings to invert the input and to
' choose how a false result hides the element. Hidden keeps the element's layout space, while
' Collapsed removes it from layout. It works one way only.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class BooleanToVisibilityConverter
    Implements IValueConverter

    Private mIsReversed As Boolean = False
    Private mUseHidden As Boolean

    Public Property IsReversed() As Boolean
        Get
            Return mIsReversed
        End Get
        Set(ByVal value As Boolean)
            mIsReversed = value
        End Set
    End Property

    Public Property UseHidden() As Boolean
        Get
            Return mUseHidden
        End Get
        Set(ByVal value As Boolean)
            mUseHidden = value
        End Set
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Strings such as "True" are parsed culture-independently, and non-Boolean text throws
        ' here. Example: True with IsReversed on and UseHidden off yields Collapsed.
        Dim boolValue As Boolean = System.Convert.ToBoolean(value, CultureInfo.InvariantCulture)

        If mIsReversed Then
            boolValue = Not boolValue
        End If

        If boolValue Then
            Return Visibility.Visible
        Else
            Return If(mUseHidden, Visibility.Hidden, Visibility.Collapsed)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
