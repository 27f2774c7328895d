Public Class LaunchTests
    ' Runs the built launcher under mono from the folder, as a user would, and waits for it to end by itself.
    Private Shared Sub Launch(ByVal folder As String)
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.*").Where(Function(f) f.EndsWith("AlvoNia.exe") OrElse Path.GetFileName(f).StartsWith("System."))
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Dim start As New ProcessStartInfo("mono", "AlvoNia.exe") With {.WorkingDirectory = folder, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using launcher As Process = Process.Start(start)
            Dim ended As Boolean = launcher.WaitForExit(30000)
            ' The kill comes before the assert, so a hung launcher does not outlive a failed test.
            If Not ended Then launcher.Kill()
            Assert.True(ended, "the launcher did not end by itself")
        End Using
    End Sub

    <Fact>
    Public Sub Launch_StopsTheStartersAndStartsTheClientOnceWithItsFiles()
        Dim folder As String = NewFolder()
        ' The checked copy is lower-case afbsoft.exe, so the launcher's check must match it
        ' without regard to case.
        Install(Path.Combine(folder, "AFB-EnterpriseCS_Client_kr\afbsoft.exe"), Path.Combine(folder, "AFB-EnterpriseCS_Client_kr", "AFBSoft.exe"))
        File.WriteAllText(Path.Combine(folder, "serialkey.txt"), "KEY-1234")
        File.WriteAllText(Path.Combine(folder, "serverip.info"), "127.0.0.1")
        Dim starters As Process() = RunStarters(folder, "AFBSoft_start_winXP", "afbwebdav_start_winXP", "AFBSoft_start", "BlackHole_start")
        Try
            Launch(folder)

            ' Single requires exactly one start, and that start must come from the client folder.
            Assert.Contains("AFB-EnterpriseCS_Client_kr", Assert.Single(Started(folder)))
            Assert.Equal("KEY-1234", File.ReadAllText(Path.Combine(folder, "AFB-EnterpriseCS_Client_kr", "serialkey.txt")))
            Assert.Equal("127.0.0.1", File.ReadAllText(Path.Combine(folder, "AFB-EnterpriseCS_Client_kr", "serverip.info")))
            Assert.All(starters, Sub(starter) Assert.True(starter.WaitForExit(5000)))
        Finally
            Remove(folder, starters)
        End Try
    End Sub

    <Fact>
    Public Sub Launch_StartsOnlyTheFirstInstallInItsOrder()
        Dim folder As String = NewFolder()
        Install(Path.Combine(folder, "AFB-Home\afbsoft.exe"), Path.Combine(folder, "AFB-Home", "AFBSoft.exe"))
        Install(Path.Combine(folder, "AFB-Gov\afbsoft.exe"), Path.Combine(folder, "AFB-Gov", "AFBSoft.exe"))
        Try
            Launch(folder)

            ' Both installs exist, but only AFB-Gov logs a start, so the launcher must check
            ' AFB-Gov before AFB-Home and stop at the first one found.
            Assert.Contains("AFB-Gov", Assert.Single(Started(folder)))
        Finally
            Remove(folder, {})
        End Try
    End Sub
End Class
