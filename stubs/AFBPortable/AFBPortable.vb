' Stand-in for AFBPortable.exe, the backup program that AFB Automatic Starter launches:
' it appends "started <its own full path>" to AFBPortable.log beside itself and ends.
Module AFBPortable
    Sub Main()
        Dim self As String = Reflection.Assembly.GetExecutingAssembly().Location
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetDirectoryName(self), "AFBPortable.log"), "started " & self & vbLf)
    End Sub
End Module
