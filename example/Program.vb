' Does the host's part: the macros IDE stand-in loads the macro project, starts it, saves each file
' named on the command line, and shuts it down. One line is printed for each save.
Module Program
    Sub Main(ByVal args As String())
        Dim ide As New MacrosIde.Ide()
        AddHandler ide.DocumentSaved, Sub(document) Console.WriteLine("saved " & document.FullName)
        Dim host As New _Startup()
        host.SetSite(ide)
        host.SetTitle("aceguidelines")
        host.SetHandle(0)
        host.PushVBHostIntoLibrary()
        host.Startup()
        For Each path As String In args
            ide.Open(path).Save()
        Next
        host.Shutdown()
    End Sub
End Module
