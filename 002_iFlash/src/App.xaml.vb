' Declares the WPF application class, which adds no members of its own in this code.
Imports System.Windows

Public Class App

End Class
