' EnvironmentEvents and _ApplicationObjects are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests
    Implements IDisposable
    Private ReadOnly ide_ As New MacrosIde.Ide()
    Private ReadOnly host_ As New _Startup()
    Private saves_ As Integer

    ''' <summary>Starts the macro project on the IDE stand-in as the host does.</summary>
    Public Sub New()
        ' Counts every DocumentSaved, including any save raised while a save is being handled.
        AddHandler ide_.DocumentSaved, Sub(document) saves_ += 1
        host_.SetSite(ide_)
        host_.Startup()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host_.Shutdown()
    End Sub

    ''' <summary>Writes text to a new file, saves it in the IDE and gives the file's text back.</summary>
    Private Function SaveFile(ByVal text As String) As String
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        ide_.Open(path).Save()
        ' Read back before deleting, so the result is what is on disk after the Save and any save
        ' it set off.
        SaveFile = File.ReadAllText(path)
        File.Delete(path)
    End Function

    <Fact>
    Public Sub StartupHooksTheSourcesTheSiteHas()
        Assert.NotNull(EnvironmentEvents.DocumentEvents)
        Assert.NotNull(_ApplicationObjects.DTE)
        Assert.Null(EnvironmentEvents.WindowEvents)
    End Sub

    <Fact>
    Public Sub SaveTurnsTabsToSpacesAndStripsTrailingWhitespaceOnce()
        Assert.Equal("a  b" & vbCrLf & "  c" & vbCrLf, SaveFile("a" & vbTab & "b  " & vbCrLf & vbTab & "c" & vbTab & vbCrLf))
        ' One SaveFile whose text changes counts two saves. An unchanged file, as in the last
        ' call, adds only one, so the total goes from 4 to 5.
        Assert.Equal(2, saves_)
        ' bypass_ has reset itself, and trailing whitespace alone is a change.
        Assert.Equal("d", SaveFile("d " & ChrW(&HA0)))
        Assert.Equal(4, saves_)
        Assert.Equal("clean" & vbLf, SaveFile("clean" & vbLf))
        Assert.Equal(5, saves_)
    End Sub

    <Fact>
    Public Sub ShutdownUnhooksEverything()
        host_.Shutdown()
        Assert.Null(EnvironmentEvents.DocumentEvents)
        Assert.Null(_ApplicationObjects.DTE)
        ' With the handler gone, the tab survives the save.
        Assert.Equal(vbTab & "x", SaveFile(vbTab & "x"))
        ' Startup after Shutdown throws here.
        Assert.Throws(Of NullReferenceException)(Sub() host_.Startup())
    End Sub

    <Fact>
    Public Sub StartupIsTheVisualBasicHost()
        host_.SetTitle("macros")
        host_.SetHandle(0)
        host_.PushVBHostIntoLibrary()
        Assert.Same(host_, Microsoft.VisualBasic.CompilerServices.HostServices.VBHost)
        Assert.Equal("macros", host_.GetWindowTitle())
        Assert.Null(host_.GetParentWindow())
        ' Handle 0 gave Nothing. Any other handle gives the host itself, carrying that handle.
        host_.SetHandle(42)
        Assert.Same(host_, host_.GetParentWindow())
        Assert.Equal(New IntPtr(42), host_.GetParentWindow().Handle)
    End Sub

    <Fact>
    Public Sub StopDebuggingEndsTheCallingThread()
        Dim after As Boolean = False
        ' Run on its own thread, because StopDebugging ends the thread it is called on, so after
        ' stays False.
        Dim thread As New System.Threading.Thread(Sub()
                                                      _Utility.StopDebugging()
                                                      after = True
                                                  End Sub)
        thread.Start()
        thread.Join()
        Assert.False(after)
    End Sub

    <Fact>
    Public Sub ReleaseObjectPassesOverNothingAndPlainObjects()
        ' Both calls need only return without throwing.
        _Utility.ReleaseObject(Nothing)
        _Utility.ReleaseObject(New Object())
    End Sub
End Class
