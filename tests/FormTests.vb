Imports AlvoNia

Public Class FormTests
    ' Start("Q") looks for Q:\AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe; Mono starts it as /AUTOFILEBACKUP/...
    Private Shared Function StartFromDrive(ByVal ParamArray running As String()) As String()
        Dim folder As String = NewFolder()
        Dim before As String = Environment.CurrentDirectory
        ' The sleep copies named in running stay alive during Start, so a name like "AFBPortable"
        ' makes the portable program look as if it is already running.
        Dim starters As Process() = RunStarters(folder, running)
        ' On Unix the Windows path is not rooted, so Combine makes it a single file name inside
        ' folder. The started copy goes under the filesystem root.
        Install(Path.Combine(folder, "Q:\AUTOFILEBACKUP\AFB-Portable\AFBPortable.exe"), "/AUTOFILEBACKUP/AFB-Portable/AFBPortable.exe")
        Try
            Environment.CurrentDirectory = folder
            Form1.Start("Q")
            Return Started(folder)
        Finally
            Environment.CurrentDirectory = before
            ' /AUTOFILEBACKUP sits outside the temp folder, so it must be deleted separately or it
            ' would outlive the test.
            Directory.Delete("/AUTOFILEBACKUP", True)
            Remove(folder, starters)
        End Try
    End Function

    <Fact>
    Public Sub Start_StartsThePortableProgramOnceFromTheDrive()
        Assert.Contains("AUTOFILEBACKUP", Assert.Single(StartFromDrive()))
    End Sub

    <Fact>
    Public Sub Start_WithNoPortableProgramTriesFourTimesAndReturns()
        ' Nothing is installed here, so the 5 to 8 second window checks that Start keeps retrying
        ' with waits and then returns without throwing. The window bounds only the total time; it
        ' does not count the tries.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Form1.Start("Q")
        Assert.InRange(watch.ElapsedMilliseconds, 5000, 8000)
    End Sub

    <Fact>
    Public Sub Start_StartsNothingWhileThePortableProgramRuns()
        ' Started waits about 5.5 seconds for a log before giving an empty array, so an empty
        ' result means nothing started.
        Assert.Empty(StartFromDrive("AFBPortable"))
    End Sub

    ' Form1 with the answer that Windows' Form gives WM_QUERYENDSESSION and Mono's lacks: the closing events for the
    ' end of the session, one event args for both, then 1 to let the session end or 0 to refuse.
    Private Class SessionForm
        Inherits Form1
        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)
            If m.Msg <> &H11 Then Return
            Dim e As New FormClosingEventArgs(CloseReason.WindowsShutDown, False)
            OnClosing(e)
            OnFormClosing(e)
            m.Result = New IntPtr(If(e.Cancel, 0, 1))
        End Sub
    End Class

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Close_StopsTheStartersOnlyAtTheEndOfTheSessionAndLetsItEnd(ByVal endOfSession As Boolean)
        Dim folder As String = NewFolder()
        Dim starters As Process() = RunStarters(folder, "AFBSoft_start", "NetAutoBackup_start_winXP", "AFBSoft_start_winXP")
        Try
            Dim form As New SessionForm()
            If endOfSession Then
                Dim query As Message = Message.Create(form.Handle, &H11, IntPtr.Zero, IntPtr.Zero)
                ' Sending the message through WindowTarget runs the WndProc override, as a real
                ' session end would.
                form.WindowTarget.OnMessage(query)
                Assert.Equal(1, query.Result.ToInt32())
            Else
                form.Close()
            End If

            Assert.True(form.IsDisposed)
            ' The wait gives stopped starters time to exit before HasExited is read. A plain Close
            ' must leave them running.
            Threading.Thread.Sleep(1000)
            Assert.All(starters, Sub(starter) Assert.Equal(endOfSession, starter.HasExited))
        Finally
            Remove(folder, starters)
        End Try
    End Sub

    <Fact>
    Public Sub Uninstall_DeletesTheStarterFromTheProgramsFolder()
        Dim form As New Form1()
        Dim starter As String = New ApplicationServices.AssemblyInfo(GetType(Form1).Assembly).DirectoryPath & "\AFBPortableStarter.exe"
        File.WriteAllText(starter, "")

        Dim button As Button = form.Controls.OfType(Of Button)().Single()
        ' 0x201 and 0x202 are mouse button down and up, with wParam 1 marking the left button
        ' held. lParam 0x50005 packs y=5 in the high word and x=5 in the low word, a point inside
        ' the button, so the pair counts as a click.
        button.WindowTarget.OnMessage(Message.Create(button.Handle, &H201, New IntPtr(1), New IntPtr(&H50005)))
        button.WindowTarget.OnMessage(Message.Create(button.Handle, &H202, IntPtr.Zero, New IntPtr(&H50005)))

        Assert.False(File.Exists(starter))
        Assert.True(form.IsDisposed)
    End Sub
End Class
