''' <summary>
''' Runs the installer once per call in a fresh application domain, pointed at its own registry
''' folder, and checks the messages it shows and the date it stores. The domain's data carries the
''' parameters in and the results out, since the callback takes no arguments. A timer closes each
''' message box so Install can run unattended, and the tests check the first install, a repeat
''' install, a missing licence file and a registry that cannot be written.
''' </summary>
Public Class PitSInstallerTests
    ' Installs in an application domain of its own, where Mono reads MONO_REGISTRY_PATH afresh,
    ' and returns the texts of the message boxes shown, then the stored date.
    Private Shared Function Install(ByVal registry As String, ParamArray parameters() As String) As String()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry)
        Dim domain As AppDomain = AppDomain.CreateDomain(registry, Nothing, AppDomain.CurrentDomain.SetupInformation)
        domain.SetData("parameters", parameters)
        domain.DoCallBack(AddressOf InstallHere)
        Return domain.GetData("shown")
    End Function

    Private Shared Sub InstallHere()
        Dim shown As New List(Of String)
        ' MsgBox runs a modal message loop, so this timer still ticks while a box is open; between
        ' boxes no form is open and the tick does nothing.
        Dim closer As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    If Application.OpenForms.Count = 0 Then Return
                                    Dim box As Form = Application.OpenForms(0)
                                    shown.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                    box.Close()
                                End Sub
        Dim installer As New Installation.PitSInstaller()
        installer.Context = New InstallContext(Nothing, AppDomain.CurrentDomain.GetData("parameters"))
        installer.Install(New Hashtable())
        shown.Add(Registry.LocalMachine.OpenSubKey("SOFTWARE\PIT-S").GetValue("Install"))
        AppDomain.CurrentDomain.SetData("shown", shown.ToArray())
    End Sub

    Private Shared Function NewFolder() As String
        ' The trailing separator is needed because Install joins file names straight onto
        ' TargetDir and SourceDir.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName & "/"
    End Function

    <Fact> Public Sub DemonstrationInstallRecordsTheDateAndShowsTheEndDate()
        Dim before As Date = Now
        Dim result() As String = Install(NewFolder(), "TargetDir=" & NewFolder(), "SourceDir=" & NewFolder())
        Dim stored As Date = Date.Parse(result(1))
        Assert.InRange(stored, before, Now)
        ' The message and the stored value come from the same moment, so adding three months to
        ' the stored date gives exactly the date shown.
        Assert.Contains("until " & stored.AddMonths(3).ToShortDateString & ".", result(0))
    End Sub

    <Fact> Public Sub InstallAgainKeepsTheFirstDate()
        Dim registry As String = NewFolder()
        Dim first() As String = Install(registry, "TargetDir=" & NewFolder(), "SourceDir=" & NewFolder())
        Dim again() As String = Install(registry, "TargetDir=" & NewFolder(), "SourceDir=" & NewFolder())
        ' The second run shows only the notice and keeps the first run's stored date, so two
        ' entries are returned.
        Assert.Equal({"A previous installation was detected. Expiration date will not be changed", first(1)}, again)
    End Sub

    <Fact> Public Sub OwnerFileWithoutLicenceWarnsAndCopiesNothing()
        Dim target As String = NewFolder()
        Dim result() As String = Install(NewFolder(), "TargetDir=" & target, "SourceDir=" & NewFolder(), "OwnerFile=yes")
        ' Only the warning and the stored date are returned, with no success message.
        Assert.Equal(2, result.Length)
        Assert.StartsWith("Could not register as FULL version.", result(0))
        Assert.Empty(Directory.GetFiles(target))
    End Sub

    <Fact> Public Sub UnrecordableDateFailsTheInstall()
        ' The registry path is a file, not a folder, so storing the date fails and Install raises
        ' InstallException.
        Assert.Throws(Of InstallException)(Sub() Install(Path.GetTempFileName(), "TargetDir=" & NewFolder(), "SourceDir=" & NewFolder()))
    End Sub
End Class
