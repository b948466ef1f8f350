Imports System.IO
Imports RepositoryWrapper
Imports Xunit

''' <summary>
''' Each test has its own SERVICES_DIR, with CMAXRepositoryService installed and stopped.
''' </summary>
Public Class RepositoryTests

    ''' <summary>
    ''' The service's folder inside a fresh SERVICES_DIR; the folder existing makes the service
    ''' installed, and with no status file it reads as Stopped.
    ''' </summary>
    Private ReadOnly m_service As String

    Public Sub New()
        Dim servicesDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        m_service = Path.Combine(servicesDir, "CMAXRepositoryService")
        Directory.CreateDirectory(m_service)
        Environment.SetEnvironmentVariable("SERVICES_DIR", servicesDir)
    End Sub

    Private Sub SetRunning()
        ' A status file holding Running makes each Repository call see a service that is already
        ' started.
        File.WriteAllText(Path.Combine(m_service, "status"), "Running")
    End Sub

    <Fact>
    Public Sub StartWithModeRunsTheServiceWithTheModeAsItsArgument()
        ' Mode 2 is passed as the only start argument, so the args file holds the single line "2".
        Assert.Equal("Running", New Repository().StartCMAXRepositoryService(True, 5, 2))
        Assert.Equal({"2"}, File.ReadAllLines(Path.Combine(m_service, "args")))
    End Sub

    <Fact>
    Public Sub StartWithoutModeRunsTheServiceWithNoArguments()
        Assert.Equal("Running", New Repository().StartCMAXRepositoryService(False, 0))
        ' Start without a mode still writes the args file, but with no lines.
        Assert.Empty(File.ReadAllLines(Path.Combine(m_service, "args")))
    End Sub

    <Fact>
    Public Sub StartOfARunningServiceStartsNothing()
        SetRunning()
        Assert.Equal("Running", New Repository().StartCMAXRepositoryService(True, 5, 2))
        ' The args file is not created, which shows that Start was never called on the running
        ' service.
        Assert.False(File.Exists(Path.Combine(m_service, "args")))
    End Sub

    <Fact>
    Public Sub SyncSendsCommand128()
        SetRunning()
        Assert.Equal("Sync command sent", New Repository().SyncCMAXRepositoryService(True, 10))
        ' Sync is custom command 128, appended as one line to the commands file.
        Assert.Equal({"128"}, File.ReadAllLines(Path.Combine(m_service, "commands")))
    End Sub

    <Fact>
    Public Sub ACommandOutside128To255ComesBackAsExceptionTextAndReachesNothing()
        SetRunning()
        ' Code 300 lies outside 128 to 255, so ExecuteCommand throws before writing anything.
        ' Repository returns the exception's text, which begins with the type name, instead of
        ' throwing.
        Dim answer As String = New Repository().SendCmdCMAXRepositoryService(False, 0, 300)
        Assert.StartsWith("System.InvalidOperationException", answer)
        Assert.False(File.Exists(Path.Combine(m_service, "commands")))
    End Sub

    <Fact>
    Public Sub StopStopsARunningService()
        SetRunning()
        Assert.Equal("Stopped", New Repository().StopCMAXRepositoryService(True, 5))
    End Sub

    <Fact>
    Public Sub AServiceThatIsNotInstalledComesBackAsExceptionText()
        ' Without its folder, the service counts as not installed, and Folder throws.
        Directory.Delete(m_service)
        Dim answer As String = New Repository().StopCMAXRepositoryService(False, 0)
        Assert.StartsWith("System.InvalidOperationException", answer)
        Assert.Contains("CMAXRepositoryService was not found", answer)
    End Sub

End Class
