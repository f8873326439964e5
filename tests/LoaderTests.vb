' Runs the built loader under mono as its users do, on pictures made in a temporary folder, and reads
' what the editor stand-in prints. One pipe and one process name for all: the tests run one at a time.
Public Class LoaderTests
    Implements IDisposable

    Shared ReadOnly LoaderDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48/"))
    ReadOnly Folder As String = Directory.CreateDirectory(Path.GetTempPath() & Path.GetRandomFileName()).FullName
    ReadOnly Started As New List(Of Process)
    ReadOnly Printed As New Concurrent.ConcurrentQueue(Of String)

    Function Picture(name As String) As String
        Picture = Path.Combine(Folder, name)
        Call New Drawing.Bitmap(2, 2).Save(Picture)
    End Function

    Function Run(file As String, ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo(file, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p = Process.Start(info)
        AddHandler p.OutputDataReceived, Sub(s, e) Printed.Enqueue(e.Data)
        p.BeginOutputReadLine()
        Started.Add(p)
        Return p
    End Function

    Function Loader(ParamArray args As String()) As Process
        Return Run("mono", {LoaderDir & "PhotoMudLoader.exe"}.Concat(args).ToArray())
    End Function

    Function Editors() As Integer()
        Return Process.GetProcessesByName("photo mud").Select(Function(p) p.Id).ToArray()
    End Function

    Sub Signal(name As String, id As Integer)
        Process.Start("kill", "-" & name & " " & id).WaitForExit()
    End Sub

    ' Waits until a line holds the text: a picture's path printed by the editor, a window's name by xwininfo.
    Function Shown(text As String) As Boolean
        Return SpinWait.SpinUntil(Function() Printed.Any(Function(line) (line & "").Contains(text)), 15000)
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        For Each id In Started.Where(Function(p) Not p.HasExited).Select(Function(p) p.Id).Union(Editors())
            Signal("KILL", id)
        Next
        SpinWait.SpinUntil(Function() Editors().Length = 0, 10000) ' a killed editor is listed until it is reaped
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Sub RunningEditorOpensThePicture()
        Dim editor = Run(LoaderDir & "photo mud.exe")
        Thread.Sleep(2000)
        Dim picture = Me.Picture("sent.png")
        Assert.True(Loader(picture).WaitForExit(15000))
        Assert.True(Shown(picture))
        Assert.Equal({editor.Id}, Editors())
    End Sub

    <Fact>
    Sub StartsTheEditorWithThePicture()
        Dim picture = Me.Picture("my picture.png")
        Assert.True(Loader(picture).WaitForExit(15000))
        Assert.True(Shown(picture))
        Assert.Single(Editors())
    End Sub

    <Fact>
    Sub FirstExistingFileIsUsed()
        Dim first = Picture("a.png"), second = Picture("b.png")
        Loader(Folder & "/missing.png", first, second).WaitForExit(15000)
        Assert.True(Shown(first))
        Assert.DoesNotContain(second, Printed)
    End Sub

    <Fact>
    Sub NoExistingFileExitsSilently()
        Assert.True(Loader(Folder & "/missing.png").WaitForExit(5000))
        Assert.Empty(Editors())
    End Sub

    ' The editor's process is there, but it waits for the display held stopped, so its service is not open yet.
    <Fact>
    Sub RetriesWhenTheEditorDoesNotAnswerYet()
        Dim display = Process.GetProcessesByName("Xvfb").Single().Id
        Signal("STOP", display)
        Run(LoaderDir & "photo mud.exe")
        Dim picture = Me.Picture("late.png")
        Thread.Sleep(500)
        Dim loader = Me.Loader(picture)
        Thread.Sleep(4000)
        Signal("CONT", display)
        Assert.True(loader.WaitForExit(15000))
        Assert.True(Shown(picture))
    End Sub

    <Fact>
    Sub NoEditorBesideTheLoaderShowsTheErrorBox()
        For Each file In {"PhotoMudLoader.exe", "NetPipe.dll"}
            IO.File.Copy(LoaderDir & file, Path.Combine(Folder, file))
        Next
        Dim loader = Run("mono", Path.Combine(Folder, "PhotoMudLoader.exe"), Picture("lost.png"))
        Thread.Sleep(5000)
        Run("xwininfo", "-root", "-tree").WaitForExit()
        Assert.True(Shown("""PhotoMudLoader"":"))
        Assert.False(loader.HasExited)
    End Sub
End Class
