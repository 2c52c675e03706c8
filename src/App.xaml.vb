' Defines the WPF application class paired with App.xaml; its Info property builds a new
' AssemblyInfo for the executing assembly on every read.
Imports System.Windows

Public Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    <System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            Return New ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
