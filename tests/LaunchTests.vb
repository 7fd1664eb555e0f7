Imports System.IO

' Jobs 1 to 3: the program started as its own process.
Public Class LaunchTests
    <Fact>
    Public Sub StartsHiddenAndEndsTheWinXPLauncher()
        ' A 60 s sleeper named like the WinXP launcher; exiting within 20 s means the program
        ' ended it.
        Dim launcher As Process = Sleeper("AFBPortable_start_winXP")
        Dim folder As String = NewFolder()
        Dim program As Process = StartProgram(folder, folder)
        Dim errors As String
        Try
            Assert.True(launcher.WaitForExit(20000))
            ' A program still running after 3 s has stayed up, hidden, rather than ended.
            Assert.False(program.WaitForExit(3000))
        Finally
            ' Killing the program and reading its standard error; any "Exception" there fails the
            ' test.
            errors = EndProgram(program)
        End Try
        Assert.DoesNotContain("Exception", errors)
    End Sub

    <Fact>
    Public Sub LaunchesTheAfbBesideItsFolder()
        Dim folder As String = NewFolder()
        Dim afb As String = PutAfb(folder)
        ' The working folder is a different, empty one, so the AFB can be found only relative to
        ' the program's own folder.
        Dim program As Process = StartProgram(folder, NewFolder())
        Try
            Assert.True(WaitFor(Function() Log(afb).Contains("started " & afb), 20))
        Finally
            EndProgram(program)
        End Try
    End Sub

    <Fact>
    Public Sub FromAnOldInstallCopiesTheLaunchersUpLaunchesAfbAndEnds()
        Dim root As String = NewFolder()
        Dim afb As String = PutAfb(root)
        ' PutAfb has already created AUTOFILEBACKUP, which these writes need.
        Dim folder As String = Path.Combine(root, "AUTOFILEBACKUP")
        ' The two launchers get distinct texts so that their copies in root can be told apart.
        File.WriteAllText(Path.Combine(folder, "AFBPortable_start.exe"), "start")
        File.WriteAllText(Path.Combine(folder, "AFBPortable_start_winXP.exe"), "winXP")
        Dim program As Process = StartProgram(folder, folder)
        Try
            ' From this old-install folder, the program should end by itself.
            Assert.True(program.WaitForExit(20000))
        Finally
            EndProgram(program)
        End Try
        Assert.Contains("started " & afb, Log(afb))
        Assert.Equal("start", File.ReadAllText(Path.Combine(root, "AFBPortable_start.exe")))
        Assert.Equal("winXP", File.ReadAllText(Path.Combine(root, "AFBPortable_start_winXP.exe")))
    End Sub
End Class
