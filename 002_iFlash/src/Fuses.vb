' Keeps a small array of fuse bytes together with the FuseControls that edit bit fields within
' them. Writing a byte through the default FuseByte property sends each matching control its
' masked bits as a target. A control's FuseChanged merges its shifted value back into the byte at
' its offset, and mUpdateByteOnly stops that write from being sent back as a target. Any control's
' VerifyFailed sets a shared flag that RefreshOnFailed and VerifyFailed expose.
Imports System.Collections.ObjectModel

Partial Public Class Fuses
    Inherits System.Collections.ObjectModel.ObservableCollection(Of FuseControl)

    Private Const cDefaultFuseByteCount As UInt32 = 3

    Dim mFuses As ObservableCollection(Of FuseControl)
    Dim mFuseBytesRead As Boolean = False
    ''' <summary>
    ''' Holds indices 0 to 3 until FuseByteCount reallocates it.
    ''' </summary>
    Dim mFuseBytes(3) As Byte

    Dim mFuseByteCount As UInt32 = cDefaultFuseByteCount

    Dim mVerifyFailed As Boolean
    ''' <summary>
    ''' True only while HandleFuseChange writes a byte, so the setter stores it without updating
    ''' targets.
    ''' </summary>
    Dim mUpdateByteOnly As Boolean

    ''' <summary>
    ''' Controls added through this overload get both event handlers; the base Add still raises the
    ''' collection's change notifications.
    ''' </summary>
    Public Overloads Sub Add(ByRef theFuse As FuseControl)
        MyBase.Add(theFuse)
        AddHandler theFuse.FuseChanged, AddressOf HandleFuseChange
        AddHandler theFuse.VerifyFailed, AddressOf HandleVerifyFailed

    End Sub

    Public Sub ForceCheck()
        For Each x As FuseControl In Me
            x.ForceCheck()

        Next
    End Sub

    Public Sub RefreshOnFailed()
        ' The flag is set by any control's mismatch and is only cleared through VerifyFailed, so
        ' refreshes continue until then.
        If (mVerifyFailed = True) Then
            ' Each Refresh re-reads a control's editor and raises FuseChanged, rewriting its bits
            ' into the byte.
            For Each x As FuseControl In Me
                x.Refresh()
            Next
        End If
    End Sub

    Public ReadOnly Property FuseItems As ObservableCollection(Of FuseControl)
        Get
            Return (mFuses)
        End Get


    End Property

    Public Property FuseBytesRead As Boolean
        Get
            Return (mFuseBytesRead)
        End Get
        Set(ByVal value As Boolean)
            mFuseBytesRead = value
        End Set
    End Property

    ''' <summary>
    ''' Indexes outside the array read as 0, and writes there are ignored.
    ''' </summary>
    Default Public Property FuseByte(ByVal iFuseIndex As UInt32) As Byte
        Get
            If (iFuseIndex <= mFuseBytes.GetUpperBound(0)) Then
                Return (mFuseBytes(iFuseIndex))
            Else
                Return (0)
            End If
        End Get

        Set(ByVal value As Byte)
            If (iFuseIndex <= mFuseBytes.GetUpperBound(0)) Then
                mFuseBytes(iFuseIndex) = value

                'Update the fuses
                If (mUpdateByteOnly = False) Then
                    ' Every control at this byte offset receives its masked bits, e.g. 0xD9 with
                    ' mask 0x30 sends 0x10, which TargetValue shifts down to 1.
                    For Each x As FuseControl In Me
                        If (x.Offset = iFuseIndex) Then
                            Dim iMask As UInt32 = x.Mask

                            x.TargetValue = (iMask And value)
                        End If
                    Next
                End If
            End If
        End Set
    End Property

    Public Property FuseByteCount As UInt32
        Get
            Return (mFuseByteCount)
        End Get
        Set(ByVal value As UInt32)
            ' ReDim without Preserve clears the bytes, so a changed count discards values read so
            ' far; an unchanged count keeps them.
            If (mFuseByteCount <> value) Then
                ReDim mFuseBytes(value - 1)
            End If

            mFuseByteCount = value
        End Set
    End Property

    Public WriteOnly Property VerifyMode As Boolean
        Set(ByVal value As Boolean)
            ' Applies only to controls already in the collection.
            For Each x In Me
                x.VerifyMode = value
            Next
        End Set
    End Property

    Public Property VerifyFailed As Boolean
        Get
            Return (mVerifyFailed)
        End Get
        Set(value As Boolean)
            mVerifyFailed = value
        End Set
    End Property

    ''' <summary>
    ''' The byte at the control's offset takes the control's value under its mask. mUpdateByteOnly
    ''' keeps the new byte from being pushed back to the controls as a target.
    ''' </summary>
    Private Sub HandleFuseChange(ByRef theFuseControl As FuseControl)
        Dim iMask As UInt32 = theFuseControl.Mask
        ' Example: byte 0xD9, mask 0x30 and FuseValue 0x20 give (0xD9 And Not 0x30) = 0xC9, then
        ' Or 0x20 = 0xE9; bits outside the mask keep their old values.
        Dim theByte As UInt32 = (FuseByte(theFuseControl.Offset) And Not iMask) Or (theFuseControl.FuseValue And iMask)

        mUpdateByteOnly = True
        FuseByte(theFuseControl.Offset) = CByte(theByte)
        mUpdateByteOnly = False
    End Sub

    Private Sub HandleVerifyFailed(ByRef theFuseControl As FuseControl)
        mVerifyFailed = True
    End Sub
End Class
