Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
''' <summary>
''' Runs as an invisible watchdog that keeps a portable backup executable running. Form1_Load hides
''' the window and clears old starter processes. When the program sits inside the backup folder,
''' Load copies the starters to the parent folder, launches the executable and ends itself;
''' otherwise it blocks inside Starter, which polls every three seconds and restarts the executable
''' from a recorded path or a drive scan. The shared keepWatching flag ends that loop, and WndProc
''' and Form1_Closing clear it when Windows ends the session. The WMI helpers classify drives and
''' read device identifiers.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Set in Form1_Load; Button1_Click builds its delete path from it.
    ''' </summary>
    Private foldername As String

    ''' <summary>
    ''' Callers pass -1 for both sizes, which asks Windows to trim this process's working set as far
    ''' as it can; the result is ignored.
    ''' </summary>
    <DllImport("kernel32.dll", _
       SetLastError:=True, _
       CharSet:=CharSet.Ansi, _
       ExactSpelling:=True)> _
Private Shared Function SetProcessWorkingSetSize( _
    ByVal hProcess As IntPtr, _
    ByVal dwMinimumWorkingSetSize As IntPtr, _
    ByVal dwMaximumWorkingSetSize As IntPtr _
) As Integer
    End Function 'SetProcessWorkingSetSize
    ''' <summary>
    ''' Loop condition for Starter; Starter sets it True on entry and only the session-ending branch
    ''' of Form1_Closing sets it False.
    ''' </summary>
    Private keepWatching As Boolean = True

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()


        '여기에 생성자 코드를 추가하십시오.
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

    '******************************************
    '
    '	보호 메소드에 이벤트 훅킹!
    '
    '******************************************
    Private Shared WM_QUERYENDSESSION As Integer = &H11
    Private Shared systemShutdown As Boolean = False
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            If m.Msg = WM_QUERYENDSESSION Then
                ' Set before the base handler runs so that a close arriving during shutdown finds
                ' the flag already raised.
                systemShutdown = True
            End If
            MyBase.WndProc(m)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub form1_FormClosing(ByVal sender As Object, _
                                                        ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cancelling and then disposing destroys the window directly rather than letting the
        ' normal close continue.
        e.Cancel = True
        Me.Dispose()
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If systemShutdown Then
            ' Reset so that only the close tied to one shutdown notice takes this path.
            systemShutdown = False
            Me.NotifyIcon1.Visible = False
            e.Cancel = True
            ' Starter's loop sees this on its next check and returns, letting Form1_Load finish.
            keepWatching = False
            Try
                ' Each process name has its own Try, so a failed kill under the first name still
                ' lets the second name be tried.
                Dim ps As Process() = Process.GetProcessesByName("AFBPortable_start")
                For Each p As Process In ps
                    p.Kill()
                Next
            Catch et As Exception

            End Try
            Try
                Dim ps As Process() = Process.GetProcessesByName("AFBPortable_start_winXP")
                For Each p As Process In ps
                    p.Kill()
                Next
            Catch et As Exception

            End Try

        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Zero opacity, no border and no taskbar entry keep the form out of sight while it
            ' works.
            Me.Opacity = 0
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            Me.ShowInTaskbar = False

            Try
                Dim ps As Process() = Process.GetProcessesByName("afbportable_start_winXP")
                For Each p As Process In ps
                    ' Per-process Try, so one process that refuses to die does not stop the rest
                    ' from being killed.
                    Try
                        p.Kill()
                    Catch eee As Exception
                    End Try
                Next
            Catch eeee As Exception
            End Try
            foldername = My.Application.Info.DirectoryPath
            ' Case-insensitive match on either folder name; for example "D:\AutoFileBackup\x"
            ' upper-cases to contain "AUTOFILEBACKUP" and takes the relocation branch.
            If foldername.ToUpper.IndexOf("AUTOFILEBACKUP") <> -1 Or foldername.ToUpper.IndexOf("자동파일백업") <> -1 Then
                ''이전버전에서 이쪽 폴더에 어플리케이션을 설치한 경우 이를 해결
                Try
                    ' Relative paths resolve against the current working directory, and True
                    ' overwrites an existing copy.
                    System.IO.File.Copy("AFBPortable_start.exe", "../AFBPortable_start.exe", True)
                Catch ee As Exception
                End Try
                Try
                    System.IO.File.Copy("AFBPortable_start_winXP.exe", "../AFBPortable_start_winXP.exe", True)
                Catch ee As Exception
                End Try
                Dim currentProcess As Process = Process.GetCurrentProcess
                System.Diagnostics.Process.Start(foldername & "\AFB-Portable\AFBPortable.exe")
                Try
                    ' A successful Kill ends the process, so the Dispose and Return below run only
                    ' if Kill throws.
                    currentProcess.Kill()
                Catch eee As Exception
                End Try
                Me.Dispose()
                Return

            Else
                Dim binarypath As String = "\AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe"
                Dim binarypath2 As String = "\자동파일백업\AFB-Portable\AFBPortable.exe"
                ' The English folder name is tried first, so the Korean one is used only when the
                ' English path is absent.
                If System.IO.File.Exists(My.Application.Info.DirectoryPath + binarypath) Then
                    System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath + binarypath)
                ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath + binarypath2) Then
                    System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath + binarypath2)
                End If
            End If

            Try
                SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1)
            Catch eee As Exception
            End Try
            ' Blocks here until keepWatching turns False, since Starter runs on the UI thread.
            Starter()
        Catch ee As Exception
        End Try
        Try
            ' Reached after Starter returns or after any earlier step throws, because the outer
            ' Catch falls through to this point.
            Dim ps As Process() = Process.GetProcessesByName("AFBPortable_start")
            For Each p As Process In ps
                p.Kill()
            Next
        Catch eeee As Exception
        End Try
        Me.Dispose()

    End Sub

    Private Sub Starter()
        Dim counterTimer As Integer = 0
        keepWatching = True
        Dim d As System.IO.DriveInfo
        Try
            Do While keepWatching
                ' The loop holds the UI thread, so this call is what lets WndProc and the closing
                ' events run at all.
                Application.DoEvents()
                If System.Diagnostics.Process.GetProcessesByName("AFBPortable").Length = 0 Then
                    ' The marker holds a drive letter. While that drive is ready and still holds
                    ' the executable in either folder, nothing is relaunched and the marker stays.
                    ' Otherwise the marker is deleted, and the next pass falls through to the
                    ' relaunch branch.
                    If System.IO.File.Exists("c:\itsoulsoft\afbportable\exitnormal") Then
                        Dim driveletter As String = System.IO.File.ReadAllText("c:\itsoulsoft\afbportable\exitnormal").Trim
                        d = New System.IO.DriveInfo(driveletter)
                        If d.IsReady Then
                            If System.IO.File.Exists(d.Name + "자동파일백업\AFB-Portable\AFBPortable.exe") Or _
                             System.IO.File.Exists(d.Name + "AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe") Then
                            Else
                                Try
                                    System.IO.File.Delete("c:\itsoulsoft\afbportable\exitnormal")
                                Catch eee As Exception
                                End Try
                            End If
                        Else
                            Try
                                System.IO.File.Delete("c:\itsoulsoft\afbportable\exitnormal")
                            Catch eee As Exception
                            End Try
                        End If
                    Else
                        Try
                            If System.IO.File.Exists("C:\ITSOULSOFT\AFBPORTABLE\portabledir.lst") Then
                                ' The file's text is used as the full path without trimming; if
                                ' that file exists it is started and the drive scan is skipped via
                                ' nextr.
                                Dim portablepath As String = System.IO.File.ReadAllText("C:\ITSOULSOFT\AFBPORTABLE\portabledir.lst")
                                If System.IO.File.Exists(portablepath) Then
                                    System.Diagnostics.Process.Start(portablepath)
                                    GoTo nextr

                                End If

                                ' Scanned only when no recorded path exists; the outer variable d
                                ' is reused as the loop variable.
                                Dim ds As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives
                                For Each d In ds
                                    Try
                                        If d.DriveType = IO.DriveType.Fixed Or d.DriveType = IO.DriveType.Removable Then

                                            ' The DLL's presence, not the executable's, picks the
                                            ' drive; the Korean folder is checked before the
                                            ' English one, and Exit For means at most one launch
                                            ' per pass.
                                            If System.IO.File.Exists(d.Name + "자동파일백업\AFB-Portable\SelviRexAuthPortable.dll") Then
                                                System.Diagnostics.Process.Start(d.Name + "자동파일백업\AFB-Portable\AFBPortable.exe")
                                                Exit For
                                            Else
                                                If System.IO.File.Exists(d.Name + "AUTOFILEBACKUP\AFB-Portable\SelviRexAuthPortable.dll") Then
                                                    System.Diagnostics.Process.Start(d.Name + "AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe")
                                                    Exit For
                                                End If


                                            End If
                                        End If
                                    Catch e As Exception

                                    End Try
                                Next

                            End If


                        Catch e As Exception


                        End Try

                    End If

                End If
nextr:
                System.Threading.Thread.Sleep(3000)
                Try
                    ' Trace: counterTimer goes 0, 1, 2, 3 over three passes; the fourth pass trims
                    ' and resets to 0, then the increment makes it 1, so the first trim comes
                    ' after four sleeps and later trims come every three.
                    If counterTimer = 3 Then
                        Try
                            SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1)
                        Catch eee As Exception
                        End Try
                        counterTimer = 0
                    End If

                Catch eee As Exception
                End Try
                counterTimer += 1
            Loop

        Catch eee As Exception
        End Try
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Follows the WMI chain logical disk, partition, physical drive, then matches that drive among
    ''' all Win32_DiskDrive instances. It returns True when the drive's PnPDeviceID starts with
    ''' USBSTOR. A letter like "E:\" is trimmed to "E:" for the query key, and a disk with no
    ''' partitions yields False.
    ''' </summary>
    Public Function judgeUsbDrive(ByVal driveletter As String) As Boolean
        'USB인지 아닌지 확인하기

        Dim logicalDiskMO As New System.Management.ManagementObject("Win32_LogicalDisk.DeviceID='" & driveletter.TrimEnd("\"c) & "'")
        For Each partMO As System.Management.ManagementObject In logicalDiskMO.GetRelated("Win32_DiskPartition")
            For Each driveMO As System.Management.ManagementObject In partMO.GetRelated("Win32_DiskDrive")
                Dim deviceMan As New System.Management.ManagementClass("Win32_DiskDrive")
                For Each device As System.Management.ManagementObject In deviceMan.GetInstances
                    If device("DeviceID").ToString = driveMO("DeviceID").ToString Then
                        Dim PNPDeviceId As String = device("PnPDeviceID").ToString
                        If PNPDeviceId.StartsWith("USBSTOR") Then
                            Return True
                        End If
                    End If
                Next
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Walks the opposite way, from every physical drive down to its logical disks. A match needs
    ''' the same DeviceID as the trimmed drvname and a caption containing "USB ". On a match it
    ''' returns True converted to String; otherwise, or if the whole query fails, it returns an
    ''' empty string.
    ''' </summary>
    Public Function getUsbDrive(ByVal drvname As String) As String
        Try
            Dim manager As New System.Management.ManagementClass("Win32_DiskDrive")

            Dim disks As System.Management.ManagementObjectCollection = manager.GetInstances()
            For Each d As Object In disks
                Try
                    For Each dpart As Object In d.getrelated("Win32_DiskPartition")
                        For Each ldrv As Object In dpart.getrelated("Win32_LogicalDisk")
                            ' Failures for one drive are caught per drive, so the scan continues
                            ' with the next.
                            If ldrv("DeviceID") = drvname.TrimEnd("\"c) And d("caption").toupper.indexof("USB ") <> -1 Then
                                Return True
                            End If
                        Next
                    Next

                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        Return ""
    End Function
    ''' <summary>
    ''' Compares only the first letter of each CD-ROM's Drive value, upper-cased, so the caller must
    ''' pass a single upper-case letter, such as "D" for a Drive of "d:".
    ''' </summary>
    Public Function getCDRomInfo(ByVal driveletter As String) As String
        Dim searcher As New System.Management.ManagementObjectSearcher("Select * from Win32_CDROMDrive")
        Try
            For Each cdRom As System.Management.ManagementObject In searcher.Get()
                Try
                    If cdRom("Drive").substring(0, 1).toupper = driveletter Then
                        ' Returns the part of DeviceID after its last backslash.
                        Return (cdRom("DeviceID").substring(cdRom("DeviceID").lastindexof("\") + 1))
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Uses the same WMI chain as judgeUsbDrive but throws ApplicationException for a non-USB
    ''' drive. It returns an empty string when no drive matches, and the last match when several do.
    ''' </summary>
    Public Function GetUSBSerialNumber(ByVal DriveLetter As String) As String
        Dim returnValue As String = ""
        Dim stTmpKeyString() As String

        Dim logicalDiskMO As New System.Management.ManagementObject("Win32_LogicalDisk.DeviceID='" & DriveLetter.TrimEnd("\"c) & "'")
        For Each partMO As System.Management.ManagementObject In logicalDiskMO.GetRelated("Win32_DiskPartition")
            For Each driveMO As System.Management.ManagementObject In partMO.GetRelated("Win32_DiskDrive")
                Dim deviceMan As New System.Management.ManagementClass("Win32_DiskDrive")
                For Each device As System.Management.ManagementObject In deviceMan.GetInstances
                    If device("DeviceID").ToString = driveMO("DeviceID").ToString Then
                        Dim PNPDeviceId As String = device("PnPDeviceID").ToString
                        If Not PNPDeviceId.StartsWith("USBSTOR") Then
                            Throw New ApplicationException(DriveLetter & " doesn't appear to be USB Device")
                        End If
                        ' Example: "USBSTOR\DISK&VEN_X&PROD_Y\ABC123&0" splits on backslash and
                        ' ampersand, so the second-to-last piece is "ABC123".
                        stTmpKeyString = (PNPDeviceId.Split("\&".ToCharArray))
                        returnValue = stTmpKeyString(stTmpKeyString.Length - 2) 'Serial Number
                    End If
                Next
            Next
        Next
        Return returnValue 'Serial Number
    End Function

    ''' <summary>
    ''' Deletes the starter executable from the application folder, shows the error text if that
    ''' fails, and then disposes the form either way.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            System.IO.File.Delete(foldername & "\AFBPortableStarter.exe")
        Catch ee As Exception
            MsgBox(ee.Message)
        End Try
        Me.Dispose()
    End Sub

End Class
