Imports System.IO
Imports Xunit

' Starts the built launcher under mono as a user would, each run with a temp folder of its own.
Public Class LauncherTests
    Implements IDisposable
    ''' <summary>
    ''' The launcher should write the package under this exact name into its temp folder, so
    ''' packagePath below is where the tests look for it.
    ''' </summary>
    Const PackageName As String = "ALROLOR(S) setupx64.msi"
    Const FailureTitle As String = "Failed to start setup"

    Private ReadOnly tmpDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Field initializers run in declaration order, so tmpDir must stay above this line or
    ''' packagePath would be built from Nothing.
    ''' </summary>
    Private ReadOnly packagePath As String = Path.Combine(tmpDir, PackageName)

    Public Sub New()
        ' xUnit creates a new instance for each test, so every test gets a fresh random folder
        ' here and loses it in Dispose.
        Directory.CreateDirectory(tmpDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the directory the failure test places at packagePath.
        Directory.Delete(tmpDir, True)
    End Sub

    Private Shared Function StartProgram(fileName As String, arguments As String, Optional tempFolder As String = Nothing) As Process
        ' UseShellExecute must be False both to redirect output and to set EnvironmentVariables.
        Dim info As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' On Unix, mono's temp path comes from TMPDIR, so only the launcher writes into tmpDir,
        ' while the xdotool runs keep the inherited environment.
        If tempFolder IsNot Nothing Then info.EnvironmentVariables("TMPDIR") = tempFolder
        Return Process.Start(info)
    End Function

    ' Runs the launcher; answerFailureBox presses Return on the failure box once it shows.
    ' Returns the exit code and what the launcher and the package it started printed.
    Private Function RunLauncher(Optional answerFailureBox As Boolean = False) As Tuple(Of Integer, String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DalteVia.exe")
        Dim launcher As Process = StartProgram("mono", """" & exe & """", tmpDir)
        ' Reading starts right away so that a full pipe cannot stall the launcher while the test
        ' waits or presses keys.
        Dim output = launcher.StandardOutput.ReadToEndAsync()
        If answerFailureBox Then
            Using search As Process = StartProgram("xdotool", "search --sync --name """ & FailureTitle & """")
                ' If no window shows within 30 seconds, the search is killed and ReadLine yields
                ' nothing, which the next assert reports.
                If Not search.WaitForExit(30000) Then search.Kill()
                Dim boxId As String = search.StandardOutput.ReadLine()
                Assert.False(String.IsNullOrEmpty(boxId), "the failure box did not show")
                ' The box may be found before it takes keys, so Return is pressed until the launcher ends.
                For attempt As Integer = 1 To 30
                    StartProgram("xdotool", "windowfocus --sync " & boxId & " key Return").WaitForExit()
                    If launcher.WaitForExit(1000) Then Exit For
                Next
            End Using
        End If
        Assert.True(launcher.WaitForExit(60000), "the launcher did not end by itself")
        ' Result is read only after exit, once the launcher's output stream has ended.
        Return Tuple.Create(launcher.ExitCode, output.Result)
    End Function

    Private Shared Function EmbeddedPackage() As Byte()
        Using stream As Stream = GetType(DalteVia.Form1).Assembly.GetManifestResourceStream("DalteVia." & PackageName), copy As New MemoryStream()
            stream.CopyTo(copy)
            Return copy.ToArray()
        End Using
    End Function

    Private Sub AssertLaunchedEmbeddedPackage(result As Tuple(Of Integer, String))
        Assert.Equal(0, result.Item1)
        Assert.Equal(EmbeddedPackage(), File.ReadAllBytes(packagePath))
        Assert.Contains("Setup package started from " & packagePath, result.Item2)
    End Sub

    <Fact>
    Public Sub WritesTheEmbeddedPackageToTheTempFolderAndLaunchesIt()
        AssertLaunchedEmbeddedPackage(RunLauncher())
    End Sub

    <Fact>
    Public Sub ReplacesAnOldCopyOfThePackageBeforeLaunchingIt()
        ' Different contents at the target path check that an existing file is overwritten rather
        ' than reused.
        File.WriteAllText(packagePath, "old package")
        AssertLaunchedEmbeddedPackage(RunLauncher())
    End Sub

    <Fact>
    Public Sub ShowsTheFailureBoxAndLaunchesNothingWhenThePackageCannotBeWritten()
        ' A directory at the package path makes the write fail, so the launcher shows the failure
        ' box instead of starting anything.
        Directory.CreateDirectory(packagePath)
        Dim result = RunLauncher(answerFailureBox:=True)
        Assert.DoesNotContain("Setup package started", result.Item2)
    End Sub
End Class
