' Shows one peripheral from an SVD device description as a toggle whose register list is built on
' the first check. Checking creates the ioRegister items and a LinkPeripheralToUI that spans the
' peripheral's address range, then raises ControlPeripheralWatch with True. Unchecking raises it
' with False for the same link. DeviceDescriptor and MyIndex must be set before the first check.
Imports DebugBar.SVD
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class PeripheralDisplay
    ''' <summary>
    ''' ByRef lets a handler see or replace the link object. AddMe is True to start watching and
    ''' False to stop.
    ''' </summary>
    Public Event ControlPeripheralWatch(ByRef thePeripheral As LinkPeripheralToUI, AddMe As Boolean)

    Private mMyIndex As Integer

    Public Property MyIndex As Integer
        Get
            Return mMyIndex
        End Get
        Set(value As Integer)
            mMyIndex = value
        End Set
    End Property

    Private mDeviceDescription As SVD.XMLReader

    Private mRegisters As ObservableCollection(Of ioRegister)

    Public ReadOnly Property Registers As ObservableCollection(Of ioRegister)
        Get
            Return (mRegisters)
        End Get
    End Property

    Public Property DeviceDescriptor As SVD.XMLReader
        Get
            Return (mDeviceDescription)
        End Get
        Set(value As SVD.XMLReader)
            mDeviceDescription = value
        End Set
    End Property

    Private mMyLinkObject As LinkPeripheralToUI

    Private Sub Init()
        mRegisters = New ObservableCollection(Of ioRegister)
    End Sub

    Private Sub HandleToggleButtonClick(sender As Object, e As RoutedEventArgs)
        ' The type comparison is exact, so clicks routed here from other elements or from
        ' ToggleButton subclasses are ignored.
        If e.OriginalSource.GetType Is GetType(Primitives.ToggleButton) Then
            If e.OriginalSource.IsChecked = True Then
                ' The list is built only once, and later checks reuse the existing link. A
                ' peripheral with zero registers leaves the list empty, so every check rebuilds
                ' it, with AddressUpper left equal to the base address.
                If mRegisters.Count = 0 Then
                    mMyLinkObject = New LinkPeripheralToUI
                    Dim tmpCursor As Cursor = Cursor
                    Cursor = Cursors.Wait
                    Dim tmpCount As Integer = mDeviceDescription.getPeripheralRegisterCount(mMyIndex)
                    Dim tmpIndex As Integer = 0
                    Dim tmpBaseAddress As UInt32 = mDeviceDescription.getPeripheralBaseAddress(mMyIndex)

                    ' fill in my link object
                    mMyLinkObject.DisplayControl = Me
                    mMyLinkObject.AddressLower = tmpBaseAddress
                    ' The range ends inclusive at the last byte of the highest register: a 32-bit
                    ' register at offset &H14 from base &H48000000 gives &H48000017.
                    mMyLinkObject.AddressUpper = tmpBaseAddress

                    While tmpCount <> 0
                        Dim tmpRegister As New ioRegister(mDeviceDescription, mMyIndex, tmpBaseAddress, tmpIndex)
                        ' Register size is in bits, so \ 8 gives bytes. A 16-bit register at
                        ' &H40000008 ends at &H40000008 + 2 - 1 = &H40000009, and Math.Max keeps
                        ' the highest end seen so far.
                        mMyLinkObject.AddressUpper = Math.Max(mMyLinkObject.AddressUpper, tmpRegister.Address + mDeviceDescription.getRegisterSize(mMyIndex, tmpIndex) \ 8 - 1UI)
                        mRegisters.Add(tmpRegister)
                        tmpIndex += 1
                        tmpCount -= 1
                    End While
                    listRegisters.ItemsSource = mRegisters
                    Cursor = tmpCursor
                End If
                RaiseEvent ControlPeripheralWatch(mMyLinkObject, True)
            Else
                ' If the button is unchecked before any check has built the link, the event
                ' carries Nothing.
                RaiseEvent ControlPeripheralWatch(mMyLinkObject, False)
            End If
        End If
    End Sub


    Sub New()
        InitializeComponent()
        Init()
    End Sub

End Class
