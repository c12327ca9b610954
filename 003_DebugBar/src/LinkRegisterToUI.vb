''' <summary>
''' Class to hold the information which links a register bank to the User Interface
''' </summary>
''' <remarks></remarks>
Public Class LinkRegisterToUI

    ''' <summary>
    ''' Plain holder; the properties are not validated and start empty until set.
    ''' </summary>
    Public Property Number As Integer
    Public Property Key As String
    Public Property RegisterControl As register32Bit

End Class
