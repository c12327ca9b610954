' A WPF user control that edits one bit field of a fuse or lock byte through a check box, a combo
' box of named values, or a hex text box, chosen by UserControlType. The Mask setter derives the
' field's shift and width. mValue and mTargetValue hold field-relative values, while FuseValue
' reads back the value shifted into byte position. An owner sets TargetValue from a byte it has
' read. User edits flow through FuseValue and raise FuseChanged, and DoCheckValues compares value
' with target to pick a status image and, in verify mode, raise VerifyFailed.
Imports System.Windows.Controls

Public Class FuseControl

#Region "Embedded Classes and Enums"
    ''' <summary>
    ''' Combo box item whose ToString supplies the displayed text; Value is field-relative and is
    ''' compared directly with mValue.
    ''' </summary>
    Public Class NameValuePair
        Public Name As String
        Public Value As UInt32

        Public Overrides Function ToString() As String
            Return (Name)
        End Function
    End Class

    Public Enum eControlType
        eUnknown = 0
        eTextBox
        eComboBox
        eCheckBox
    End Enum

    Public Enum eFuseControlState
        eUnknown = 0
        eChanged
        eSame
    End Enum
#End Region

    ''' <summary>
    ''' Both events pass the control itself, so one handler in the owner can serve many controls.
    ''' </summary>
    Public Event FuseChanged(ByRef theFuseControl As FuseControl)
    Public Event VerifyFailed(ByRef theFuseControl As FuseControl)

    Private mIsLockbits As Boolean

    ''' <summary>
    ''' In verify mode a new target does not overwrite the value, and a mismatch raises
    ''' VerifyFailed.
    ''' </summary>
    Private mVerifyMode As Boolean = False

    Private mUserControlType As eControlType

    Private mName As String
    Private mDescription As String
    Private mOffset As UInt32
    Private mWidth As UInt32
    Private mShiftValue As UInt32
    Private mMask As UInt32
    ''' <summary>
    ''' Field-relative value, not shifted into byte position; -1 until a value is set.
    ''' </summary>
    Private mValue As Integer = -1


    ''' <summary>
    ''' Starts True, so text box edits are ignored until the owner clears it.
    ''' </summary>
    Private mSuppressUpdates As Boolean = True

    ''' <summary>
    ''' Field-relative target taken from the last byte written by the owner; -1 means none yet,
    ''' which shows the yellow image.
    ''' </summary>
    Private mTargetValue As Integer = -1

    ''' <summary>
    ''' Appends a named choice for the combo box; the first one added becomes both the selection and
    ''' the current value.
    ''' </summary>
    Public Sub Add(ByVal strName As String, ByVal iValue As UInt32)
        Dim theItem As New NameValuePair


        theItem.Name = strName
        theItem.Value = iValue

        cmboSelector.Items.Add(theItem)

        If (cmboSelector.Items.Count = 1) Then
            cmboSelector.SelectedIndex = 0

            mValue = iValue
        End If
    End Sub

    Public Sub ForceCheck()
        CheckValues()
    End Sub

    Private Delegate Sub delegateRefresh()
    ''' <summary>
    ''' Runs DoRefresh on the UI thread through the Dispatcher and waits for it, so other threads
    ''' may call it.
    ''' </summary>
    Public Sub Refresh()
        Me.Dispatcher.Invoke(New delegateRefresh(AddressOf DoRefresh))
    End Sub

    ''' <summary>
    ''' Re-reads the visible editor into FuseValue and then raises FuseChanged, so the owner
    ''' rewrites these bits into its byte even when nothing changed; the text box case only raises
    ''' the event.
    ''' </summary>
    Private Sub DoRefresh()
        Select Case UserControlType
            Case eControlType.eCheckBox
                ' Checked maps to 0 and unchecked to 1, matching DoSetFuseValue and
                ' chkState_Click.
                If (chkState.IsChecked) Then
                    FuseValue = 0
                Else
                    FuseValue = 1
                End If
            Case eControlType.eComboBox
                If (cmboSelector.SelectedIndex <> -1) Then
                    Dim theItem As NameValuePair = cmboSelector.Items(cmboSelector.SelectedIndex)

                    FuseValue = theItem.Value
                End If
            Case eControlType.eTextBox

            Case Else

        End Select

        RaiseEvent FuseChanged(Me)
    End Sub

    Public Property IsLockbits As Boolean
        Get
            Return (mIsLockbits)
        End Get
        Set(ByVal value As Boolean)
            mIsLockbits = value
        End Set
    End Property

    Public Property VerifyMode As Boolean
        Get
            Return (mVerifyMode)
        End Get
        Set(ByVal value As Boolean)
            mVerifyMode = value
        End Set
    End Property


    Public Property UserControlType As FuseControl.eControlType
        Get
            Return (mUserControlType)
        End Get

        Set(ByVal value As FuseControl.eControlType)
            ' Shows only the editor for the chosen type and hides the other two; setting the same
            ' type again does nothing.
            If (mUserControlType <> value) Then
                mUserControlType = value

                Select Case value
                    Case eControlType.eCheckBox
                        chkState.Visibility = Windows.Visibility.Visible
                        cmboSelector.Visibility = Windows.Visibility.Hidden
                        txtValue.Visibility = Windows.Visibility.Hidden
                    Case eControlType.eComboBox
                        chkState.Visibility = Windows.Visibility.Hidden
                        cmboSelector.Visibility = Windows.Visibility.Visible
                        txtValue.Visibility = Windows.Visibility.Hidden
                    Case eControlType.eTextBox
                        chkState.Visibility = Windows.Visibility.Hidden
                        cmboSelector.Visibility = Windows.Visibility.Hidden
                        txtValue.Visibility = Windows.Visibility.Visible
                    Case Else

                End Select
            End If
        End Set
    End Property

    Public Property FuseName As String
        Get
            Return (mName)
        End Get
        Set(ByVal value As String)
            txtName.Text = value

            mName = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return (mDescription)
        End Get
        Set(ByVal value As String)
            ' The description appears as the control's tooltip.
            Me.ToolTip = value
            mDescription = value
        End Set
    End Property

    Public Property Offset As UInt32
        Get
            Return (mOffset)
        End Get
        Set(ByVal value As UInt32)
            mOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Number of bits in the field, computed by the Mask setter.
    ''' </summary>
    Public ReadOnly Property Width As UInt32
        Get
            Return (mWidth)
        End Get
    End Property

    ''' <summary>
    ''' Setting the mask derives mShiftValue and mWidth, which FuseValue and TargetValue use to move
    ''' between byte position and field value.
    ''' </summary>
    Public Property Mask As UInt32
        Get
            Return (mMask)
        End Get
        Set(ByVal value As UInt32)
            mMask = value

            ' Example: mask 0x30 gives shift 4 after the first loop, then 0x30 >> 4 = 0x3 gives
            ' width 2; only the lowest run of set bits is counted, and the mask must be nonzero
            ' for the first loop to end.
            Dim maskWalk As UInt32 = value

            mShiftValue = 0

            While ((maskWalk And 1) = 0)
                mShiftValue += 1
                maskWalk >>= 1
            End While

            mWidth = 0
            maskWalk = mMask
            maskWalk >>= mShiftValue

            While ((maskWalk And 1) <> 0)
                mWidth += 1
                maskWalk >>= 1
            End While
        End Set
    End Property

    Private Delegate Sub DelegateSetFuseValue(value As Integer)
    ''' <summary>
    ''' The getter shifts the stored field value into byte position, so value 2 with shift 4 reads
    ''' as 0x20, while the setter takes an unshifted field value and blocks until the UI thread has
    ''' applied it.
    ''' </summary>
    Public Property FuseValue As Integer
        Get
            Return (mValue << mShiftValue)
        End Get
        Set(value As Integer)
            Me.Dispatcher.Invoke(New DelegateSetFuseValue(AddressOf DoSetFuseValue), value)
        End Set
    End Property

    Private Sub DoSetFuseValue(value As Integer)
        ' An unchanged value does nothing, so the editor is not resynchronized and no status check
        ' runs.
        If (mValue <> value) Then
            mValue = value

            If (mUserControlType = eControlType.eCheckBox) Then
                If (mValue = 0) Then
                    chkState.IsChecked = True
                Else
                    chkState.IsChecked = False
                End If
            ElseIf (mUserControlType = eControlType.eComboBox) Then
                ' Selects the first item whose Value equals the new value; if none matches, the
                ' previous selection stays.
                For iIndex = 0 To cmboSelector.Items.Count - 1
                    Dim lValue As NameValuePair = cmboSelector.Items(iIndex)


                    If (lValue.Value = value) Then
                        cmboSelector.SelectedIndex = iIndex
                        Exit For
                    End If
                Next
            Else
                ' The text box shows the value as uppercase hex, e.g. 31 as "1F".
                txtValue.Text = String.Format("{0:X}", mValue)
            End If


            CheckValues()
        End If
    End Sub

    Public Property SuppressUpdates As Boolean
        Get
            Return (mSuppressUpdates)
        End Get
        Set(ByVal value As Boolean)
            mSuppressUpdates = value
        End Set
    End Property

    Private Sub Init()

    End Sub

    Private Delegate Sub DelegateCheckValues()
    ''' <summary>
    ''' Runs the status comparison on the UI thread; ForceCheck and TargetValue reach it even when
    ''' the value did not change.
    ''' </summary>
    Private Sub CheckValues()
        Me.Dispatcher.Invoke(New DelegateCheckValues(AddressOf DoCheckValues))

    End Sub

    Private Sub DoCheckValues()
        Const cGreen As String = "pack://application:,,,/Images/bullet_ball_glass_green.png"
        Const cRed As String = "pack://application:,,,/Images/bullet_ball_glass_red.png"
        Const cYellow As String = "pack://application:,,,/Images/bullet_ball_glass_yellow.png"

        Dim theImage As String

        ' Yellow when no target is known, green when value equals target, red otherwise;
        ' VerifyFailed fires only for red and only in verify mode.
        If (mTargetValue = -1) Then
            theImage = cYellow
        ElseIf (mTargetValue = mValue) Then
            theImage = cGreen
        Else
            theImage = cRed

            If (mVerifyMode = True) Then
                RaiseEvent VerifyFailed(Me)
            End If
        End If

        imgState.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(theImage, UriKind.RelativeOrAbsolute))
    End Sub


    ''' <summary>
    ''' The selected item's value becomes the fuse value, and the owner is told to merge it into its
    ''' byte.
    ''' </summary>
    Private Sub cmboSelector_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmboSelector.SelectionChanged
        If (cmboSelector.SelectedIndex <> -1) Then
            Dim theItem As NameValuePair = cmboSelector.Items(cmboSelector.SelectedIndex)


            FuseValue = theItem.Value

            RaiseEvent FuseChanged(Me)
        End If
    End Sub

    Private Sub chkState_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkState.Click
        ' sender is used late-bound here; checked means 0, as in DoRefresh.
        If (sender.IsChecked = True) Then
            FuseValue = 0
        Else
            FuseValue = 1
        End If

        RaiseEvent FuseChanged(Me)
    End Sub

    ''' <summary>
    ''' Takes a masked byte value and shifts it down to field position, e.g. (0x30 And 0xD9) = 0x10
    ''' becomes target 1; outside verify mode the control also adopts it as its value, and the
    ''' status image is then refreshed. The getter returns the field-relative target.
    ''' </summary>
    Public Property TargetValue As Integer
        Get
            Return (mTargetValue)
        End Get
        Set(ByVal value As Integer)
            mTargetValue = (value >> mShiftValue)

            If (mVerifyMode = False) Then
                FuseValue = mTargetValue
            End If

            CheckValues()
        End Set
    End Property


    Private Sub txtValue_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtValue.TextChanged
        If (mSuppressUpdates = False) Then
            Dim theTextBox As TextBox = sender


            ' Empty text is ignored; up to two characters are parsed as hex into one byte, e.g.
            ' "A5" becomes 165, while a parse failure or longer text only shows a message and
            ' leaves the value unchanged.
            If (theTextBox.Text <> "") Then
                'Check to see if this is a number
                If (theTextBox.Text.Length <= 2) Then
                    Try
                        Dim theValue As Byte


                        theValue = Byte.Parse(theTextBox.Text, System.Globalization.NumberStyles.HexNumber)

                        FuseValue = theValue

                        RaiseEvent FuseChanged(Me)
                    Catch ex As Exception
                        MsgBox("Only hex allowed", MsgBoxStyle.Information)
                    End Try
                Else
                    MsgBox("The value is too large for the a single byte", MsgBoxStyle.Information)
                End If
            End If
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init()
    End Sub
End Class
