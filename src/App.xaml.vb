' Empty WPF application class; it adds no startup, shutdown or error handling.
Imports System.Windows

Public Class Application

End Class
