''' <summary>
''' Each test starts the built program under Mono with one argument, as the installer does, answers its
''' message boxes with xdotool and reads scenery.cfg back. They run in an X server (xvfb-run).
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private Shared ReadOnly Program As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/MelteRa.exe"))
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly SceneryCfg As String = Path.Combine(Folder, "scenery.cfg")

    ' The stray lines and the pair before the first section are dropped, trailing spaces are cut,
    ' [Empty] keeps its header only, [Cache.050] is no area but its Layer counts. The file is saved
    ' in a single-byte code page, and its é must come back as the same byte.
    Private Const Original As String = "junk
stray=1
[General]
Title=FS World
[Area.001]
Title=Default Terrain   
Layer=1
[Empty]
[Area.010]
Title=Café Addon
Layer=3
[Cache.050]
Layer=7
"
    Private Const Kept As String = "[General]
Title=FS World

[Area.001]
Title=Default Terrain
Layer=1

[Empty]
[Area.010]
Title=Café Addon
Layer=3

[Cache.050]
Layer=7

"
    Private Const Masts As String = "[Area.011]
Title=* Masts
Layer=8
Local=D:\Addons\*\Masts
Active=TRUE
Required=FALSE

"
    Private Const Libraries As String = "[Area.012]
Title=* Libraries
Layer=9
Local=D:\Addons\*Libraries
Active=TRUE
Required=FALSE

"

    Public Sub New()
        File.WriteAllText(SceneryCfg, Original.Replace(vbLf, vbCrLf), Text.Encoding.Latin1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ' Starts the program, presses Keys in the message box whose title matches Title, if one is given,
    ' and waits for the program to end.
    Private Sub Run(Argument As String, Optional Title As String = Nothing, Optional Keys As String = "Return")
        Dim Start As New ProcessStartInfo("mono") With {.WorkingDirectory = Folder}
        Start.Environment("MONO_IOMAP") = "all"
        Start.ArgumentList.Add(Program)
        If Argument IsNot Nothing Then Start.ArgumentList.Add(Argument)
        Using Melte = Process.Start(Start)
            If Title IsNot Nothing Then
                Dim Search = Process.Start("timeout", {"20", "xdotool", "search", "--sync", "--name", Title})
                Search.WaitForExit()
                Assert.True(Search.ExitCode = 0, "no message box " & Title)
                Process.Start("xdotool", {"key"}.Concat(Keys.Split(" "c))).WaitForExit()
            End If
            Dim Ended = Melte.WaitForExit(20000)
            If Not Ended Then Melte.Kill()
            Assert.True(Ended, "the program did not end")
        End Using
    End Sub

    ' Written with CRLF, in the order given; * stands for any text.
    Private Sub AssertSceneryCfg(Pattern As String)
        Dim Actual = File.ReadAllText(SceneryCfg, Text.Encoding.Latin1)
        Assert.True(Actual Like Pattern.Replace("[", "[[]").Replace(vbLf, vbCrLf), Actual)
    End Sub

    <Fact>
    Public Sub InstallAppendsBothAreasUnderTheNextNumbers()
        Run(Folder & " I#D:\Addons")
        AssertSceneryCfg(Kept & Masts & Libraries)
    End Sub

    <Fact>
    Public Sub InstallTwiceLeavesOneOfEach()
        Run(Folder & " I#D:\Addons")
        Run(Folder & " I#D:\Addons")
        AssertSceneryCfg(Kept & Masts.Replace("011", "013").Replace("=8", "=10") & Libraries.Replace("012", "014").Replace("=9", "=11"))
    End Sub

    <Fact>
    Public Sub UninstallAnsweredNoKeepsTheLibraries()
        Run(Folder & " I#D:\Addons")
        Run(Folder & " U#D:\Addons", "Config Tool$", "Tab Return")
        AssertSceneryCfg(Kept & Libraries)
    End Sub

    <Fact>
    Public Sub UninstallAnsweredYesRemovesBothAreas()
        Run(Folder & " I#D:\Addons")
        Run(Folder & " X#D:\Addons", "Config Tool$")
        Assert.Equal(Kept.Replace(vbLf, vbCrLf), File.ReadAllText(SceneryCfg, Text.Encoding.Latin1))
    End Sub

    <Fact>
    Public Sub NoArgumentShowsTheErrorAndChangesNothing()
        Run(Nothing, " - Error$")
        Assert.Equal(Original.Replace(vbLf, vbCrLf), File.ReadAllText(SceneryCfg, Text.Encoding.Latin1))
        Assert.Single(Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub FolderWithoutSceneryCfgShowsTheErrorAndWritesNothing()
        File.Delete(SceneryCfg)
        Run(Folder & " I#D:\Addons", " - Error$")
        Assert.Empty(Directory.GetFiles(Folder))
    End Sub

End Class
