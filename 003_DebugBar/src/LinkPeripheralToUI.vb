''' <summary>
''' Holds a lower and an upper address together with one PeripheralDisplay control.
''' </summary>
Public Class LinkPeripheralToUI
    Public AddressLower As UInt32
    Public AddressUpper As UInt32
    Public DisplayControl As PeripheralDisplay
End Class
