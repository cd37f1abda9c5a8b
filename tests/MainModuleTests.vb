' Each test runs InitializeSnipInstall.exe under mono as the installer does, with PROGRAMDATA
' or WINDIR pointed at a fresh temporary folder, and reads the Snip.INI it leaves.
Public Class MainModuleTests
    Implements IDisposable

    ''' <summary>
    ''' The program is expected to record the folder it runs from, so the first test compares
    ''' SnipRoot with this directory.
    ''' </summary>
    Private Shared ReadOnly ExePath As String = Path.Combine(AppContext.BaseDirectory, "InitializeSnipInstall.exe")
    ''' <summary>
    ''' Each test gets its own empty temporary folder, which Dispose deletes recursively with
    ''' everything the program wrote.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("snip-").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ' Runs the program with PROGRAMDATA set to programData, or unset and WINDIR set to winDir.
    Private Shared Sub RunInstall(programData As String, winDir As String, ParamArray args As String())
        Dim info As New ProcessStartInfo("mono") With {.UseShellExecute = False}
        info.ArgumentList.Add(ExePath)
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        info.Environment("MONO_IOMAP") = "all"
        ' Both variables are cleared before either is set, so values from the test runner's
        ' environment cannot choose the target folder.
        info.Environment.Remove("PROGRAMDATA")
        info.Environment.Remove("WINDIR")
        If programData IsNot Nothing Then info.Environment("PROGRAMDATA") = programData
        If winDir IsNot Nothing Then info.Environment("WINDIR") = winDir
        Using p = Process.Start(info)
            ' A program that hangs fails the test after 60 seconds, and any nonzero exit code also
            ' fails it.
            Assert.True(p.WaitForExit(60000), "InitializeSnipInstall did not finish")
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub NewInstallWritesLicenceAndPathsUnderProgramData()
        RunInstall(Folder, Nothing, "Ann Smith", "Acme Ltd", "K-123")

        Dim lines = File.ReadAllLines(Path.Combine(Folder, "PELNELIN", "Snip38", "Snip.INI"))
        Dim at = Array.IndexOf(lines, "[License Info]")
        Assert.True(at >= 0)
        ' The three licence lines must directly follow the section header, in the order Name,
        ' Company, Key.
        Assert.Equal({"Name=Ann Smith", "Company=Acme Ltd", "Key=K-123"}, lines.Skip(at + 1).Take(3))
        Assert.Contains("SnipRoot=" & Path.GetDirectoryName(ExePath), lines)
    End Sub

    <Fact>
    Public Sub WithoutProgramDataTheIniGoesToWinDir()
        RunInstall(Nothing, Folder, "Ann Smith", "Acme Ltd", "K-123")

        Assert.Contains("Key=K-123", File.ReadAllLines(Path.Combine(Folder, "Snip.INI")))
        ' Under WINDIR the INI sits directly in the folder, with no PELNELIN subfolder created.
        Assert.False(Directory.Exists(Path.Combine(Folder, "PELNELIN")))
    End Sub

    <Fact>
    Public Sub ExistingIniIsKeptForSameNameAndKeyOrDemoElseRewritten()
        Dim ini = Path.Combine(Folder, "PELNELIN", "Snip38", "Snip.INI")
        RunInstall(Folder, Nothing, "Ann Smith", "Acme Ltd", "K-123")
        ' This marker line shows whether a later run leaves the file alone or rewrites it.
        File.AppendAllText(ini, "; kept" & vbCrLf)
        Dim before = File.ReadAllText(ini)

        ' A different company with the same name and key still leaves the file byte-for-byte
        ' unchanged.
        RunInstall(Folder, Nothing, "Ann Smith", "Other Ltd", "K-123")
        Assert.Equal(before, File.ReadAllText(ini))

        RunInstall(Folder, Nothing, "SNIP Demo", "Demo Co", "DEMO")
        Assert.Equal(before, File.ReadAllText(ini))

        ' A changed key makes the program replace the file, dropping the marker and the old key.
        RunInstall(Folder, Nothing, "Ann Smith", "Acme Ltd", "K-999")
        Dim after = File.ReadAllText(ini)
        Assert.DoesNotContain("; kept", after)
        Assert.DoesNotContain("Key=K-123", after)
        Assert.Contains("Key=K-999", after)
        ' After the rewrite the header appears exactly once, so the new licence replaces the old
        ' one rather than being appended to it.
        Assert.Single(File.ReadAllLines(ini).Where(Function(l) l = "[License Info]"))
    End Sub

End Class
