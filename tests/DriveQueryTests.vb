Imports System.IO

' Job 7: Form1's drive queries, on a device table of the test's own with a USB disk (E:), a fixed disk (C:) and a CD-ROM drive (D:).
Public Class DriveQueryTests
    ''' <summary>
    ''' Drive, partition and logical disk are chained through Related fields, so E: leads to a
    ''' USBSTOR drive; the expected serial 4C530001 is the last backslash-separated part of its
    ''' PnPDeviceID, 4C530001&amp;0, up to the ampersand.
    ''' </summary>
    Private Shared ReadOnly UsbDisk As String() = {
        "Win32_DiskDrive	DeviceID=\\.\PHYSICALDRIVE1	PnPDeviceID=USBSTOR\DISK&VEN_SANDISK&PROD_CRUZER&REV_1.26\4C530001&0	Caption=SanDisk Cruzer USB Device",
        "Win32_DiskPartition	DeviceID=Disk #1, Partition #0	Related=Win32_DiskDrive.DeviceID='\\.\PHYSICALDRIVE1'",
        "Win32_LogicalDisk	DeviceID=E:	Related=Win32_DiskPartition.DeviceID='Disk #1, Partition #0'"}
    ''' <summary>
    ''' C: is chained the same way but to an IDE drive; the CD-ROM has no Related field and gives
    ''' its letter only through Drive.
    ''' </summary>
    Private Shared ReadOnly OtherDevices As String() = {
        "Win32_DiskDrive	DeviceID=\\.\PHYSICALDRIVE0	PnPDeviceID=IDE\DISKWDC_WD10EZEX\5&1A2B3C&0&0.0.0	Caption=WDC WD10EZEX ATA Device",
        "Win32_DiskPartition	DeviceID=Disk #0, Partition #0	Related=Win32_DiskDrive.DeviceID='\\.\PHYSICALDRIVE0'",
        "Win32_LogicalDisk	DeviceID=C:	Related=Win32_DiskPartition.DeviceID='Disk #0, Partition #0'",
        "Win32_CDROMDrive	DeviceID=IDE\CDROMHL-DT-ST\5&2D0F3E&0&1.0.0	Drive=D:"}

    ''' <summary>
    ''' WMI_TABLE must still name this file when the form queries, since the stub reads the table
    ''' again on each lookup.
    ''' </summary>
    Private Shared Function FormOnTable(ParamArray lines As String()) As Form1
        Dim table As String = Path.Combine(NewFolder(), "wmi.tsv")
        File.WriteAllLines(table, lines)
        Environment.SetEnvironmentVariable("WMI_TABLE", table)
        Return New Form1
    End Function

    <Fact>
    Public Sub UsbDriveIsJudgedAndGivesItsSerialNumberAndAFixedDriveDoesNot()
        Dim form As Form1 = FormOnTable(UsbDisk.Concat(OtherDevices).ToArray())
        ' The drive is accepted with a trailing backslash ("E:\") and without one ("C:").
        Assert.True(form.judgeUsbDrive("E:\"))
        Assert.False(form.judgeUsbDrive("C:"))
        Assert.Equal("4C530001", form.GetUSBSerialNumber("E:\"))
        ' A drive that is not on a USB disk gives no serial number and throws instead.
        Assert.Throws(Of ApplicationException)(Function() form.GetUSBSerialNumber("C:"))
    End Sub

    <Fact>
    Public Sub GetUsbDriveAnswersWhetherAUsbDiskHasADrive()
        Assert.Equal("True", FormOnTable(UsbDisk.Concat(OtherDevices).ToArray()).getUsbDrive("E:"))
        ' The USB answer is the string "True", and with no USB disk in the table it is the empty
        ' string.
        Assert.Equal("", FormOnTable(OtherDevices).getUsbDrive("E:"))
    End Sub

    <Fact>
    Public Sub GetCDRomInfoGivesTheLastPartOfTheDriveDeviceID()
        ' Queried by the bare letter; the expected value is the DeviceID after its last backslash.
        Assert.Equal("5&2D0F3E&0&1.0.0", FormOnTable(OtherDevices).getCDRomInfo("D"))
    End Sub
End Class
