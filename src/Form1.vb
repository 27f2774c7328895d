Imports System.IO
Imports System.Management

Public Class Form1

    ''' <summary>
    ''' Holds the application's install directory; Button1_Click builds the path of the file it
    ''' deletes from this value.
    ''' </summary>
    Dim foldername As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Value of the Windows message that asks whether the session may end; WndProc compares each
    ''' incoming message against it.
    ''' </summary>
    Shared WM_QUERYENDSESSION As Integer = &H11
    ''' <summary>
    ''' Shared flag that is set by WndProc when the session-end query arrives and is read and
    ''' cleared by Form1_Closing, so the close handler can tell a shutdown from an ordinary close.
    ''' </summary>
    Shared systemShutdown As Boolean = False
    ''' <summary>
    ''' Watches the raw message stream before normal processing, so the shutdown flag is already set
    ''' by the time the close events for that shutdown are raised.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Try
            If m.Msg = WM_QUERYENDSESSION Then
                systemShutdown = True
            End If

            ' The base handler still runs for every message, including the end-session query, so
            ' Windows gets its usual answer; any exception from it is swallowed.
            MyBase.WndProc(m)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Win32 import used by Starter to trim this process's working set; passing -1 for both sizes
    ''' asks Windows to remove as many pages as it can.
    ''' </summary>
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal hProcess As Integer, ByVal dwMinimumWorkingSetSize As Integer, ByVal dwMaximumWorkingSetSize As Integer) As Integer

    Private Sub form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close that is not a Windows shutdown is marked as cancelled; the form is then
        ' disposed on the next line in every case.
        If e.CloseReason <> CloseReason.WindowsShutDown Then e.Cancel = True
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Acts only when WndProc has recorded a session-end query; otherwise the close request passes
    ''' through unchanged.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If systemShutdown = True Then
            ' The flag is cleared first so a later close is not treated as a shutdown unless a new
            ' query arrives.
            systemShutdown = False
            Me.NotifyIcon1.Visible = False
            e.Cancel = False

            ' Clearing tf makes the While loop in Starter exit on its next check, which then
            ' disposes the form.
            tf = False
            ' Each name gets its own Try, so a failure while killing one group does not stop the
            ' other groups from being killed.
            Try
                Dim processes As Process() = Process.GetProcessesByName("AFBSoft_start")
                Dim process2 As Process
                For Each process2 In processes
                    process2.Kill()
                Next process2
            Catch ex As Exception
            End Try
            Try
                Dim processes As Process() = Process.GetProcessesByName("NetAutoBackup_start_winXP")
                Dim process2 As Process
                For Each process2 In processes
                    process2.Kill()
                Next process2
            Catch ex As Exception
            End Try
            Try
                Dim processes As Process() = Process.GetProcessesByName("AFBSoft_start_winXP")
                Dim process2 As Process
                For Each process2 In processes
                    process2.Kill()
                Next process2
            Catch ex As Exception
            End Try
        End If

    End Sub

    'AFB-Enterprise Starting---------------------------------------------------Next-------------Next
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Zero opacity, no border and the taskbar setting below leave the form invisible while
        ' Load does its work.
        Me.Opacity = 0
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None


        ' Ends any leftover instances of the listed helper names before a program is launched;
        ' each Kill has its own Try, so one process that refuses to die does not stop the loop.
        Try
            Dim processes() As Process = Process.GetProcessesByName("afbsoft_start_winXP")

            Dim proc As Process
            For Each proc In processes
                Try
                    proc.Kill()
                Catch ex4 As Exception
                End Try

            Next proc
        Catch ex5 As Exception
        End Try
        Try
            Dim processes() As Process = Process.GetProcessesByName("netautobackup_start_winXP")

            Dim proc As Process
            For Each proc In processes
                Try
                    proc.Kill()
                Catch ex4 As Exception
                End Try

            Next proc
        Catch ex5 As Exception
        End Try

        Try
            Dim processes() As Process = Process.GetProcessesByName("afbsoft_start_winXP")

            Dim proc As Process
            For Each proc In processes
                Try
                    proc.Kill()
                Catch ex4 As Exception
                End Try

            Next proc
        Catch ex5 As Exception
        End Try

        Try
            Dim processes() As Process = Process.GetProcessesByName("afbwebdav_start_winXP")

            Dim proc As Process
            For Each proc In processes
                Try
                    proc.Kill()
                Catch ex4 As Exception
                End Try

            Next proc
        Catch ex5 As Exception
        End Try
        Me.ShowInTaskbar = False

        ' Checks a fixed list of relative folders in order and starts only the first executable
        ' found. Relative paths resolve against the current working directory, while the copies
        ' below use the application directory.
        Try

            If File.Exists("AFB-Gov\afbsoft.exe") Then
                Process.Start("AFB-Gov\AFBSoft.exe")
            ElseIf File.Exists("AFB-Home\afbsoft.exe") Then

                Process.Start("AFB-Home\AFBSoft.exe")
            ElseIf File.Exists("AFB-Home_kr\afbsoft.exe") Then

                Process.Start("AFB-Home_kr\AFBSoft.exe")
            ElseIf File.Exists("MibetroAS-Backup\afbsoft.exe") Then

                Process.Start("MibetroAS-Backup\AFBSoft.exe")
            ElseIf File.Exists("AFB-Nas\afbsoft.exe") Then

                Process.Start("AFB-Nas\AFBSoft.exe")
            ElseIf File.Exists("NetAutoBackup\netautobackup.exe") Then

                Process.Start("NetAutoBackup\NetAutoBackup.exe")
            ElseIf File.Exists("AFB-EnterpriseCS_Client_kr\afbsoft.exe") Then

                Try
                    ' The two client branches copy serialkey.txt and serverip.info from the
                    ' application folder into the client folder, overwriting older copies, before
                    ' launch. Each copy has its own Try, so a missing source file does not block
                    ' the launch.
                    File.Copy(My.Application.Info.DirectoryPath & "\serialkey.txt", My.Application.Info.DirectoryPath & "\AFB-EnterpriseCS_Client_kr\serialkey.txt", True)
                Catch ex4 As Exception
                End Try
                Try
                    File.Copy(My.Application.Info.DirectoryPath & "\serverip.info", My.Application.Info.DirectoryPath & "\AFB-EnterpriseCS_Client_kr\serverip.info", True)
                Catch ex4 As Exception
                End Try

                Process.Start("AFB-EnterpriseCS_Client_kr\AFBSoft.exe")
            ElseIf File.Exists("AFB-EnterpriseCS_Client\afbsoft.exe") Then

                Try
                    File.Copy(My.Application.Info.DirectoryPath & "\serialkey.txt", My.Application.Info.DirectoryPath & "\AFB-EnterpriseCS_Client\serialkey.txt", True)
                Catch ex4 As Exception
                End Try
                Try
                    File.Copy(My.Application.Info.DirectoryPath & "\serverip.info", My.Application.Info.DirectoryPath & "\AFB-EnterpriseCS_Client\serverip.info", True)
                Catch ex4 As Exception
                End Try

                Process.Start("AFB-EnterpriseCS_Client\AFBSoft.exe")
            ElseIf File.Exists("AFB-EnterpriseCS_Server_kr\afbsoftAdmin.exe") Then

                Process.Start("AFB-EnterpriseCS_Server_kr\AFBSoftAdmin.exe")
            ElseIf File.Exists("AFB-EnterpriseCS_Server\afbsoftAdmin.exe") Then

                Process.Start("AFB-EnterpriseCS_Server\AFBSoftAdmin.exe")
            ElseIf File.Exists("BlackHole\BlackHole.exe") Then

                Process.Start("BlackHole\BlackHole.exe")
            ElseIf File.Exists("AFB-SkyDrive\afbsoft.exe") Then
                Process.Start("AFB-SkyDrive\AFBSoft.exe")
            ElseIf File.Exists("AFB-Gladinet\afbsoft.exe") Then
                Process.Start("AFB-Gladinet\AFBSoft.exe")


            ElseIf File.Exists("AFB-iDisk\afbsoft.exe") Then
                Process.Start("AFB-iDisk\AFBSoft.exe")
            ElseIf File.Exists("AFB-Webdav\afbwebdav.exe") Then
                Process.Start("AFB-Webdav\AFBWebdav.exe")
            End If
        Catch ex As Exception

        End Try


        ' After the launch, processes with these names are killed; unlike the earlier loops, one
        ' failed Kill here ends the loop for that name.
        Try
            Dim processes1() As Process = Process.GetProcessesByName("AFBSoft_start")
            Dim process1 As Process
            For Each process1 In processes1
                process1.Kill()
            Next process1
        Catch ex5 As Exception
        End Try

        Try
            Dim processes1() As Process = Process.GetProcessesByName("NetAutoBackup_start")
            Dim process1 As Process
            For Each process1 In processes1
                process1.Kill()
            Next process1
        Catch ex As Exception
        End Try

        Try
            Dim processes1() As Process = Process.GetProcessesByName("BlackHole_start")
            Dim process1 As Process
            For Each process1 In processes1
                process1.Kill()
            Next process1
        Catch ex As Exception
        End Try

        ' Disposing at the end of Load closes the form, so a normal start runs once and then
        ' exits.
        Me.Dispose()

    End Sub


    ''' <summary>
    ''' Gives the portable program on the given drive letter up to four chances, 1300 ms apart, to
    ''' start. If the program is already running, no launch happens and the loop only waits; the
    ''' worst case is 4 × 1300 = 5200 ms.
    ''' </summary>
    Shared Sub Start(ByVal driveletter As String)

        Dim i As Integer = 0
        Try
            While i < 4
                ' Lets pending window messages run, because this loop blocks the calling thread
                ' with Sleep.
                Application.DoEvents()
                If Process.GetProcessesByName("AFBPortable").Length = 0 Then

                    ' The localized folder name is tried before the ASCII one; Exit While stops
                    ' retrying as soon as either path is launched.
                    If File.Exists(driveletter & ":\자동파일백업\AFB-Portable\AFBPortable.exe") Then

                        Process.Start(driveletter & ":\자동파일백업\AFB-Portable\AFBPortable.exe")
                        Exit While
                    ElseIf File.Exists(driveletter & ":\AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe") Then

                        Process.Start(driveletter & ":\AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe")
                        Exit While
                    End If
                End If
                System.Threading.Thread.Sleep(1300)
                i += 1
            End While
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loop switch for Starter; Form1_Closing sets it to False during a shutdown.
    ''' </summary>
    Dim tf As Boolean = True
    ''' <summary>
    ''' Runs a watchdog loop every three seconds until tf is cleared, relaunching the portable
    ''' program whenever no process with its name is running.
    ''' </summary>
    Private Sub Starter()
        ' Counts loop passes for the memory trim. Starting at 0, the trim first fires on the
        ' fourth pass (about 12 s) and then on every third pass (about 9 s) after that.
        Dim inttest As Integer = 0
        tf = True

        Try


            While tf
                Application.DoEvents()
                If Process.GetProcessesByName("AFBPortable").Length = 0 Then
                    Dim mr As System.IO.DriveInfo
                    ' While this marker file exists, nothing is launched. Its drive name is
                    ' checked instead, and the marker is deleted once the drive is not ready or
                    ' holds neither executable, so a later pass can launch again.
                    If File.Exists("c:\SelviRexSoft\AFBPortable\exitnormal") Then
                        Dim drvname As String = File.ReadAllText("c:\itsoulsoft\afbportable\exitnormal").Trim
                        Dim midalatedriver As New System.IO.DriveInfo(drvname)
                        If midalatedriver.IsReady Then

                            ' The marker is kept only while the named drive is ready and still
                            ' holds the executable under one of the two folder names.
                            If Not File.Exists(midalatedriver.Name & "자동파일백업\AFB-Portable\AFBPortable.exe") And Not File.Exists(midalatedriver.Name & "AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe") Then
                                Try
                                    File.Delete("c:\itsoulsoft\afbportable\exitnormal")
                                Catch ex As Exception
                                End Try
                            End If
                        Else

                            Try
                                File.Delete("c:\itsoulsoft\afbportable\exitnormal")
                            Catch ex As Exception
                            End Try
                        End If
                    Else
                        Try


                            ' The list file holds a full executable path that is started directly
                            ' when it exists. Otherwise every fixed or removable drive is scanned,
                            ' and the first one with the auth DLL in either folder gets its
                            ' executable started.
                            If File.Exists("C:\ITSOULSOFT\AFBPORTABLE\portabledir.lst") Then
                                Dim portabledir As Object
                                portabledir = File.ReadAllText("C:\ITSOULSOFT\AFBPORTABLE\portabledir.lst")

                                If File.Exists(portabledir) Then

                                    Process.Start(portabledir)
                                Else
                                    For Each mr In DriveInfo.GetDrives
                                        ' Each drive is checked inside its own Try, so a drive
                                        ' that throws, such as an empty card reader, does not stop
                                        ' the scan.
                                        Try


                                            If mr.DriveType = System.IO.DriveType.Fixed Or mr.DriveType = System.IO.DriveType.Removable Then

                                                If File.Exists(mr.Name & "자동파일백업\AFB-Portable\SelviRexAuthPortable.dll") Then
                                                    Process.Start(mr.Name & "자동파일백업\AFB-Portable\AFBPortable.exe")
                                                    Exit For
                                                ElseIf File.Exists(mr.Name & "AUTOFILEBACKUP\AFB-Portable\SelviRexAuthPortable.dll") Then
                                                    Process.Start(mr.Name & "AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe")
                                                    Exit For
                                                End If
                                            End If

                                        Catch ex As Exception

                                        End Try


                                    Next
                                End If

                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If


                ' The three-second pause sets the polling rate and keeps the loop from spinning.
                System.Threading.Thread.Sleep(3000)
                Try


                    If inttest = 3 Then
                        Try
                            ' The process handle is converted to Integer to fit the declared
                            ' signature; any failure is ignored and the counter is still reset.
                            SetProcessWorkingSetSize(CInt(Process.GetCurrentProcess.Handle), -1, -1)
                        Catch ex As Exception
                        End Try
                        inttest = 0
                    End If
                Catch ex As Exception

                End Try
                inttest += 1
            End While
        Catch ex As Exception

        End Try
        ' Reached when tf turns False or an unexpected exception leaves the loop; in either case
        ' the form is disposed.
        Me.Dispose()

    End Sub

    ''' <summary>
    ''' Walks WMI associations from the logical disk to its partitions and then to their disk
    ''' drives. It then looks up each drive among all Win32_DiskDrive instances to read its
    ''' PnPDeviceID, and returns True on the first match that starts with USBSTOR. A value such as
    ''' "E:\" is trimmed to "E:" for the query, and WMI errors are not caught here.
    ''' </summary>
    Public Function judgeUsbDrive(ByVal driveletter As String) As Boolean
        Dim psdrv As String = ""

        ' Logical Disk to Partittion
        Dim oLogicalTOPartition As ManagementObject = New ManagementObject("Win32_LogicalDisk.DeviceID='" & driveletter.TrimEnd("\"c) & "'")

        Dim oMo1 As ManagementObject
        Dim oMo2 As ManagementObject

        For Each oMo1 In oLogicalTOPartition.GetRelated("Win32_DiskPartition")

            For Each oMo2 In oMo1.GetRelated("Win32_DiskDrive")

                '             DiskDrive to PhysicalDisk
                Dim oPhysDisk As New ManagementClass("Win32_DiskDrive")
                Dim oPhysMo As ManagementObject
                For Each oPhysMo In oPhysDisk.GetInstances()
                    If oPhysMo("DeviceID").ToString() = oMo2("DeviceID").ToString() Then
                        Dim pnpdeviceid As Object = oPhysMo("PnPDeviceID").ToString()
                        If pnpdeviceid.StartsWith("USBSTOR") Then
                            Return True
                        End If
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Searches in the opposite direction to judgeUsbDrive: it goes from every physical disk to its
    ''' partitions and then to their logical disks. It matches the logical disk ID against the
    ''' trimmed, uppercased name and requires "USB " in the disk caption. For example, "e:\" becomes
    ''' "E:", which is returned on a match; the result is an empty string when nothing matches or
    ''' WMI fails.
    ''' </summary>
    Public Function getUsbDrive(ByVal drvname As String) As String

        Try

            Dim oPhysicalDisk As ManagementClass = New ManagementClass("Win32_DiskDrive")
            Dim oPhysicalDisks As ManagementObjectCollection = oPhysicalDisk.GetInstances()
            For Each oPhysicalDiskItem As Object In oPhysicalDisks
                ' The per-disk Try lets one disk that fails to enumerate be skipped while the
                ' search goes on.
                Try
                    For Each oPartitionItem As Object In oPhysicalDiskItem.getrelated("Win32_DiskPartition")
                        For Each oLogicalDiskItem As Object In oPartitionItem.getrelated("Win32_LogicalDisk")
                            If oLogicalDiskItem("DeviceID") = drvname.TrimEnd("\"c).ToUpper And oPhysicalDiskItem("caption").toupper.indexof("USB ") <> -1 Then
                                Return oLogicalDiskItem("DeviceID")
                            End If
                        Next oLogicalDiskItem
                    Next oPartitionItem
                Catch ex As Exception

                End Try
            Next oPhysicalDiskItem
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Compares the first letter of each optical drive's Drive property, uppercased, with the
    ''' argument as passed, so callers must pass a single uppercase letter such as "D". On a match
    ''' it returns the part of DeviceID after its last backslash. With no match, the function
    ''' returns Nothing.
    ''' </summary>
    Public Function getCDRomInfo(ByVal driveletter As String) As String
        Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("Select * from Win32_CDROMDrive")
        Try
            For Each oReturn As ManagementObject In searcher.Get()
                Try


                    If oReturn("Drive").substring(0, 1).ToUpper = driveletter Then
                        Return oReturn("DeviceID").substring(oReturn("DeviceID").lastindexof("\") + 1)

                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Uses the same logical-disk-to-drive walk as judgeUsbDrive. It throws ApplicationException
    ''' for a non-USB drive and returns an empty string when no drive matches.
    ''' </summary>
    Public Function GetUSBSerialNumber(ByVal DriveLetter As String) As String
        GetUSBSerialNumber = ""

        Dim oLogicalTOPartition As ManagementObject = New ManagementObject("Win32_LogicalDisk.DeviceID='" & DriveLetter.TrimEnd("\"c) & "'")

        For Each oMgmtObjItem1 As ManagementObject In oLogicalTOPartition.GetRelated("Win32_DiskPartition")

            For Each oMgmtObjItem2 As ManagementObject In oMgmtObjItem1.GetRelated("Win32_DiskDrive")

                '             DiskDrive to PhysicalDisk
                Dim oPhysDisk As New ManagementClass("Win32_DiskDrive")
                Dim oPhysMo As ManagementObject
                For Each oPhysMo In oPhysDisk.GetInstances()
                    If oPhysMo("DeviceID").ToString() = oMgmtObjItem2("DeviceID").ToString() Then
                        Dim pnpdeviceid As Object = oPhysMo("PnPDeviceID").ToString()
                        If Not pnpdeviceid.StartsWith("USBSTOR") Then
                            Throw New System.ApplicationException(DriveLetter & " doesn't appear to be USB Device")
                        End If
                        ' Splits the PnP ID on both backslash and ampersand and keeps the
                        ' second-to-last piece. For example,
                        ' "USBSTOR\DISK&VEN_A&PROD_B&REV_1\AA0106220710302&0" gives
                        ' "AA0106220710302", because the trailing "&0" is the last piece.
                        Dim PNPSettings As String() = pnpdeviceid.Split("\&".ToCharArray())
                        GetUSBSerialNumber = PNPSettings(PNPSettings.Length - 2)
                    End If
                Next
            Next
        Next

        '        USB\VID_090C&PID_1000\AA0106220710302

        '        USB\VID_090C&PID_1000\AA0106220710302&0
    End Function

    ''' <summary>
    ''' Deletes the starter executable from the install folder, ignoring any error such as the file
    ''' being missing or in use, and then closes the form.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            File.Delete(foldername & "\AFBPortableStarter.exe")
        Catch ex As Exception
        End Try
        Me.Dispose()
    End Sub
End Class
