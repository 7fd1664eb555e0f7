Imports System.IO
Imports System.Reflection

' Jobs 5 and 6, in-process: Form1 shown, so that Load runs the watch loop, and a timer inside that loop acting as the user or the system.
Public Class FormTests
    ''' <summary>
    ''' The private flag that Form1's watch loop checks; setting it to False through reflection is
    ''' the only way the test can stop the loop.
    ''' </summary>
    Private Shared ReadOnly keepWatching As FieldInfo = GetType(Form1).GetField("keepWatching", BindingFlags.NonPublic Or BindingFlags.Instance)

    ' Does act once the loop runs; returns whether the loop ended within 20 s, after which it is ended through keepWatching.
    Private Shared Function ShowAndDo(form As Form1, act As Action) As Boolean
        form.ShowInTaskbar = False
        form.FormBorderStyle = FormBorderStyle.None
        Dim ticks As Integer = 0
        ' The timer ticks every 500 ms, so tick 1 runs act after about 0.5 s and tick 40 stops the
        ' loop after about 20 s.
        Dim timer As New Timer With {.Interval = 500}
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   If ticks = 1 Then act()
                                   If ticks = 40 Then keepWatching.SetValue(form, False)
                               End Sub
        timer.Start()
        ' Show does not return until Load's watch loop has ended, so the ticks counted meanwhile
        ' measure how long the loop ran.
        form.Show()
        timer.Dispose()
        ' True only if the loop ended before tick 40 forced it to end.
        Return ticks < 40
    End Function

    <Fact>
    Public Sub UninstallDeletesTheProgramInItsFolder()
        Dim program As String = Path.Combine(Built, "AFBPortableStarter.exe")
        ' The uninstall deletes the built program that other tests copy from Built, so its bytes
        ' are written back in Finally.
        Dim saved As Byte() = File.ReadAllBytes(program)
        Dim form As New Form1
        Try
            ShowAndDo(form, Sub()
                                CType(form.Controls("Button1"), Button).PerformClick()
                                ' Only the deletion is checked, so the loop is stopped at once and
                                ' ShowAndDo's result is ignored.
                                keepWatching.SetValue(form, False)
                            End Sub)
            Assert.False(File.Exists(program))
        Finally
            File.WriteAllBytes(program, saved)
        End Try
    End Sub

    <Fact>
    Public Sub ShutdownHidesTheIconEndsTheLaunchersAndTheWatchLoop()
        Dim launcher As Process = Sleeper("AFBPortable_start")
        Dim form As New Form1
        Dim icon As NotifyIcon = CType(GetType(Form1).GetProperty("NotifyIcon1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), NotifyIcon)
        Dim ended As Boolean = ShowAndDo(form, Sub()
                                                   ' &H11 is WM_QUERYENDSESSION. WndProc is protected,
                                                   ' so it is invoked through reflection.
                                                   Dim queryEndSession As Message = Message.Create(form.Handle, &H11, IntPtr.Zero, IntPtr.Zero)
                                                   GetType(Form1).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {queryEndSession})
                                                   form.Close()
                                               End Sub)
        Assert.True(ended)
        Assert.False(icon.Visible)
        ' The sleeper would run for 60 s, so an exit within 5 s means the program ended it.
        Assert.True(launcher.WaitForExit(5000))
    End Sub
End Class
