' Turns a Boolean binding value into a SolidColorBrush, choosing one of two palettes by the
' IsBitButton switch. In plain mode the binding's converter parameter picks foreground or
' background colours. The conversion is one-way only, since ConvertBack throws.
Imports System
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class BooleanToColorsConverter
    Implements IValueConverter


    ''' <summary>
    ''' When True, Convert ignores the converter parameter entirely.
    ''' </summary>
    Private mIsBitButton As Boolean = False

    Public Property IsBitButton() As Boolean
        Get
            Return Me.mIsBitButton
        End Get
        Set(ByVal value As Boolean)
            Me.mIsBitButton = value
        End Set
    End Property

    ''' <summary>
    ''' Each call builds a new brush. Example: bit-button mode gives Coral for True and Bisque for
    ''' False. Otherwise a parameter of "Foreground" gives Red for True and Black for False, and any
    ''' other parameter gives White for both.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim arg As String = parameter
        Dim bValue As Boolean = value
        ' A missing parameter stays Nothing, which matches no name.
        If arg IsNot Nothing Then arg = arg.ToLower

        If Me.mIsBitButton Then

            If bValue Then
                Return New SolidColorBrush(Colors.Coral)
            Else
                Return New SolidColorBrush(Colors.Bisque)
            End If

        Else
            If bValue Then
                If arg = "foreground" Then
                    Return New SolidColorBrush(Colors.Red)
                Else
                    Return New SolidColorBrush(Colors.White)
                End If

            Else
                If arg = "foreground" Then
                    Return New SolidColorBrush(Colors.Black)
                Else
                    Return New SolidColorBrush(Colors.White)
                End If

            End If

        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New Exception("Not Implemented")

    End Function
End Class
