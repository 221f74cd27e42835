''' <summary>
''' Runs the built ZalvaTix.exe under Mono with the stubs, as the README's start does. The tests share
''' the log folder, so they stay in this one class; each puts the folder back as it found it.
''' </summary>
Public Class SupervisorTests
    Implements IDisposable

    Private Const Header As String = "====== MivolixFpMate Supervisor Log File ======"

    Private ReadOnly logRoot As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MIVOLIX")
    ''' <summary>
    ''' The existing log root is moved here for the test and moved back in Dispose, so every test
    ''' starts with no log.
    ''' </summary>
    Private ReadOnly savedRoot As String = logRoot + ".saved"
    Private ReadOnly logFolder As String = Path.Combine(logRoot, "MivolixFpMate")
    Private ReadOnly logFile As String = Path.Combine(logFolder, "ZalvaTixLog.txt")
    ''' <summary>
    ''' Holds the ids of MivolixFpMate processes that were already running, so only processes
    ''' started during the test are counted or killed.
    ''' </summary>
    Private ReadOnly earlierMivolix As New List(Of Integer)
    Private zalvaTix As Process

    Public Sub New()
        If Directory.Exists(logRoot) Then Directory.Move(logRoot, savedRoot)
        For Each p In Process.GetProcessesByName("MivolixFpMate")
            earlierMivolix.Add(p.Id)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If zalvaTix IsNot Nothing Then
            ' The supervisor is killed first so that it cannot restart MivolixFpMate after the
            ' children below are killed.
            zalvaTix.Kill()
            zalvaTix.WaitForExit()
        End If
        For Each p In NewMivolix()
            p.Kill()
        Next
        ' Whatever the test created is deleted before the saved folder is moved back, because
        ' Directory.Move fails if the target exists.
        If Directory.Exists(logRoot) Then Directory.Delete(logRoot, True)
        If Directory.Exists(savedRoot) Then Directory.Move(savedRoot, logRoot)
    End Sub

    Private Sub StartZalvaTix()
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs"))
        Dim info As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZalvaTix.exe"))
        info.UseShellExecute = False
        ' The stubs come first on PATH so they are found before any installed program; the colon
        ' separator expects a Unix-like host.
        info.EnvironmentVariables("PATH") = stubs + ":" + Environment.GetEnvironmentVariable("PATH")
        info.EnvironmentVariables("LD_LIBRARY_PATH") = stubs
        ' MONO_IOMAP=all lets Mono ignore differences in case and in backslashes in file paths.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        zalvaTix = Process.Start(info)
    End Sub

    Private Function NewMivolix() As Process()
        Return Process.GetProcessesByName("MivolixFpMate").Where(Function(p) Not earlierMivolix.Contains(p.Id)).ToArray()
    End Function

    Private Function ReadLog() As String
        If Not File.Exists(logFile) Then Return ""
        ' FileShare.ReadWrite and Delete let the log be read while the supervisor still has it
        ' open or is rolling it over.
        Using reader As New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Function Restarts() As Integer
        ' Split gives one more piece than there are markers, so two restart lines give three
        ' pieces and a count of 2.
        Return ReadLog().Split({"- MivolixFpMate Restarted: "}, StringSplitOptions.None).Length - 1
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        ' It polls every 200 ms for up to 15 seconds and returns False on timeout, so the assert
        ' fails instead of hanging.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(15)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub StartsLogAndRestartsMivolixFpMateWhenItEnds()
        StartZalvaTix()

        ' The first launch is expected to log one restart line together with exactly one new
        ' process.
        Assert.True(WaitFor(Function() NewMivolix().Length = 1 AndAlso Restarts() = 1))
        Dim log As String = ReadLog()
        Assert.Contains(Header, log)
        Assert.Contains("* MivolixFpMate Started: ", log)

        Dim first As Process = NewMivolix()(0)
        first.Kill()
        Assert.True(WaitFor(Function() Restarts() = 2 AndAlso NewMivolix().Any(Function(p) p.Id <> first.Id)))
    End Sub

    <Fact>
    Public Sub FullLogBecomesOldAndNewLogStartsWithHeader()
        Directory.CreateDirectory(logFolder)
        ' A pre-existing .old file shows whether the rollover replaces it.
        File.WriteAllText(Path.Combine(logFolder, "ZalvaTixLog.old"), "earlier old log")
        Dim fullLog As New String("x"c, 1024000)
        File.WriteAllText(logFile, fullLog)

        StartZalvaTix()

        Assert.True(WaitFor(Function() ReadLog().Contains("* MivolixFpMate Started: ")))
        ' Equal content proves that the full log overwrote the earlier .old file.
        Assert.Equal(fullLog, File.ReadAllText(Path.Combine(logFolder, "ZalvaTixLog.old")))
        Assert.StartsWith("=============================================" + Environment.NewLine + Header, ReadLog())
    End Sub
End Class
