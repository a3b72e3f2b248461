' Helpers for releasing COM references at shutdown, plus a call that aborts the current thread.
Option Strict On
Imports System.Runtime.InteropServices
Imports EnvDTE

Public Module _Utility

    Public Sub StopDebugging()
        System.Threading.Thread.CurrentThread.Abort()
    End Sub

    Private Sub ReleaseIfComObject(ByVal o As Object)
        If Marshal.IsComObject(o) Then
            Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
    End Sub

    Public Sub ReleaseObject(ByVal o As Object)
        ' Any exception is discarded, so one failed release cannot stop ShutdownHelper midway.
        Try
            ReleaseIfComObject(o)
        Catch ex As Exception

        End Try
    End Sub

End Module
