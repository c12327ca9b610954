''' <summary>
''' Shows the CPU's special registers and then its core registers.
''' </summary>
Partial Public Class cpuCoreAndRegisters

    Private ReadOnly mCpu As New CPU

    Public ReadOnly Property TheCpu As CPU
        Get
            Return mCpu
        End Get
    End Property

    Sub New()
        InitializeComponent()
        lstSpecialRegisters.ItemsSource = mCpu
        lstCoreRegisters.ItemsSource = mCpu.CoreRegisters
    End Sub

End Class
