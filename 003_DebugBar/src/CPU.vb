' Models a processor's registers for display as two observable collections: the CPU object itself
' holds eight named special registers, and CoreRegisters holds the numbered registers R0 through
' R12. The constructor builds both sets and routes every register's UpdateTargetRegister event to
' one handler, which re-raises it as the CPU's own event, so a listener subscribes once rather
' than per register. RegisterInUI finds a register by key, searching the numbered set before the
' named one.
Option Explicit On
Option Strict On
Imports System.Windows.Threading
Imports System.Collections.ObjectModel

Public Class CPU
    Inherits ObservableCollection(Of register32Bit)
    Public Event UpdateTargetRegister(ByVal registerKey As String, ByVal registerValue As String)
    ''' <summary>
    ''' The constructor's loop bound is inclusive, so this value of 12 produces thirteen registers,
    ''' R0 through R12.
    ''' </summary>
    Public Const coreRegisterCount As Integer = 12
    ''' <summary>
    ''' Kept apart from the collection's own items, so binding to the CPU shows only the named
    ''' registers while CoreRegisters shows the numbered ones.
    ''' </summary>
    Private mCoreRegisters As ObservableCollection(Of register32Bit)


    ''' <summary>
    ''' Each register gets its handler attached before it is added, so no register in either
    ''' collection is left without forwarding.
    ''' </summary>
    Public Sub New()
        Dim newRegister As register32Bit
        Dim coreRegister As Integer
        Dim registerKey As String

        ' None of these keys, such as "R15(PC)" or "R11(FP)", equals a numbered key like "R11", so
        ' a key matches in at most one collection.
        newRegister = New register32Bit("Program Counter", 4, False, "R15(PC)", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Link Register", 4, False, "R14(LR)", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Stack Pointer", 4, False, "R13(SP)", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Frame Pointer", 4, False, "R11(FP)", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Priority Mask", 4, False, "PRIMASK", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Base Priority Mask", 4, False, "BASEPRI", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Fault Mask", 4, False, "FAULTMASK", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)
        newRegister = New register32Bit("Status Register", 4, True, "APSR", Nothing)
        AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
        Me.Add(newRegister)

        mCoreRegisters = New ObservableCollection(Of register32Bit)
        For coreRegister = 0 To coreRegisterCount
            ' For example, coreRegister 3 gives "R3", used as both the display name and the lookup
            ' key.
            registerKey = String.Format("R{0}", coreRegister)
            newRegister = New register32Bit(registerKey, 4, False, registerKey, Nothing)
            AddHandler newRegister.UpdateTargetRegister, AddressOf HandleUpdateRegisterRequest
            mCoreRegisters.Add(newRegister)
        Next


    End Sub

    ReadOnly Property CoreRegisters As ObservableCollection(Of register32Bit)
        Get
            Return mCoreRegisters
        End Get
    End Property

    ''' <summary>
    ''' Linear search by exact key; returns Nothing when neither collection holds the key.
    ''' </summary>
    ReadOnly Property RegisterInUI(Key As String) As register32Bit
        Get
            Dim targetRegister As register32Bit = Nothing
            For thisRegister As Integer = 0 To mCoreRegisters.Count - 1
                If mCoreRegisters(thisRegister).Key = Key Then
                    targetRegister = mCoreRegisters(thisRegister)
                    Exit For
                End If
            Next thisRegister

            ' The named registers are searched only when no numbered register matched.
            If targetRegister Is Nothing Then
                For coreCtr As Integer = 0 To Me.Count - 1
                    If Items(coreCtr).Key = Key Then
                        targetRegister = Items(coreCtr)
                        Exit For
                    End If
                Next coreCtr
            End If

            Return targetRegister
        End Get
    End Property


    ''' <summary>
    ''' Forwards key and value unchanged, so a CPU listener learns which register raised the request
    ''' without knowing the register objects.
    ''' </summary>
    Private Sub HandleUpdateRegisterRequest(ByVal registerKey As String, ByVal registerValue As String)
        RaiseEvent UpdateTargetRegister(registerKey, registerValue)
    End Sub


End Class
