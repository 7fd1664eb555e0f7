Imports System.IO

' Job 4: the watch loop, with the program's working folder standing in for drive C: and "/" for the USB drive.
Public Class WatchTests
    ''' <summary>
    ''' The marker is spelled in lower case and portabledir.lst in upper case. WriteOnC makes each
    ''' one a file named by the whole literal path.
    ''' </summary>
    Const Marker As String = "c:\itsoulsoft\afbportable\exitnormal"
    Const PortableDir As String = "C:\ITSOULSOFT\AFBPORTABLE\portabledir.lst"

    ' Whether the marker's literal file is there; a path that holds backslashes would be mapped.
    Private Shared Function HasMarker(drive As String) As Boolean
        ' Directory.GetFiles gives full paths, and the literal file's name ends with the marker
        ' string.
        Return Directory.GetFiles(drive).Any(Function(f) f.EndsWith(Marker))
    End Function

    <Fact>
    Public Sub StartsThePortableDirPathAgainAndElseSearchesTheDrives()
        Dim drive As String = NewFolder()
        Dim listed As String = PutAfb(NewFolder())
        ' portabledir.lst holds the path of the listed AFB.
        WriteOnC(drive, PortableDir, listed)
        Dim program As Process = StartProgram(NewFolder(), drive)
        Try
            ' Each start adds one line ending in LF, so two starts split into three pieces, the
            ' last empty; more than two pieces means the AFB was started again.
            Assert.True(WaitFor(Function() Log(listed).Split(CChar(vbLf)).Length > 2, 20))
            ' With the listed AFB gone, the program has to find one on a drive, here the copy
            ' below "/".
            File.Delete(listed)
            Dim found As String = PutAfb("/")
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(found), "SelviRexAuthPortable.dll"), "")
            Assert.True(WaitFor(Function() Log(found).Contains("started " & found), 10))
        Finally
            EndProgram(program)
            If Directory.Exists("/AUTOFILEBACKUP") Then Directory.Delete("/AUTOFILEBACKUP", True)
        End Try
    End Sub

    <Fact>
    Public Sub KeepsTheMarkerWhileItsDriveHoldsAfbAndElseDeletesIt()
        Dim drive As String = NewFolder()
        Dim listed As String = PutAfb(NewFolder())
        WriteOnC(drive, PortableDir, listed)
        ' The marker names "/" as its drive, where onDrive sits.
        WriteOnC(drive, Marker, "/" & vbCrLf)
        Dim onDrive As String = PutAfb("/")
        Dim program As Process = StartProgram(NewFolder(), drive)
        Try
            ' After 8 s of watching, the marker must still be there and neither AFB started, since
            ' "/" still holds the AFB.
            Threading.Thread.Sleep(8000)
            Assert.True(HasMarker(drive))
            Assert.Equal("", Log(listed) & Log(onDrive))
            ' Once "/" no longer holds the AFB, the listed AFB is expected to start and the marker
            ' to be deleted.
            Directory.Delete("/AUTOFILEBACKUP", True)
            Assert.True(WaitFor(Function() Log(listed).Contains("started " & listed), 10))
            Assert.False(HasMarker(drive))
        Finally
            EndProgram(program)
            If Directory.Exists("/AUTOFILEBACKUP") Then Directory.Delete("/AUTOFILEBACKUP", True)
        End Try
    End Sub
End Class
