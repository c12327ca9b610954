' A clickable control for one bit of a register-style display: each left-button release flips
' State between eFalse and eTrue and then raises BitStateChangedEvent. The State setter raises
' PropertyChanged for bindings. When LegendIsState is set, it first rewrites the one-character
' Legend to "1" or "0". Group, field, key and description properties are stored values for the
' host to read, and a shared counter tallies constructed instances.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel


Partial Public Class bitButton
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged

#Region "Public Methods"
    Public Sub New()

        InitializeComponent()
        ' Shared across all instances and never decremented here, so it counts controls created,
        ' not those still alive.
        mCount += 1
    End Sub

    Protected Sub ThisPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Enum States
        eFalse = 0
        eTrue = 1

    End Enum


    Public Enum Attributes


        eNormal = 0 ' normal bit
        eFixed = 1 'Read only bit
        eReserved = 2 'Not allowed to be seen

    End Enum

    ''' <summary>
    ''' The State setter fires its PropertyChanged notifications before BitStateChangedEvent is
    ''' raised, so handlers of that event already see the new state.
    ''' </summary>
    Private Sub On_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.State = If(Me.State = States.eFalse, States.eTrue, States.eFalse)
        RaiseEvent BitStateChangedEvent()

    End Sub

    Public Shared mCount As Integer = 0

#End Region

#Region "Public Properties"

    Public Property GroupWidth() As Integer
        Get
            Return mGroupWidth
        End Get
        Set(ByVal value As Integer)
            mGroupWidth = value
        End Set
    End Property

    Public Property GroupNumber() As Integer
        Get
            Return mGroup
        End Get
        Set(ByVal value As Integer)
            mGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Group 0 means ungrouped. For example, group 3 counts as odd and group 4 as even, because
    ''' IsOdd tests only the lowest bit.
    ''' </summary>
    Public ReadOnly Property IsGrouped() As Boolean
        Get
            Return mGroup <> 0
        End Get
    End Property

    Public ReadOnly Property IsOdd() As Boolean
        Get
            Return (mGroup And 1) <> 0
        End Get
    End Property

    Public Property FieldSize() As Integer
        Get
            Return mFieldSize
        End Get
        Set(ByVal value As Integer)
            mFieldSize = value
        End Set
    End Property

    Public Property Position() As Integer
        Get
            Return mPosition
        End Get
        Set(ByVal value As Integer)
            mPosition = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            mDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps at most the first character: "Bit" is stored as "B", while "" and single characters
    ''' are kept as given.
    ''' </summary>
    Public Property Legend() As String
        Get
            Return mLegend
        End Get
        Set(ByVal value As String)
            If value.Length > 1 Then
                mLegend = value.Substring(0, 1)
            Else
                mLegend = value
            End If
        End Set
    End Property

    Public Property LegendIsState() As Boolean
        Get
            Return mLegendIsState
        End Get
        Set(ByVal value As Boolean)
            mLegendIsState = value
        End Set
    End Property

    Public Property State() As States
        Get
            Return mState
        End Get
        Set(ByVal value As States)
            ' Undefined values such as CType(7, States) are ignored, and setting the current value
            ' again raises no notification.
            If [Enum].IsDefined(GetType(States), value) Then
                If mState <> value Then
                    mState = value
                    ' The Legend change is announced before the State change.
                    If mLegendIsState Then
                        Me.Legend = If(value = States.eTrue, "1", "0")
                        ThisPropertyChanged("Legend")
                    End If
                    ThisPropertyChanged("State")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only eNormal bits count as editable; eFixed and eReserved bits do not.
    ''' </summary>
    Public ReadOnly Property IsEditable() As Boolean
        Get
            Return mAttribute = Attributes.eNormal
        End Get
    End Property

    Public Property Key() As String
        Get
            Return mKey
        End Get
        Set(ByVal value As String)
            mKey = value
        End Set
    End Property

    Public Property Attribute() As Attributes
        Get
            Return mAttribute
        End Get
        Set(ByVal value As Attributes)
            ' As with State, an out-of-range value leaves the attribute unchanged, and this setter
            ' raises no PropertyChanged.
            If [Enum].IsDefined(GetType(Attributes), value) Then
                mAttribute = value
            End If
        End Set
    End Property

#End Region


    Private mGroupWidth As Integer


    Private mGroup As Integer


    Private mFieldSize As Integer


    Private mPosition As Integer = 0


    Private mDescription As String = "Reserved"


    ''' <summary>
    ''' A single space, so the legend shows blank until it is set.
    ''' </summary>
    Private mLegend As String = " "


    Private mLegendIsState As Boolean = False


    Private mState As States = States.eFalse


    Private mKey As String

    Private mAttribute As Attributes = Attributes.eNormal

    Public Event BitStateChangedEvent()

End Class
