Imports AlvoNia

' The WMI look-ups, answered by the System.Management stand-in from a file that holds a USB flash disk (E:),
' a fixed disk (C:) and a CD-ROM drive (D:).
Public Class DriveLookupTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so each test gets its
    ''' own data file and deletes it.
    ''' </summary>
    Private ReadOnly data As String = Path.GetTempFileName()
    ''' <summary>
    ''' E: reaches PHYSICALDRIVE1 through two association lines, disk to partition and partition to
    ''' logical disk, and C: reaches PHYSICALDRIVE0 the same way. D: has no associations, only a
    ''' CD-ROM record.
    ''' </summary>
    Private Shared ReadOnly Drives As String() = {
        "Win32_DiskDrive|DeviceID=\\.\PHYSICALDRIVE0|Caption=ST500 ATA Device|PnPDeviceID=IDE\DISKST500\4&1A2B3C&0&0.0.0",
        "Win32_DiskDrive|DeviceID=\\.\PHYSICALDRIVE1|Caption=Flash USB Device|PnPDeviceID=USBSTOR\DISK&VEN_FLASH&PROD_DISK&REV_1.00\AA0106220710302&0",
        "Win32_DiskPartition|DeviceID=Disk #0, Partition #0",
        "Win32_DiskPartition|DeviceID=Disk #1, Partition #0",
        "Win32_LogicalDisk|DeviceID=C:",
        "Win32_LogicalDisk|DeviceID=E:",
        "Win32_DiskDriveToDiskPartition|Antecedent=Win32_DiskDrive.DeviceID='\\.\PHYSICALDRIVE0'|Dependent=Win32_DiskPartition.DeviceID='Disk #0, Partition #0'",
        "Win32_DiskDriveToDiskPartition|Antecedent=Win32_DiskDrive.DeviceID='\\.\PHYSICALDRIVE1'|Dependent=Win32_DiskPartition.DeviceID='Disk #1, Partition #0'",
        "Win32_LogicalDiskToPartition|Antecedent=Win32_DiskPartition.DeviceID='Disk #0, Partition #0'|Dependent=Win32_LogicalDisk.DeviceID='C:'",
        "Win32_LogicalDiskToPartition|Antecedent=Win32_DiskPartition.DeviceID='Disk #1, Partition #0'|Dependent=Win32_LogicalDisk.DeviceID='E:'",
        "Win32_CDROMDrive|Drive=D:|DeviceID=IDE\CDROMVENDOR_DVD-RW\5&2A3B4C5D&0&1.0.0"}

    ''' <summary>
    ''' WMI_DATA is set before the form exists, and the stub rereads the file on every look-up, so
    ''' every query the form makes sees these lines.
    ''' </summary>
    Private Function Machine(ByVal drives As IEnumerable(Of String)) As Form1
        File.WriteAllLines(data, drives)
        Environment.SetEnvironmentVariable("WMI_DATA", data)
        Return New Form1()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(data)
    End Sub

    <Fact>
    Public Sub GetUSBSerialNumber_GivesTheUsbDisksSerialAndRefusesOtherDisks()
        Dim form As Form1 = Machine(Drives)
        ' The expected serial is the USBSTOR PnPDeviceID text after its last backslash, without
        ' the trailing "&0". The trailing backslash in "E:\" must not stop the match, while the
        ' IDE disk behind C: must throw.
        Assert.Equal("AA0106220710302", form.GetUSBSerialNumber("E:\"))
        Assert.Throws(Of ApplicationException)(Function() form.GetUSBSerialNumber("C:"))
    End Sub

    <Fact>
    Public Sub JudgeUsbDrive_IsTrueForTheUsbDiskAndFalseForTheFixedDisk()
        Dim form As Form1 = Machine(Drives)
        Assert.True(form.judgeUsbDrive("E:\"))
        Assert.False(form.judgeUsbDrive("C:"))
    End Sub

    <Fact>
    Public Sub GetUsbDrive_GivesTheDriveOnlyWhenItIsOnAUsbDisk()
        Dim form As Form1 = Machine(Drives)
        ' A lower-case "e:\" gives "E:", as DeviceID spells it. A non-USB drive gives an empty
        ' string, not an exception.
        Assert.Equal("E:", form.getUsbDrive("e:\"))
        Assert.Equal("", form.getUsbDrive("C:"))
    End Sub

    <Fact>
    Public Sub GetCDRomInfo_GivesTheTailOfTheDriveIDForItsLetterOnly()
        Dim form As Form1 = Machine(Drives)
        ' The look-up takes a bare letter. It gives the CD-ROM DeviceID after its last backslash,
        ' and null for a letter with no CD-ROM record.
        Assert.Equal("5&2A3B4C5D&0&1.0.0", form.getCDRomInfo("D"))
        Assert.Null(form.getCDRomInfo("E"))
    End Sub
End Class
