''' <summary>
''' Shows the peripherals of the device that the engine names, one PeripheralDisplay each, from the
''' device file beside the program, and hands on their watch requests.
''' </summary>
Partial Public Class cPeripherals

    Public Event ControlPeripheralWatch(ByRef thePeripheral As LinkPeripheralToUI, ByVal AddMe As Boolean)

    Private mDeviceDescription As SVD.XMLReader

    ''' <summary>
    ''' Can be called from any thread. The same device again keeps the peripherals as they are.
    ''' </summary>
    Public Sub LoadDevice(ByVal theDeviceName As String)
        Dispatcher.Invoke(Sub() DoLoadDevice(theDeviceName))
    End Sub

    Private Sub DoLoadDevice(ByVal theDeviceName As String)
        If mDeviceDescription IsNot Nothing AndAlso mDeviceDescription.getDeviceName() = theDeviceName Then Return
        stackPeripherals.Children.Clear()
        mDeviceDescription = New SVD.XMLReader
        If Not mDeviceDescription.ReadCpuDescriptor(AppContext.BaseDirectory, theDeviceName, "", "") Then
            txtDevice.Text = "No device file for " & theDeviceName
            mDeviceDescription = Nothing
            Return
        End If
        txtDevice.Text = mDeviceDescription.getDeviceName()
        txtDevice.ToolTip = mDeviceDescription.getDeviceDesc()
        For thisPeripheral As Integer = 0 To CInt(mDeviceDescription.PeripheralCount) - 1
            If mDeviceDescription.isPeripheralHidden(thisPeripheral) Then Continue For
            Dim theDisplay As New PeripheralDisplay
            theDisplay.MyIndex = thisPeripheral
            theDisplay.DeviceDescriptor = mDeviceDescription
            theDisplay.txtName.Text = mDeviceDescription.getPeripheralName(thisPeripheral)
            theDisplay.ToolTip = mDeviceDescription.getPeripheralDesc(thisPeripheral)
            AddHandler theDisplay.ControlPeripheralWatch, AddressOf HandleControlPeripheralWatch
            stackPeripherals.Children.Add(theDisplay)
        Next
    End Sub

    Private Sub HandleControlPeripheralWatch(ByRef thePeripheral As LinkPeripheralToUI, ByVal AddMe As Boolean)
        RaiseEvent ControlPeripheralWatch(thePeripheral, AddMe)
    End Sub

End Class
