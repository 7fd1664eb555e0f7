Imports System.IO

' Helpers: folders of a test's own, the built program and its stand-ins put in them, and processes run under Mono.
Module Run
    Public ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory

    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "afbtest-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ' The stand-in AFB at root/AUTOFILEBACKUP/AFB-Portable/AFBPortable.exe; returns its path.
    Function PutAfb(root As String) As String
        Dim afb As String = Path.Combine(root, "AUTOFILEBACKUP", "AFB-Portable", "AFBPortable.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(afb))
        File.Copy(Path.Combine(Built, "AFBPortable.exe"), afb)
        Return afb
    End Function

    ' What the stand-in AFB at this path has logged, with its backslashes read as folders.
    Function Log(afb As String) As String
        Dim file As String = Path.Combine(Path.GetDirectoryName(afb), "AFBPortable.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file).Replace("\", "/"), "")
    End Function

    ' A file at a drive C: path, in the working folder that stands in for C:. Mono reads the path as folders below it,
    ' while File.Exists and File.Delete take it as one file of that literal name, which mv makes.
    Sub WriteOnC(folder As String, drivePath As String, text As String)
        File.WriteAllText(Path.Combine(folder, "new"), text)
        Process.Start("mv", $"{folder}/new ""{folder}/{drivePath}""").WaitForExit()
        Dim below As String = Path.Combine(folder, drivePath.Replace("\", "/"))
        Directory.CreateDirectory(Path.GetDirectoryName(below))
        File.WriteAllText(below, text)
    End Sub

    ' Copies the built program into programFolder and starts it as the README does, in workingFolder.
    Function StartProgram(programFolder As String, workingFolder As String) As Process
        For Each f As String In Directory.GetFiles(Built)
            File.Copy(f, Path.Combine(programFolder, Path.GetFileName(f)), True)
        Next
        Dim info As New ProcessStartInfo("mono", Path.Combine(programFolder, "AFBPortableStarter.exe")) With {
            .WorkingDirectory = workingFolder, .UseShellExecute = False, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ' Ends the program if it still runs, and returns what it printed to standard error.
    Function EndProgram(program As Process) As String
        If Not program.HasExited Then program.Kill()
        Return program.StandardError.ReadToEnd()
    End Function

    ' A native process with this name: a copy of sleep, run for 60 s.
    Function Sleeper(name As String) As Process
        Dim copy As String = Path.Combine(NewFolder(), name)
        File.Copy("/bin/sleep", copy)
        Return Process.Start(copy, "60")
    End Function

    Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition() OrElse Date.Now > until
            Threading.Thread.Sleep(200)
        Loop
        Return condition()
    End Function
End Module
